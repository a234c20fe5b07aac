''' <summary>
''' Checks the DICOM listener, the DICOM file reader and the settings-file helpers directly, without
''' the program's windows. The listener test reads Settings.Port on the started program's UI thread,
''' runs its own listener ten ports higher and sends C-ECHO requests through Echo, collecting the
''' listener's debug log. The file test builds raw bytes with Data and writes them to a temp file.
''' The settings test writes and reads a temp file, then moves onco.ini away for a moment.
''' </summary>
Public Class DICOMTests
    <Fact>
    Public Sub ListenerAnswersEchoRefusesOtherCalledAETitleOrSyntaxAndStartsAgainAfterStop()
        Dim mlngPort As Integer = Main().Invoke(Function() Settings.Port + 10)
        Dim oListener = DICOMManager.StartListener(New DICOMManager.clsDICOMInterface With {.AETitle = "TESTSCP", .IP = Settings.IPAddress, .Port = mlngPort})
        Dim mlstLog As New List(Of String)
        AddHandler oListener.WriteDebugLog, Sub(pstrDebug) mlstLog.Add(pstrDebug)

        Assert.True(Echo(mlngPort, "TESTSCP"))
        ' A different called AE title, or an abstract syntax other than verification, must be
        ' refused; the log then holds the A-ASSOCIATE-RJ lines checked at the end.
        Assert.False(Echo(mlngPort, "OTHERSCP"))
        Assert.False(Echo(mlngPort, "TESTSCP", "1.2.840.10008.5.1.4.1.1.2"))
        oListener.StopListening()
        ' A second stop must not throw.
        oListener.StopListening()
        Assert.False(Echo(mlngPort, "TESTSCP"))
        ' The same listener object must start again on the same port after being stopped.
        oListener.StartListener()
        Assert.True(Echo(mlngPort, "TESTSCP"))
        oListener.StopListening()

        Assert.Contains(mlstLog, Function(pstrLine) pstrLine.StartsWith("A-ASSOCIATE-RJ"))
        Assert.Contains(mlstLog, Function(pstrLine) pstrLine.EndsWith("refused, result 3"))
    End Sub

    ' Bytes from numbers (two bytes each, little endian) and text.
    Private Shared Function Data(ByVal ParamArray poParts() As Object) As Byte()
        ' Each number is narrowed to UShort, so it must lie in 0 to 65535, and written low byte
        ' first: &H1115 gives 15 11. Strings go in as ASCII bytes with no length.
        Return poParts.SelectMany(Function(poPart) If(TypeOf poPart Is String, Encoding.ASCII.GetBytes(CStr(poPart)), BitConverter.GetBytes(CUShort(poPart)))).ToArray
    End Function

    <Fact>
    Public Sub ReadsPart10WithSequenceAndBareDataSetsAndRefusesTruncatedData()
        ' A 128-byte zero preamble, "DICM", a transfer syntax UID element, a sequence of undefined
        ' length holding one item of undefined length with their delimiters, then a US element
        ' with value 512.
        Dim mbytFile() As Byte = New Byte(127) {}.Concat(Data("DICM", 2, &H10, "UI", 20, "1.2.840.10008.1.2.1" & vbNullChar,
            8, &H1115, "SQ", 0, &HFFFF, &HFFFF, &HFFFE, &HE000, &HFFFF, &HFFFF, 8, &H1150, "UI", 4, "1.2" & vbNullChar, &HFFFE, &HE00D, 0, 0, &HFFFE, &HE0DD, 0, 0,
            &H28, &H10, "US", 2, 512)).ToArray
        Dim mstrFile As String = Path.GetTempFileName
        File.WriteAllBytes(mstrFile, mbytFile)

        Assert.True(clsDICOMMessage.HasHeader(mstrFile))
        Dim mstrDetails As String = clsDICOMMessage.ReadMessage(mstrFile, 0).GetMessageDetails
        Assert.Contains("(0008,1115) SQ undefined", mstrDetails)
        Assert.Contains("    (0008,1150) UI         4 1.2" & vbCrLf, mstrDetails)
        Assert.Contains(vbCrLf & "(0028,0010) US         2 512", mstrDetails)

        ' The same kind of data with no preamble and implicit VR: tag, a four-byte length written
        ' as two shorts (4, 0), then the value.
        File.WriteAllBytes(mstrFile, Data(&H10, &H10, 4, 0, "DOE^", &H28, &H10, 2, 0, 512))
        Assert.False(clsDICOMMessage.HasHeader(mstrFile))
        Assert.Equal("DOE^", clsDICOMMessage.ReadMessage(mstrFile, eTransferSyntaxUID.IMPLICIT_VR_LE).GetValue(&H100010UI))
        ' Big endian: &H2800 is written 00 28, giving group 0028; &H200 is written 00 02, a length
        ' of 2; and 2 is written 02 00, the value 512.
        Assert.Equal("512", New clsDICOMMessage(Data(&H2800, &H1000, "US", &H200, 2), eTransferSyntaxUID.EXPLICIT_VR_BE).GetValue(&H280010UI))
        ' Dropping the last byte cuts the final US value short, which must raise
        ' EndOfStreamException.
        Assert.Throws(Of EndOfStreamException)(Function() New clsDICOMMessage(mbytFile.Take(mbytFile.Length - 1).ToArray, 0))
    End Sub

    <Fact>
    Public Sub SettingsFileValuesReadBackAndMissingOnesGiveTheDefault()
        Dim mstrFile As String = Path.GetTempFileName
        WriteIniValue("dicom", "Port", "1", mstrFile)
        WriteIniValue("other", "Port", "2", mstrFile)
        ' Section and key match regardless of case, so this overwrites the dicom Port line with 3
        ' rather than adding one.
        WriteIniValue("DICOM", "port", "3", mstrFile)

        Assert.Equal("3", ReadIniValue("dicom", "Port", "", mstrFile))
        Assert.Equal("2", ReadIniValue("other", "Port", "", mstrFile))
        Assert.Equal("default", ReadIniValue("dicom", "AETitle", "default", mstrFile))
        Assert.Equal("default", ReadIniValue("missing", "Port", "default", mstrFile))
        ' "3" is not a Boolean word but is numeric and not 0, so it reads as True; a missing file
        ' gives the default, here True.
        Assert.True(ReadIniValueBln("dicom", "Port", False, mstrFile))
        Assert.True(ReadIniValueBln("dicom", "Port", True, mstrFile & ".missing"))

        File.Delete(mstrFile)
        ' With onco.ini moved away LoadINIPaths must return False; Finally moves it back and
        ' reloads the path so later tests still find the environment folder.
        File.Move(IniFile, mstrFile)
        Try
            Assert.False(LoadINIPaths())
        Finally
            File.Move(mstrFile, IniFile)
            LoadINIPaths()
        End Try
    End Sub
End Class
