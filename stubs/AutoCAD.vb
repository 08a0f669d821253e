' Stand-in for AutoCAD's .NET API (a CAD host that no registry serves): only the types and members that src/ calls,
' plain but working. Tables keep their records by name, an ObjectId names its object, the editor writes to standard
' output and reads each answer as a line of standard input (end of input is Cancel).

Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)> Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function DistanceTo(other As Point3d) As Double
            Return Math.Sqrt((other.X - X) ^ 2 + (other.Y - Y) ^ 2 + (other.Z - Z) ^ 2)
        End Function
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Enum ColorMethod
        ByAci
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color With {._ColorMethod = method, ._ColorIndex = index}
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface
    Public Structure FontDescriptor
        Public ReadOnly TypeFace As String
        ''' <summary>
        ''' Only the typeface is kept here: the bold, italic, character set and pitch-and-family
        ''' arguments are dropped, unlike AutoCAD's FontDescriptor, which keeps each of them and
        ''' gives them back as properties.
        ''' </summary>
        Public Sub New(typeFace As String, bold As Boolean, italic As Boolean, characterSet As Integer, pitchAndFamily As Integer)
            Me.TypeFace = typeFace
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode
        Start = 0
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    Public Class DBObject
        Friend IsWriteEnabled As Boolean
        ' Takes the object out of its owner again when the transaction that made it is aborted.
        Friend Undo As Action

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public Sub UpgradeOpen()
            IsWriteEnabled = True
        End Sub

        Friend Sub AssertWriteEnabled()
            If Not IsWriteEnabled Then Throw New Runtime.Exception("eNotOpenForWrite")
        End Sub
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Private ReadOnly records As New Dictionary(Of String, SymbolTableRecord)(StringComparer.OrdinalIgnoreCase)

        Public Function Has(name As String) As Boolean
            Return records.ContainsKey(name)
        End Function

        Public Function Add(record As SymbolTableRecord) As ObjectId
            AssertWriteEnabled()
            If Has(record.Name) Then Throw New Runtime.Exception("eDuplicateRecordName")
            records.Add(record.Name, record)
            record.Undo = Sub() records.Remove(record.Name)
            Return record.ObjectId
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                If Not Has(name) Then Throw New Runtime.Exception("eKeyNotFound")
                Return records(name).ObjectId
            End Get
        End Property
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Public Property XScale As Double = 1.0
        Public Property TextSize As Double
        Public Property Font As GraphicsInterface.FontDescriptor
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        Public Dimclrt As Colors.Color
        Public Dimsd1, Dimsd2, Dimse1, Dimse2, Dimtih, Dimtix As Boolean
        Public Dimlunit, Dimdec, Dimaunit, Dimadec, Dimtad As Integer
        Public Dimdsep As Char = "."c
        Public Dimcen, Dimdli, Dimgap As Double
        Public Dimtxsty As ObjectId
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Friend ReadOnly Entities As New List(Of Entity)

        Public Function AppendEntity(entity As Entity) As ObjectId
            AssertWriteEnabled()
            Entities.Add(entity)
            entity.Undo = Sub() Entities.Remove(entity)
            Return entity.ObjectId
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Friend MustOverride ReadOnly Property DxfName As String
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Geometry.Point3d
        Public Property EndPoint As Geometry.Point3d

        Public ReadOnly Property Length As Double
            Get
                Return StartPoint.DistanceTo(EndPoint)
            End Get
        End Property

        Friend Overrides ReadOnly Property DxfName As String = "LINE"
    End Class

    Public Class AlignedDimension
        Inherits Entity
        Public Property XLine1Point As Geometry.Point3d
        Public Property XLine2Point As Geometry.Point3d
        Public Property DimLinePoint As Geometry.Point3d
        Public Property DimensionStyle As ObjectId

        ' Takes the current layer and dimension style of the drawing being worked on.
        Public Sub SetDatabaseDefaults()
            ' This stub always sets layer 0, whereas AutoCAD gives the entity the drawing's
            ' current layer, along with its current color, linetype and other entity defaults,
            ' none of which are set here.
            Layer = "0"
            DimensionStyle = ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.Dimstyle
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Integer, Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode : Me.Value = value
        End Sub
    End Structure

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    ' Objects added through a transaction stay only when it is committed; disposed without Commit, it takes them out again.
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly created As New List(Of DBObject)
        Private committed As Boolean

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.Target Is Nothing Then Throw New Runtime.Exception("eNullObjectId")
            id.Target.IsWriteEnabled = (mode = OpenMode.ForWrite)
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then created.Add(obj)
        End Sub

        Public Sub Commit()
            committed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only objects passed to AddNewlyCreatedDBObject are taken out again, so changes to
            ' objects that were already in the drawing stay. AutoCAD's abort, by contrast, rolls
            ' back every change made in the transaction.
            If Not committed Then created.ForEach(Sub(obj) obj.Undo?.Invoke())
            created.Clear()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property LayerTableId As ObjectId = New LayerTable().ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId = New TextStyleTable().ObjectId
        Public ReadOnly Property DimStyleTableId As ObjectId = New DimStyleTable().ObjectId
        Public ReadOnly Property BlockTableId As ObjectId = New BlockTable().ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public Property Textstyle As ObjectId
        Public Property Dimstyle As ObjectId
        Friend DimstyleData As DimStyleTableRecord
        Friend ReadOnly ModelSpace As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}

        ' A new drawing: layer 0, text style and dimension style Standard, and model space.
        Public Sub New()
            Textstyle = AddRecord(TextStyleTableId, New TextStyleTableRecord With {.Name = "Standard", .TextSize = 0.2})
            DimstyleData = New DimStyleTableRecord With {.Name = "Standard", .Dimtxsty = Textstyle}
            Dimstyle = AddRecord(DimStyleTableId, DimstyleData)
            AddRecord(LayerTableId, New LayerTableRecord With {.Name = "0"})
            AddRecord(BlockTableId, ModelSpace)
        End Sub

        Private Shared Function AddRecord(tableId As ObjectId, record As SymbolTableRecord) As ObjectId
            tableId.Target.UpgradeOpen()
            Return CType(tableId.Target, SymbolTable).Add(record)
        End Function

        Public Sub SetDimstyleData(record As DimStyleTableRecord)
            DimstyleData = record
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        OK
        None
        Cancel
        [Error]
    End Enum

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public Property Value As Double
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public Property Value As SelectionSet
    End Class

    Public Class KeywordCollection
        Inherits List(Of String)
        Public Property [Default] As String
    End Class

    Public Class PromptKeywordOptions
        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection()
        Public Property AllowNone As Boolean
        Public Property AppendKeywordsToMessage As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Public Property Message As String
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As DatabaseServices.ObjectId
        Friend Sub New(id As DatabaseServices.ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Inherits List(Of SelectedObject)
    End Class

    ' Passes the entities whose DXF name is among the comma-separated names of each DxfCode.Start value.
    Public Class SelectionFilter
        Private ReadOnly values As DatabaseServices.TypedValue()
        Public Sub New(values As DatabaseServices.TypedValue())
            Me.values = values
        End Sub

        Friend Function Passes(entity As DatabaseServices.Entity) As Boolean
            ' Only DxfCode.Start values are checked and any other code is ignored. Names are
            ' compared whole, so "LINE, DIMENSION" passes a Line but a wildcard such as "*LINE"
            ' matches nothing, unlike AutoCAD, which applies every filter code and its wildcard
            ' patterns.
            Return values.Where(Function(v) v.TypeCode = DatabaseServices.DxfCode.Start).
                All(Function(v) CStr(v.Value).Split(","c).Any(Function(n) String.Equals(n.Trim(), entity.DxfName, StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Class Editor
        Friend ReadOnly Database As DatabaseServices.Database
        Friend Sub New(database As DatabaseServices.Database)
            Me.Database = database
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ' Asks until the answer is a keyword or its start; an empty answer takes the default.
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim message = options.Message
            If options.AppendKeywordsToMessage Then
                message &= "[" & String.Join("/", options.Keywords) & "]" & If(options.Keywords.Default Is Nothing, "", " <" & options.Keywords.Default & ">") & ": "
            End If
            Do
                Dim answer = Ask(message)
                If answer Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel}
                If answer = "" AndAlso options.Keywords.Default IsNot Nothing Then answer = options.Keywords.Default
                If answer = "" AndAlso options.AllowNone Then Return New PromptResult With {.Status = PromptStatus.None}
                Dim keyword = options.Keywords.FirstOrDefault(Function(k) answer <> "" AndAlso k.StartsWith(answer, StringComparison.OrdinalIgnoreCase))
                If keyword IsNot Nothing Then Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = keyword}
                WriteMessage(vbLf & "Invalid option keyword.")
            Loop
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Do
                Dim answer = Ask(options.Message)
                If answer Is Nothing Then Return New PromptDoubleResult With {.Status = PromptStatus.Cancel}
                Dim value As Double
                If Double.TryParse(answer, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                    Return New PromptDoubleResult With {.Status = PromptStatus.OK, .Value = value, .StringResult = answer}
                End If
                WriteMessage(vbLf & "Requires numeric value.")
            Loop
        End Function

        Public Function GetString(message As String) As PromptResult
            Dim answer = Ask(message)
            ' The whole line is the answer, spaces included, whereas AutoCAD's GetString given
            ' only a message ends the input at the first space, since spaces are not allowed by
            ' default.
            Return New PromptResult With {.Status = If(answer Is Nothing, PromptStatus.Cancel, PromptStatus.OK), .StringResult = If(answer, "")}
        End Function

        ' Selects every entity in model space that passes the filter; with none, the status is Error.
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Dim selection As New SelectionSet()
            ' No line of input is read and the user picks nothing here, whereas AutoCAD waits at
            ' the Select objects prompt for the user to choose the objects.
            selection.AddRange(Database.ModelSpace.Entities.Where(AddressOf filter.Passes).Select(Function(e) New SelectedObject(e.ObjectId)))
            WriteMessage(vbLf & "Select objects: all" & vbLf & selection.Count & " found")
            Return New PromptSelectionResult With {.Status = If(selection.Count = 0, PromptStatus.Error, PromptStatus.OK), .Value = selection}
        End Function

        Private Function Ask(message As String) As String
            WriteMessage(message)
            Return Console.ReadLine()
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Property Database As DatabaseServices.Database
        Public ReadOnly Property Editor As EditorInput.Editor
        Public Sub New(database As DatabaseServices.Database)
            Me.Database = database
            Editor = New EditorInput.Editor(database)
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        ' TEXTSTYLE is the name of the active drawing's current text style.
        Public Shared Function GetSystemVariable(name As String) As Object
            ' Any other name throws eInvalidInput here, whereas AutoCAD answers for every system
            ' variable it defines.
            If Not name.Equals("TEXTSTYLE", StringComparison.OrdinalIgnoreCase) Then Throw New Runtime.Exception("eInvalidInput")
            Return CType(DocumentManager.MdiActiveDocument.Database.Textstyle.Target, DatabaseServices.SymbolTableRecord).Name
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If Not name.Equals("TEXTSTYLE", StringComparison.OrdinalIgnoreCase) Then Throw New Runtime.Exception("eInvalidInput")
            Dim database = DocumentManager.MdiActiveDocument.Database
            database.Textstyle = CType(database.TextStyleTableId.Target, DatabaseServices.TextStyleTable)(CStr(value))
        End Sub
    End Class
End Namespace
