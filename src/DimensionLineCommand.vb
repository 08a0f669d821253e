Imports System
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports ACADApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.EditorInput.Editor
Imports System.Management


''' <summary>
''' Adds text-only aligned dimensions to selected lines, but only after the licence code stored in
''' C:\HSPrograms\HSDimLine.txt matches the one computed for this machine; otherwise it asks for a
''' licence code and saves it.
''' </summary>
Public Class DimensionLineCommand
    <CommandMethod("HSDimLine")> Public Sub HSDimLine()
        '  Get Request Code for HSDimLine Here
        Call GetRequestCode_GarroNiaDimensionLine()
        ' The request code must be built first, because the licence code is derived from it
        ' through the shared module fields.
        Call Produce_License_Code_for_GarroNiaDimensionLine()

        If Not Directory.Exists("c:\HSPrograms") Then
            Directory.CreateDirectory("c:\HSPrograms")
        End If

        Dim HSDimLine_file_Location As String = "C:\HSPrograms\HSDimLine.txt"
        ' OpenOrCreate leaves an empty file on first run, so ReadLine returns Nothing, the
        ' comparison below fails and the user is sent to the licence prompt.
        Dim fs_HSDimLine_file As New FileStream(HSDimLine_file_Location, FileMode.OpenOrCreate, FileAccess.Read)
        Dim sr_HSDimLine_file As New StreamReader(fs_HSDimLine_file)
        ' Only the first line is compared, so any text after the code on later lines is ignored.
        Dim License_from_file As String = sr_HSDimLine_file.ReadLine()
        sr_HSDimLine_file.Close()


        '   Start My Rotine if License is currect here
        If License_from_file = LicenseCode_GarroNiaDimensionLine Then

            Dim HS_adoc As Document = ACADApp.DocumentManager.MdiActiveDocument
            Dim HS_ThisDrawing As Database = HS_adoc.Database
            Dim ed As Editor = HS_adoc.Editor

            ' Everything below, including the new layer and styles, is committed only at the end;
            ' each Exit Sub or a failed selection leaves the Using block without Commit, so those
            ' additions are discarded too.
            Using HS_Trans As Transaction = HS_ThisDrawing.TransactionManager.StartTransaction()
                '----------------------Make new Layer-----------------------------------
                Dim HS_LyrTbl As LayerTable = HS_Trans.GetObject(HS_ThisDrawing.LayerTableId, OpenMode.ForRead)
                Dim Dim_layr_name As String = "HS Dimension Line"
                ' Created once per drawing with colour index 5; later runs reuse the existing
                ' layer as it is.
                If HS_LyrTbl.Has(Dim_layr_name) = False Then
                    Dim HS_LyrTblRec As New LayerTableRecord
                    HS_LyrTblRec.Color = Color.FromColorIndex(ColorMethod.ByAci, 5)
                    HS_LyrTblRec.Name = Dim_layr_name
                    HS_LyrTbl.UpgradeOpen()
                    HS_LyrTbl.Add(HS_LyrTblRec)
                    HS_Trans.AddNewlyCreatedDBObject(HS_LyrTblRec, True)
                End If

                Dim TextStyle_bkup = Application.GetSystemVariable("TEXTSTYLE")
                '----------------------Make New TextStyle HS DimLine TextStyle-----------------------------------
                Dim HS_TextStyleTbl As TextStyleTable = HS_Trans.GetObject(HS_ThisDrawing.TextStyleTableId, OpenMode.ForRead)

                ' Only a drawing without this style gets one; an existing style keeps whatever
                ' font and size it already has.
                If HS_TextStyleTbl.Has("HS DimLine TextStyle") = False Then
                    HS_TextStyleTbl.UpgradeOpen()
                    Dim HS_TextStyleTblRecord As New TextStyleTableRecord()

                    HS_TextStyleTblRecord.Name = "HS DimLine TextStyle"
                    HS_TextStyleTbl.Add(HS_TextStyleTblRecord)
                    ' Width factor 0.8 narrows the characters.
                    HS_TextStyleTblRecord.XScale = 0.8

                    ' Setting a font that is not available raises an AutoCAD runtime exception, so
                    ' the style falls back to Times New Roman instead of stopping the command.
                    Try
                        HS_TextStyleTblRecord.Font = New Autodesk.AutoCAD.GraphicsInterface.FontDescriptor("Courier New", False, False, 0, 0)

                    Catch HS_ex_HSTST As Autodesk.AutoCAD.Runtime.Exception
                        HS_adoc.Editor.WriteMessage(vbLf & "Font Courier New Not Found, HS DimLine TextStyle made with Times New Roman font" & vbLf)
                        HS_TextStyleTblRecord.Font = New Autodesk.AutoCAD.GraphicsInterface.FontDescriptor("Times New Roman", False, False, 0, 0)

                    End Try

                    ' A fixed height of 0.3 makes every dimension using this style draw its text
                    ' at that height.
                    HS_TextStyleTblRecord.TextSize = 0.3

                    HS_Trans.AddNewlyCreatedDBObject(HS_TextStyleTblRecord, True)
                    HS_adoc.Database.Textstyle = HS_TextStyleTblRecord.ObjectId

                End If
                ''---------------------------------------Make new dimstyle------------------------------------
                Dim HS_BlkTbl As BlockTable = HS_Trans.GetObject(HS_ThisDrawing.BlockTableId, OpenMode.ForRead)
                ' Model space is opened for write because every new dimension is appended to it.
                Dim HS_BlkMdlSpc As BlockTableRecord = HS_Trans.GetObject(HS_BlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                Dim HS_DimSTbl As DimStyleTable = HS_Trans.GetObject(HS_ThisDrawing.DimStyleTableId, OpenMode.ForRead)

                Dim HS_dimstylelinename As String = "HS DimStyle Line"
                ' The dimension style, like the text style, is only built when missing, so its
                ' settings are applied on the first run in a drawing.
                If HS_DimSTbl.Has(HS_dimstylelinename) = False Then
                    HS_DimSTbl.UpgradeOpen()
                    Dim HS_DimSTblRec As New DimStyleTableRecord
                    HS_DimSTblRec.Name = HS_dimstylelinename
                    HS_DimSTbl.Add(HS_DimSTblRec)

                    ' Colour index 256 means ByLayer, so the text takes the colour of the "HS
                    ' Dimension Line" layer.
                    HS_DimSTblRec.Dimclrt = Color.FromColorIndex(ColorMethod.ByAci, 256)
                    ' Both dimension-line halves and both extension lines are suppressed, so only
                    ' the measurement text is drawn.
                    HS_DimSTblRec.Dimsd1 = True
                    HS_DimSTblRec.Dimsd2 = True
                    HS_DimSTblRec.Dimse1 = True
                    HS_DimSTblRec.Dimse2 = True
                    ' Decimal linear units with two decimals, giving text like 12.35.
                    HS_DimSTblRec.Dimlunit = 2
                    HS_DimSTblRec.Dimdec = 2
                    HS_DimSTblRec.Dimdsep = "."c
                    HS_DimSTblRec.Dimaunit = 0
                    HS_DimSTblRec.Dimadec = 6
                    HS_DimSTblRec.Dimcen = 0.09
                    ' A value of 1 places the text above the dimension line, offset by the 0.09
                    ' gap set below.
                    HS_DimSTblRec.Dimtad = 1
                    HS_DimSTblRec.Dimtih = False
                    HS_DimSTblRec.Dimtix = True
                    HS_DimSTblRec.Dimdli = 0.05
                    HS_DimSTblRec.Dimgap = 0.09
                    ' This is the new text style only when it was created in this same run;
                    ' otherwise it is whichever style is current.
                    HS_DimSTblRec.Dimtxsty = HS_adoc.Database.Textstyle

                    HS_Trans.AddNewlyCreatedDBObject(HS_DimSTblRec, True)

                    HS_ThisDrawing.Dimstyle = HS_DimSTblRec.ObjectId
                    ' Copies the style's settings into the database's current dimension variables,
                    ' so SetDatabaseDefaults on new dimensions picks them up.
                    HS_ThisDrawing.SetDimstyleData(HS_DimSTblRec)

                End If
                '------------------------------------- Define Length limitation--------------------------------------------
                Dim Length_Limitation As New PromptKeywordOptions(String.Empty)
                Length_Limitation.Message = vbLf & "Length limitation: "
                Length_Limitation.Keywords.Add("SpecificLength")
                Length_Limitation.Keywords.Add("All")

                Length_Limitation.AllowNone = False
                Length_Limitation.AppendKeywordsToMessage = True
                ' Pressing Enter chooses All, which sets the minimum length to zero so every
                ' selected line qualifies.
                Length_Limitation.Keywords.Default = "All"

                Dim Length_Limitation_Result = ed.GetKeywords(Length_Limitation)
                If Length_Limitation_Result.Status = PromptStatus.Cancel Then
                    Exit Sub
                End If

                Dim Length_Limitation_number As Double
                If Length_Limitation_Result.StringResult = "SpecificLength" Then
                    Dim opts_Dist As New PromptDoubleOptions(vbLf & " Specify minimum Length : ")
                    Dim HSres_dist As PromptDoubleResult = ed.GetDouble(opts_Dist)
                    ' Cancelling here exits before Commit, rolling back any layer or style made
                    ' above.
                    If HSres_dist.Status = PromptStatus.Cancel Then
                        Exit Sub
                    Else : Length_Limitation_number = HSres_dist.Value
                    End If
                Else : Length_Limitation_number = 0.0
                End If

                '----------------------------------------Making Dim Alignment Entity Start here---------------------------------
                'frist we define filter for selection set, just line entity
                Dim HSfilterList(0) As TypedValue

                ' DXF group 0 with "LINE" limits the selection to line entities.
                HSfilterList.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
                Dim AddFilter As New SelectionFilter(HSfilterList)

                Dim HS_selRes As PromptSelectionResult = HS_adoc.Editor.GetSelection(AddFilter)
                Dim HS_Length_Counter As Integer = 0

                If HS_selRes.Status = PromptStatus.OK Then
                    Dim HS_selectionset As SelectionSet = HS_selRes.Value
                    For Each HS_SelObj As SelectedObject In HS_selectionset
                        If Not IsDBNull(HS_SelObj) Then
                            Dim HS_Dim_Ent As Entity = HS_Trans.GetObject(HS_SelObj.ObjectId, OpenMode.ForRead)
                            If TypeOf HS_Dim_Ent Is Line Then
                                Dim HS_Line As Line = TryCast(HS_Dim_Ent, Line)
                                ' For example, with a minimum of 5.0 a line of length 4.99 is
                                ' skipped and one of length 5.0 gets a dimension.
                                If HS_Line.Length >= Length_Limitation_number Then
                                    Dim HS_Align_Dim As New AlignedDimension
                                    HS_Align_Dim.SetDatabaseDefaults()
                                    HS_Align_Dim.XLine1Point = HS_Line.StartPoint
                                    HS_Align_Dim.XLine2Point = HS_Line.EndPoint
                                    ' Putting the dimension-line point on the line's own end point
                                    ' gives zero offset, so the text sits just above the measured
                                    ' line.
                                    HS_Align_Dim.DimLinePoint = HS_Line.EndPoint

                                    HS_Align_Dim.DimensionStyle = HS_DimSTbl(HS_dimstylelinename)
                                    HS_Align_Dim.Layer = Dim_layr_name
                                    HS_Length_Counter += 1
                                    HS_BlkMdlSpc.AppendEntity(HS_Align_Dim)
                                    HS_Trans.AddNewlyCreatedDBObject(HS_Align_Dim, True)
                                End If
                            End If
                        End If
                    Next
                    ' Puts back the text style that was current before the command ran.
                    Application.SetSystemVariable("TEXTSTYLE", TextStyle_bkup.ToString)
                    HS_adoc.Editor.WriteMessage(vbLf & "  -------  Number of dimension(s): " & HS_Length_Counter.ToString & "  -------  ")
                    HS_adoc.Editor.WriteMessage(vbLf & "  -----------------------  HSDimLine Version 2.0  ------------------------  ")
                    HS_adoc.Editor.WriteMessage(vbLf & "  -----------------  Developed by Alex Morgan  -----------------  ")
                    HS_adoc.Editor.WriteMessage(vbLf & "  -------------------------  www.dimtools.example  ------------------------ ")
                    HS_Trans.Commit()
                End If

            End Using

        Else : Dim HS_adoc As Document = ACADApp.DocumentManager.MdiActiveDocument
            ' On a mismatch the request code is shown so the user can obtain the licence code that
            ' belongs to it.
            HS_adoc.Editor.WriteMessage(vbLf & "  -----------  You don't have correct Licence Code in C:\HSPrograms\HSDimLine.txt  -----------  ")
            HS_adoc.Editor.WriteMessage(vbLf & "  -------  Please submit Request Code to www.dimtools.example for getting Licence Code -------  ")
            HS_adoc.Editor.WriteMessage(vbLf & "  Request Code:  " & RequestCode_GarroNiaDimensionLine)
            Dim RLN As PromptResult = HS_adoc.Editor.GetString(vbLf & "  Enter Licence Code: ")

            Dim HSDimLine_License_file As String = "C:\HSPrograms\HSDimLine.txt"
            ' FileMode.Create replaces any earlier content, so the next run reads only the code
            ' just entered.
            Dim fs_HSDimLine_License_file As New FileStream(HSDimLine_License_file, FileMode.Create, FileAccess.Write)
            Dim sw_HSDimLine As New StreamWriter(fs_HSDimLine_License_file)
            sw_HSDimLine.Write(RLN.StringResult)
            sw_HSDimLine.Close()

        End If
    End Sub

End Class
