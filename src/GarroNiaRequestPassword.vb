Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports ACADApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports System
Imports System.Text
Imports System.Management
Imports System.Math


''' <summary>
''' Both routines fill the public fields below, which the command reads; GetRequestCode must run
''' before Produce_License_Code.
''' </summary>
Module GarroNiaRequestPassword
    ''' <summary>
    ''' Set to "HS0003DimLine" followed by the processor ID and base-board serial number of this
    ''' machine.
    ''' </summary>
    Public RequestCode_GarroNiaDimensionLine As String
    Public LicenseCode_GarroNiaDimensionLine As String

    Public Sub GetRequestCode_GarroNiaDimensionLine()
        Dim Ps As String
        Dim CPU_str As String, COMPMBID As String
        Dim q1 As New ManagementObjectSearcher("select * from " & "Win32_processor")
        Dim ManagObj As ManagementObject
        Dim count As Integer = 0

        ' Each pass overwrites CPU_str, so with several processors only the last one's ID is used;
        ' the board loop behaves the same.
        For Each ManagObj In q1.Get
            CPU_str = CStr(ManagObj.Item("processorId"))
            count = count + 1
        Next

        Dim q2 As New ManagementObjectSearcher("select * from " & "Win32_BaseBoard")
        Dim count2 As Integer = 0
        For Each ManagObj In q2.Get
            COMPMBID = CStr(ManagObj.Item("SerialNumber"))
            count2 = count2 + 1
        Next
        Ps = Trim(CPU_str.ToString) & Trim(COMPMBID.ToString)

        RequestCode_GarroNiaDimensionLine = "HS" & "0003" & "DimLine" & Ps

    End Sub
    ''' <summary>
    ''' Mixes each ASCII byte of the request code with the byte at the mirrored position and a check
    ''' number, then joins the results as hexadecimal.
    ''' </summary>
    Public Sub Produce_License_Code_for_GarroNiaDimensionLine()
        Dim ResKey As String
        Dim i, K As Integer
        Dim ChkNum As Integer
        ResKey = RequestCode_GarroNiaDimensionLine

        Dim Len_Of_ResKey As Integer = Encoding.ASCII.GetByteCount(ResKey)

        Dim ByteArray(Len_Of_ResKey) As Decimal
        For i = 0 To Len_Of_ResKey - 1
            ByteArray(i) = CDec(Encoding.ASCII.GetBytes(ResKey)(i))
        Next

        Dim Word_ResKey As Char() = ResKey.ToCharArray()

        Dim Temp_ChkNum As String
        Try
            ' Characters 2 to 5 are "0003" from the request-code prefix, so ChkNum is 3; a request
            ' code that is too short or not numeric there shows a message and leaves the licence
            ' field unchanged.
            Temp_ChkNum = Word_ResKey(2) & Word_ResKey(3) & Word_ResKey(4) & Word_ResKey(5)
            ChkNum = Convert.ToInt32(Temp_ChkNum)
        Catch ex As System.Exception
            MsgBox("Please Check Request Code", MsgBoxStyle.Critical)
            Exit Sub
        End Try

        Dim DecArray(Len_Of_ResKey) As Integer
        Dim HexArray(Len_Of_ResKey) As [String]

        For K = 0 To Len_Of_ResKey - 1
            ' With ChkNum 3, a length of 40 and a last byte of 48, position 0 with byte 72 ("H")
            ' gives 216 + 40 + 0 + 48 = 304.
            DecArray(K) = (ChkNum * CInt(ByteArray(K))) + (K + Len_Of_ResKey) + (K * ChkNum) + CInt(ByteArray(Len_Of_ResKey - 1 - K))

            ' Repeatedly taking away 4000 keeps each value at three hex digits or fewer; for
            ' example, 4500 becomes 500, written "1f4".
            If (DecArray(K) > &HFFF) Then
                While (DecArray(K) > &HFFF)
                    DecArray(K) = DecArray(K) - 4000
                End While
            End If

            HexArray(K) = Convert.ToString(CInt(DecArray(K)), 16)
        Next

        Dim Ps As String
        Ps = "HS" & Temp_ChkNum
        For K = 0 To Len_Of_ResKey - 1
            Ps = Ps + HexArray(K)
        Next

        Dim FinalStr As String = Trim(Ps)

        ' Only the first 60 characters are kept, and UCase makes the hex letters upper case, so
        ' the stored licence text must match this exact form.
        If FinalStr.Length > 60 Then
            FinalStr = Mid(FinalStr, 1, 60)
        End If

        FinalStr = UCase(FinalStr)

        LicenseCode_GarroNiaDimensionLine = FinalStr
    End Sub
End Module
