<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the program once as its own start does, through the application framework's Main on an STA thread,
' with the stubs' settings file in development mode. Its environment folder holds an 11 MB log and a
' tblTX_Accuray to keep.
Friend Module modProgram
    Friend ReadOnly Environment As String = Path.Combine(Path.GetTempPath, "oncodicom_tests_" & Process.GetCurrentProcess.Id)
    Private moMain As MDIMain

    Friend Function Main() As MDIMain
        If moMain IsNot Nothing Then Return moMain
        Directory.CreateDirectory(Environment)
        File.WriteAllText(Path.Combine(Environment, "oncodicom_log.txt"), New String("x"c, 11 * 1024 * 1024))
        File.WriteAllText(IniFile, File.ReadAllText(IniFile.Replace("onco.ini", "stubs.ini")).Replace("ENVIRONMENT", Environment).Replace("DevelopmentMode=False", "DevelopmentMode=True"))
        Query("CREATE TABLE tblTX_Accuray (strKept text)")

        Dim oThread As New Threading.Thread(Sub() Global.ONCODICOM.My.MyApplication.Main(New String() {})) With {.IsBackground = True}
        oThread.SetApartmentState(Threading.ApartmentState.STA)
        oThread.Start()
        ' Load ends by starting the listener.
        For mlngTry As Integer = 1 To 600
            Threading.Thread.Sleep(100)
            Dim oMain As MDIMain = Application.OpenForms.OfType(Of MDIMain).FirstOrDefault
            If oMain IsNot Nothing AndAlso GetType(MDIMain).GetProperty("moListener", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oMain) IsNot Nothing Then
                moMain = oMain
                Return moMain
            End If
        Next
        Throw New TimeoutException("The program did not start.")
    End Function

    Friend Sub OnUI(ByVal pAction As Action)
        Main().Invoke(pAction)
    End Sub

    ' The first value of the query on the test database, through the SQLite stand-in.
    Friend Function Query(ByVal pstrSQL As String) As Object
        Using oConnection As DbConnection = onco.stubs.SqlServerStandInFactory.Instance.CreateConnection, oCommand As DbCommand = oConnection.CreateCommand
            oConnection.ConnectionString = "Data Source=" & Environment & "/onco.db"
            oConnection.Open()
            oCommand.CommandText = pstrSQL
            Return oCommand.ExecuteScalar
        End Using
    End Function

    Friend Function Echo(ByVal plngPort As Integer, Optional ByVal pstrCalledAE As String = Nothing, Optional ByVal pstrAbstractSyntax As String = DICOMManager.VERIFICATION_UID) As Boolean
        Return DICOMManager.clsDICOMListener.clsDICOMSession.TryECHO(Settings.IPAddress, plngPort, "TESTSCU", If(pstrCalledAE, Settings.AETitle), {eTransferSyntaxUID.IMPLICIT_VR_LE}, {pstrAbstractSyntax})
    End Function
End Module
