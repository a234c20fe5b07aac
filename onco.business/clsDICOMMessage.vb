' A DICOM data set or command set: its elements in order, the items of a sequence after it one level deeper.
Public Class clsDICOMMessage
    Public Class clsElement
        Public Tag As UInteger
        Public VR As String
        Public Length As UInteger
        Public Value As Byte()
        Public Depth As Integer
        Public BigEndian As Boolean
    End Class

    Private Const UNDEFINED_LENGTH As UInteger = &HFFFFFFFFUI
    Private Const ITEM As UInteger = &HFFFEE000UI
    ' VRs whose explicit length takes four bytes after two reserved ones.
    Private Const LONG_VRS As String = "OB OD OF OL OV OW SQ SV UC UN UR UT UV"
    Private Const TEXT_VRS As String = "AE AS CS DA DS DT IS LO LT PN SH ST TM UC UI UR UT"
    Private Shared ReadOnly mstrNumberVRs() As String = {"US", "SS", "UL", "SL", "FL", "FD"}

    ' The VRs that implicit VR does not give: the command set's, and common ones of data sets.
    Private Shared ReadOnly mdicVR As Dictionary(Of UInteger, String) = "00000000UL 00000002UI 00000100US 00000110US 00000120US 00000800US 00000900US 00001000UI 00080016UI 00080018UI 00080020DA 00080060CS 00100010PN 00100020LO 0020000DUI 0020000EUI 00280010US 00280011US 7FE00010OW".Split(" "c).ToDictionary(Function(pstrEntry) Convert.ToUInt32(pstrEntry.Substring(0, 8), 16), Function(pstrEntry) pstrEntry.Substring(8))

    Public ReadOnly Elements As New List(Of clsElement)
    Private mbytData() As Byte
    Private mlngPos As Integer
    Private mblnExplicit As Boolean
    Private mblnBigEndian As Boolean

    Public Sub New()
    End Sub

    ' Reads a data set in the given transfer syntax or, after a Part-10 header, in the one it names.
    Public Sub New(ByVal pbytData() As Byte, ByVal peTransferSyntax As eTransferSyntaxUID)
        mbytData = pbytData
        If IsPart10(pbytData) Then
            mlngPos = 132
            ReadElements(pbytData.Length, 0, False, True)
            peTransferSyntax = TransferSyntax(GetValue(&H20010UI))
            ' The compressed transfer syntaxes are explicit VR little endian.
            If peTransferSyntax = 0 Then peTransferSyntax = eTransferSyntaxUID.EXPLICIT_VR_LE
        End If

        mblnExplicit = peTransferSyntax <> eTransferSyntaxUID.IMPLICIT_VR_LE
        mblnBigEndian = peTransferSyntax = eTransferSyntaxUID.EXPLICIT_VR_BE
        ReadElements(pbytData.Length, 0, False, False)
    End Sub

    Private Shared Function IsPart10(ByVal pbytData() As Byte) As Boolean
        Return pbytData.Length >= 132 AndAlso Encoding.ASCII.GetString(pbytData, 128, 4) = "DICM"
    End Function

    Public Shared Function HasHeader(ByVal pstrFile As String) As Boolean
        Using oReader As New BinaryReader(File.OpenRead(pstrFile))
            Return IsPart10(oReader.ReadBytes(132))
        End Using
    End Function

    Public Shared Function ReadMessage(ByVal pstrFile As String, ByVal peTransferSyntax As eTransferSyntaxUID) As clsDICOMMessage
        Return New clsDICOMMessage(File.ReadAllBytes(pstrFile), peTransferSyntax)
    End Function

    ' Reads elements up to plngEnd or a delimiter. Encapsulated pixel data holds fragments of bytes. Group 0002,
    ' the file meta group that pblnMetaOnly reads, is always explicit VR little endian.
    Private Sub ReadElements(ByVal plngEnd As Long, ByVal plngDepth As Integer, ByVal pblnFragments As Boolean, ByVal pblnMetaOnly As Boolean)
        Do While mlngPos < plngEnd
            Dim mblnMeta As Boolean = mlngPos + 2 <= mbytData.Length AndAlso BitConverter.ToUInt16(mbytData, mlngPos) = 2
            If pblnMetaOnly AndAlso Not mblnMeta Then Exit Do

            Dim oElement As New clsElement With {.Depth = plngDepth, .BigEndian = mblnBigEndian AndAlso Not mblnMeta}
            oElement.Tag = Read(2, oElement.BigEndian) << 16 Or Read(2, oElement.BigEndian)
            If (mblnExplicit OrElse mblnMeta) AndAlso oElement.Tag >> 16 <> &HFFFEUI Then
                oElement.VR = Encoding.ASCII.GetString(Take(2))
                Dim mblnLong As Boolean = LONG_VRS.Contains(oElement.VR)
                If mblnLong Then mlngPos += 2
                oElement.Length = Read(If(mblnLong, 4, 2), oElement.BigEndian)
            Else
                oElement.Length = Read(4, oElement.BigEndian)
                If Not mdicVR.TryGetValue(oElement.Tag, oElement.VR) Then oElement.VR = If(oElement.Tag >> 16 = &HFFFEUI, "", If((oElement.Tag And &HFFFFUI) = 0, "UL", "UN"))
            End If

            ' The item and sequence delimiters end the item or sequence being read.
            If oElement.Tag = &HFFFEE00DUI OrElse oElement.Tag = &HFFFEE0DDUI Then Exit Do
            Elements.Add(oElement)

            Dim mlngEnd As Long = If(oElement.Length = UNDEFINED_LENGTH, Long.MaxValue, mlngPos + CLng(oElement.Length))
            If oElement.Tag = ITEM AndAlso Not pblnFragments Then
                ReadElements(mlngEnd, plngDepth + 1, False, False)
            ElseIf oElement.VR = "SQ" OrElse oElement.Length = UNDEFINED_LENGTH OrElse IsImplicitSequence(oElement) Then
                ReadElements(mlngEnd, plngDepth + 1, oElement.VR <> "SQ" AndAlso oElement.VR <> "UN", False)
            Else
                oElement.Value = Take(oElement.Length)
            End If
        Loop
    End Sub

    ' A value of unknown VR that starts with an item tag is a sequence.
    Private Function IsImplicitSequence(ByVal poElement As clsElement) As Boolean
        Return poElement.VR = "UN" AndAlso poElement.Length >= 8 AndAlso mlngPos + 4 <= mbytData.Length AndAlso BitConverter.ToUInt32(mbytData, mlngPos) = &HE000FFFEUI
    End Function

    Private Function Read(ByVal plngBytes As Integer, ByVal pblnBigEndian As Boolean) As UInteger
        Dim mbytValue() As Byte = Take(CUInt(plngBytes))
        If pblnBigEndian Then Array.Reverse(mbytValue)
        Return If(plngBytes = 2, BitConverter.ToUInt16(mbytValue, 0), BitConverter.ToUInt32(mbytValue, 0))
    End Function

    Private Function Take(ByVal plngBytes As UInteger) As Byte()
        If mlngPos + CLng(plngBytes) > mbytData.Length Then Throw New EndOfStreamException("The DICOM data ends inside the element at byte " & mlngPos & ".")
        Take = New Byte(CInt(plngBytes) - 1) {}
        Array.Copy(mbytData, mlngPos, Take, 0, Take.Length)
        mlngPos += Take.Length
    End Function

    ' The readable value of the first element with the tag, or "".
    Public Function GetValue(ByVal plngTag As UInteger) As String
        Dim oElement As clsElement = Elements.Find(Function(poElement) poElement.Tag = plngTag)
        Return If(oElement Is Nothing, "", FormatValue(oElement))
    End Function

    ' Numbers, text, or the first bytes in hex.
    Private Shared Function FormatValue(ByVal poElement As clsElement) As String
        Dim mbytValue() As Byte = poElement.Value
        Dim mlngIndex As Integer = Array.IndexOf(mstrNumberVRs, poElement.VR)
        If mbytValue Is Nothing Then Return ""

        If mlngIndex >= 0 Then
            Dim mlngSize As Integer = {2, 2, 4, 4, 4, 8}(mlngIndex)
            Dim mlstValues As New List(Of String)
            For mlngPos As Integer = 0 To mbytValue.Length - mlngSize Step mlngSize
                Dim mbytNumber() As Byte = mbytValue.Skip(mlngPos).Take(mlngSize).ToArray
                If poElement.BigEndian Then Array.Reverse(mbytNumber)
                ' Padded to eight bytes, since Choose converts for every VR.
                mbytNumber = mbytNumber.Concat(New Byte(7) {}).ToArray
                mlstValues.Add(CStr(Choose(mlngIndex + 1, BitConverter.ToUInt16(mbytNumber, 0), BitConverter.ToInt16(mbytNumber, 0), BitConverter.ToUInt32(mbytNumber, 0), BitConverter.ToInt32(mbytNumber, 0), BitConverter.ToSingle(mbytNumber, 0), BitConverter.ToDouble(mbytNumber, 0))))
            Next
            Return String.Join("\", mlstValues)
        End If

        If (poElement.VR.Length = 2 AndAlso TEXT_VRS.Contains(poElement.VR)) OrElse (poElement.VR = "UN" AndAlso mbytValue.All(Function(pbytChar) pbytChar = 0 OrElse (pbytChar >= 32 AndAlso pbytChar < 127))) Then
            Return Encoding.ASCII.GetString(mbytValue).TrimEnd(ChrW(0), " "c)
        End If
        Return BitConverter.ToString(mbytValue, 0, Math.Min(16, mbytValue.Length)) & If(mbytValue.Length > 16, "...", "")
    End Function

    ' A line an element: tag, VR, length and value.
    Public Function GetMessageDetails() As String
        Dim oDetails As New StringBuilder
        For Each oElement As clsElement In Elements
            oDetails.Append(New String(" "c, oElement.Depth * 2)).AppendFormat("({0:X4},{1:X4}) {2,-2} {3,9} {4}", oElement.Tag >> 16, oElement.Tag And &HFFFFUI, oElement.VR, If(oElement.Length = UNDEFINED_LENGTH, "undefined", CStr(oElement.Length)), FormatValue(oElement)).Append(vbCrLf)
        Next
        Return oDetails.ToString
    End Function

    ' Adds an element: a number as US or UL, else text padded with a NUL to even length.
    Public Sub Add(ByVal plngTag As UInteger, ByVal pstrVR As String, ByVal poValue As Object)
        Dim mbytValue() As Byte
        Select Case pstrVR
            Case "US" : mbytValue = BitConverter.GetBytes(CUShort(poValue))
            Case "UL" : mbytValue = BitConverter.GetBytes(CUInt(poValue))
            Case Else : mbytValue = Encoding.ASCII.GetBytes(CStr(poValue) & If(CStr(poValue).Length Mod 2 = 1, ChrW(0), ""))
        End Select
        Elements.Add(New clsElement With {.Tag = plngTag, .VR = pstrVR, .Length = CUInt(mbytValue.Length), .Value = mbytValue})
    End Sub

    ' The elements in implicit VR little endian, as a command set is sent.
    Public Function GetBytes() As Byte()
        Return Elements.SelectMany(Function(poElement) BitConverter.GetBytes(CUShort(poElement.Tag >> 16)).Concat(BitConverter.GetBytes(CUShort(poElement.Tag And &HFFFFUI))).Concat(BitConverter.GetBytes(poElement.Length)).Concat(poElement.Value)).ToArray
    End Function
End Class
