' Shared helpers: the settings file onco.ini beside the executable, the debugger, the instance checks.
Public Class clsSharedMethod
    Public Delegate Sub DelegateInvoker(Of T)(ByVal pValue As T)

    ' The lock files that this process holds open for its life.
    Private Shared ReadOnly moLocks As New List(Of FileStream)

    Public Shared ReadOnly Property IniFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "onco.ini")

    ' The key's value, or the default when the file, section or key is missing. The file "" is IniFile.
    Public Shared Function ReadIniValue(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pstrDefault As String, ByVal pstrFile As String) As String
        Dim mstrLines() As String = ReadIniLines(pstrFile)
        Dim mlngLine As Integer = FindIniKey(mstrLines, pstrSection, pstrKey)
        Return If(mlngLine < 0, pstrDefault, mstrLines(mlngLine).Substring(mstrLines(mlngLine).IndexOf("="c) + 1).Trim)
    End Function

    Public Shared Function ReadIniValueBln(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pblnDefault As Boolean, ByVal pstrFile As String) As Boolean
        Dim mblnValue As Boolean
        Dim mstrValue As String = ReadIniValue(pstrSection, pstrKey, "", pstrFile)
        If Boolean.TryParse(mstrValue, mblnValue) Then Return mblnValue
        Return If(IsNumeric(mstrValue), Val(mstrValue) <> 0, pblnDefault)
    End Function

    ' Sets the key, adding the section or the key when missing.
    Public Shared Sub WriteIniValue(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pstrValue As String, ByVal pstrFile As String)
        Dim mlstLines As New List(Of String)(ReadIniLines(pstrFile))
        Dim mlngLine As Integer = FindIniKey(mlstLines, pstrSection, pstrKey)

        If mlngLine >= 0 Then
            mlstLines(mlngLine) = pstrKey & "=" & pstrValue
        Else
            mlngLine = mlstLines.FindIndex(Function(pstrLine) pstrLine.Trim.Equals("[" & pstrSection & "]", StringComparison.OrdinalIgnoreCase))
            If mlngLine < 0 Then
                mlstLines.Add("[" & pstrSection & "]")
                mlngLine = mlstLines.Count - 1
            End If
            mlstLines.Insert(mlngLine + 1, pstrKey & "=" & pstrValue)
        End If
        File.WriteAllLines(If(pstrFile = "", IniFile, pstrFile), mlstLines)
    End Sub

    Private Shared Function ReadIniLines(ByVal pstrFile As String) As String()
        If pstrFile = "" Then pstrFile = IniFile
        Return If(File.Exists(pstrFile), File.ReadAllLines(pstrFile), New String() {})
    End Function

    ' The index of the key's line in its section, or -1.
    Private Shared Function FindIniKey(ByVal pstrLines As IList(Of String), ByVal pstrSection As String, ByVal pstrKey As String) As Integer
        Dim mstrSection As String = ""
        For mlngLine As Integer = 0 To pstrLines.Count - 1
            Dim mstrLine As String = pstrLines(mlngLine).Trim
            If mstrLine.StartsWith("[") AndAlso mstrLine.EndsWith("]") Then
                mstrSection = mstrLine.Trim("["c, "]"c)
            ElseIf mstrLine.Contains("=") AndAlso mstrSection.Equals(pstrSection, StringComparison.OrdinalIgnoreCase) AndAlso mstrLine.Split("="c)(0).Trim.Equals(pstrKey, StringComparison.OrdinalIgnoreCase) Then
                Return mlngLine
            End If
        Next
        Return -1
    End Function

    ' Loads the environment folder; False when the settings file or its entry is missing.
    Public Shared Function LoadINIPaths() As Boolean
        clsGlobals.moPath.Environment = ReadIniValue("paths", "Environment", "", "")
        Return clsGlobals.moPath.Environment <> ""
    End Function

    Public Shared Function DebugMode() As Boolean
        Return Debugger.IsAttached
    End Function

    ' The running processes of this program's name, this one included.
    Public Shared Function InstanceCount() As Integer
        Return Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length
    End Function

    ' True when another live instance holds this program folder.
    Public Shared Function SameDirectoryInstanceConflict() As Boolean
        Return Not HoldLock(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "onco.lock"))
    End Function

    ' True when another live instance holds the main database.
    Public Shared Function SameDBInstanceConflict() As Boolean
        Return Not HoldLock(Path.Combine(Path.GetTempPath, "onco_" & String.Join("_", ReadIniValue("database", "DBMain", "", "").Split(Path.GetInvalidFileNameChars)) & ".lock"))
    End Function

    ' Opens and locks the file for the life of the process; False when another process holds it.
    Private Shared Function HoldLock(ByVal pstrFile As String) As Boolean
        Try
            Dim moStream As New FileStream(pstrFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            moStream.Lock(0, 1)
            moLocks.Add(moStream)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function
End Class
