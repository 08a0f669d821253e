Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Xunit

Public Class HSDimLineTest
    ' Runs the host's command line on the plug-in in the current directory and gives back what it wrote.
    Private Shared Function Run(ParamArray input As String()) As String
        Dim output As New StringWriter()
        ' Each input string becomes one answer line, and the last line feed closes the final
        ' answer. After it, ReadLine gives Nothing, which ends the host's command loop and cancels
        ' any prompt still waiting.
        Console.SetIn(New StringReader(String.Join(vbLf, input) & vbLf))
        Console.SetOut(output)
        Host.Main({GetType(WpfCustomControlLibrary1.DimensionLineCommand).Assembly.Location, "drawing.txt"})
        Return output.ToString()
    End Function

    <Fact>
    Public Sub Without_licence_shows_the_request_code_saves_the_answer_and_draws_nothing()
        Environment.CurrentDirectory = Directory.CreateTempSubdirectory().FullName
        ' The drawing holds one LINE from (0,0,0) to (10,0,0), so any DIMENSION found later could
        ' only have come from the command.
        File.WriteAllText("drawing.txt", "0 0 0 10 0 0")
        Dim licenceFile = "C:\HSPrograms\HSDimLine.txt"

        Dim first = Run("HSDimLine", "WRONG-CODE")
        Dim requestCode = Text.RegularExpressions.Regex.Match(first, "Request Code:  (HS0003DimLine\S{8,})").Groups(1).Value
        Assert.NotEqual("", requestCode)
        Assert.Equal("WRONG-CODE", File.ReadAllText(licenceFile))
        Dim dimensions As New SelectionFilter({New TypedValue(DxfCode.Start, "DIMENSION")})
        ' GetSelection gives Error only when no model-space entity passes the filter, so this
        ' shows the refused command added no dimension.
        Assert.Equal(PromptStatus.Error, Application.DocumentManager.MdiActiveDocument.Editor.GetSelection(dimensions).Status)

        ' An empty answer is saved to the licence file too, and the same request code appears
        ' again, so the code does not change with the answer saved.
        Dim second = Run("HSDimLine", "")
        Assert.Contains("Request Code:  " & requestCode & vbLf, second)
        Assert.Equal("", File.ReadAllText(licenceFile))
    End Sub
End Class
