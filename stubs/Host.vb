' Stand-in for AutoCAD's own part in starting a plug-in: loads the plug-in's DLL, opens a drawing as the active
' document, then reads command names from standard input and calls each matching CommandMethod on a new instance of
' its class. Usage: Host <plug-in DLL> [drawing]; the drawing is a text file with one LINE a row: x1 y1 z1 x2 y2 z2.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Module Host
    Public Sub Main(args As String())
        Dim plugIn = Assembly.LoadFrom(Path.GetFullPath(args(0)))
        Dim database As New Database()
        If args.Length > 1 Then
            For Each row In File.ReadLines(args(1)).Where(Function(r) r.Trim() <> "")
                Dim coordinates = row.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
                database.ModelSpace.Entities.Add(New Line With {.StartPoint = New Point3d(coordinates(0), coordinates(1), coordinates(2)), .EndPoint = New Point3d(coordinates(3), coordinates(4), coordinates(5))})
            Next
        End If
        Core.Application.DocumentManager.MdiActiveDocument = New Document(database)

        Dim commands = plugIn.GetTypes().SelectMany(Function(t) t.GetMethods()).Where(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).
            ToDictionary(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, Function(m) m, StringComparer.OrdinalIgnoreCase)
        Do
            Console.Write(vbLf & "Command: ")
            Dim name = Console.ReadLine()?.Trim()
            If name Is Nothing Then Exit Do
            If commands.ContainsKey(name) Then
                Dim command = commands(name)
                command.Invoke(Activator.CreateInstance(command.DeclaringType), Nothing)
            ElseIf name <> "" Then
                Console.Write("Unknown command """ & name.ToUpperInvariant() & """.")
            End If
        Loop
        Console.WriteLine()
    End Sub
End Module
