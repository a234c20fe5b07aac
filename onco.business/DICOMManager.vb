' The DICOM listener, an upper-layer SCP on TCP answering C-ECHO, and the calling side of C-ECHO.
Public Module DICOMManager
    ''' <summary>
    ''' The Verification SOP class: Associate accepts only presentation contexts that propose it as
    ''' their abstract syntax, and SendEcho names it as the affected SOP class.
    ''' </summary>
    Public Const VERIFICATION_UID As String = "1.2.840.10008.1.1"
    ''' <summary>
    ''' Sent as the first item (&amp;H10) of both the A-ASSOCIATE-RQ and the A-ASSOCIATE-AC.
    ''' </summary>
    Private Const APPLICATION_CONTEXT_UID As String = "1.2.840.10008.3.1.1.1"
    Private Const IMPLEMENTATION_CLASS_UID As String = "2.25.318297401622581240497611349815394406781"
    ' How long either side waits for the other, in milliseconds.
    Private Const ARTIM_TIMEOUT As Integer = 10000

    ''' <summary>
    ''' A failed start is only logged, so the caller gets a listener whose IsListening is False.
    ''' </summary>
    Public Function StartListener(ByVal poInterface As clsDICOMInterface) As clsDICOMListener
        StartListener = New clsDICOMListener(poInterface)
        StartListener.StartListener()
    End Function

    ''' <summary>
    ''' Takes plngBytes bytes, reverses them into little-endian order and pads with four zero bytes
    ''' so ToInt32 always has enough input; for example, 01 0A read with two bytes becomes 0A 01 00
    ''' 00..., which is 266.
    ''' </summary>
    Private Function ReadBigEndian(ByVal pbytData() As Byte, ByVal plngPos As Integer, ByVal plngBytes As Integer) As Integer
        Return BitConverter.ToInt32(pbytData.Skip(plngPos).Take(plngBytes).Reverse.Concat(New Byte(3) {}).ToArray, 0)
    End Function

    ''' <summary>
    ''' Keeps the low plngBytes bytes of the little-endian value and reverses them; for example,
    ''' 16384 (&amp;H4000) gives 00 40 00 00, which becomes 00 00 40 00 with four bytes.
    ''' </summary>
    Private Function BigEndianBytes(ByVal plngValue As Integer, ByVal plngBytes As Integer) As Byte()
        Return BitConverter.GetBytes(plngValue).Take(plngBytes).Reverse.ToArray
    End Function

    Private Function Concat(ByVal ParamArray pbytParts As Byte()()) As Byte()
        Return pbytParts.SelectMany(Function(pbytPart) pbytPart).ToArray
    End Function

    ' An association PDU item: type, reserved byte, two-byte length, content.
    Private Function PDUItem(ByVal pbytType As Byte, ByVal poContent As Object) As Byte()
        ' A String is ASCII-encoded; any other content must be a Byte array, or CType throws. For
        ' example, 17 content bytes of type &H10 get the header 10 00 00 11.
        Dim mbytContent() As Byte = If(TypeOf poContent Is String, Encoding.ASCII.GetBytes(CStr(poContent)), CType(poContent, Byte()))
        Return Concat(New Byte() {pbytType, 0}, BigEndianBytes(mbytContent.Length, 2), mbytContent)
    End Function

    ''' <summary>
    ''' Walks consecutive items until fewer than four header bytes remain; Take cuts short a content
    ''' whose length runs past the end instead of failing.
    ''' </summary>
    Private Function ReadItems(ByVal pbytData() As Byte, ByVal plngPos As Integer) As List(Of (Type As Byte, Content As Byte()))
        ReadItems = New List(Of (Type As Byte, Content As Byte()))
        While plngPos + 4 <= pbytData.Length
            Dim mlngLength As Integer = ReadBigEndian(pbytData, plngPos + 2, 2)
            ReadItems.Add((pbytData(plngPos), pbytData.Skip(plngPos + 4).Take(mlngLength).ToArray))
            plngPos += 4 + mlngLength
        End While
    End Function

    Private Function ReadUID(ByVal pbytUID() As Byte) As String
        ' UIDs are padded to even length with a NUL, or sometimes a space, so the padding is
        ' removed before comparing.
        Return Encoding.ASCII.GetString(pbytUID).TrimEnd(ChrW(0), " "c)
    End Function

    ' The largest PDU taken, and the implementation class.
    Private Function UserInformation() As Byte()
        ' Item &H50 nests the maximum-length item &H51 (16384) and the implementation class item
        ' &H52; both sides send it last.
        Return PDUItem(&H50, Concat(PDUItem(&H51, BigEndianBytes(16384, 4)), PDUItem(&H52, IMPLEMENTATION_CLASS_UID)))
    End Function

    Public Class clsDICOMInterface
        Public Property AETitle As String
        Public Property IP As String
        Public Property Port As Integer
        Public Property RemoteAETitle As String
        Public Property RemoteIP As String
        Public Property RemoteAEPort As Integer
    End Class

    ''' <summary>
    ''' Owns one TcpListener whose accepts are chained through AcceptClient, and gives each accepted
    ''' client a clsDICOMSession; all logging leaves through the WriteDebugLog event.
    ''' </summary>
    Public Class clsDICOMListener
        Public Event WriteDebugLog(ByVal pstrDebug As String)

        ''' <summary>
        ''' Nothing means not listening; IsListening relies on this, and AcceptClient compares
        ''' against it.
        ''' </summary>
        Private moTcpListener As TcpListener

        Public ReadOnly Property DICOMInterface As clsDICOMInterface

        Public Sub New(ByVal poInterface As clsDICOMInterface)
            DICOMInterface = poInterface
        End Sub

        Public ReadOnly Property IsListening As Boolean
            Get
                Return moTcpListener IsNot Nothing
            End Get
        End Property

        Public Sub StartListener()
            If IsListening Then Exit Sub
            With DICOMInterface
                Try
                    ' IPAddress.Parse throws on an empty or malformed address, which the Catch
                    ' below handles.
                    moTcpListener = New TcpListener(IPAddress.Parse(.IP), .Port)
                    moTcpListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    moTcpListener.Start()
                    moTcpListener.BeginAcceptTcpClient(AddressOf AcceptClient, moTcpListener)
                    Log("SCP " & .AETitle & " listening on " & .IP & ":" & .Port)
                Catch ex As Exception
                    ' Clearing the field lets a later StartListener try again.
                    moTcpListener = Nothing
                    Log("SCP " & .AETitle & " cannot listen on " & .IP & ":" & .Port & ": " & ex.Message)
                End Try
            End With
        End Sub

        Public Sub StopListening()
            If Not IsListening Then Exit Sub
            ' Stop makes the pending accept call AcceptClient, whose EndAcceptTcpClient then
            ' throws; because the field is cleared next, that error is not logged.
            moTcpListener.Stop()
            moTcpListener = Nothing
            Log("SCP stopped listening")
        End Sub

        Private Sub AcceptClient(ByVal poResult As IAsyncResult)
            ' The listener comes from AsyncState rather than the field, which may by now be
            ' Nothing or a newer listener.
            Dim oTcpListener As TcpListener = CType(poResult.AsyncState, TcpListener)
            Try
                Dim oClient As TcpClient = oTcpListener.EndAcceptTcpClient(poResult)
                ' The next accept is armed before serving, because Serve blocks this thread until
                ' the association ends.
                oTcpListener.BeginAcceptTcpClient(AddressOf AcceptClient, oTcpListener)
                Log("Connection from " & oClient.Client.RemoteEndPoint.ToString)
                ' Serve handles its own errors and closes the client itself.
                Call New clsDICOMSession(oClient, Me).Serve()
            Catch ex As Exception
                ' A stopped listener ends its pending accept with an error.
                If oTcpListener Is moTcpListener Then Log("SCP accept failed: " & ex.Message)
            End Try
        End Sub

        Friend Sub Log(ByVal pstrDebug As String)
            ' Sessions run on pool threads.
            SyncLock Me
                ' Sessions call this from their own threads; the lock keeps event handlers from
                ' running concurrently.
                RaiseEvent WriteDebugLog(pstrDebug)
            End SyncLock
        End Sub

        ' One association: Serve answers as the listener, TryECHO calls.
        Public Class clsDICOMSession
            Private ReadOnly moClient As TcpClient
            Private ReadOnly moStream As NetworkStream
            Private ReadOnly moListener As clsDICOMListener
            ''' <summary>
            ''' Presentation context IDs accepted by Associate; Serve answers commands only on
            ''' these, so a command before any association is refused.
            ''' </summary>
            Private ReadOnly mlstAccepted As New List(Of Byte)
            ''' <summary>
            ''' The type and body of the PDU read last; Associate, ReadCommand and Echo read these,
            ''' so each must come after a ReadPDU.
            ''' </summary>
            Private mbytType As Byte
            Private mbytPDU() As Byte
            ''' <summary>
            ''' The context ID of the last PDV read, or of the context that Echo accepted; SendEcho
            ''' writes on it, so a response travels on its request's context.
            ''' </summary>
            Private mbytContext As Byte

            Friend Sub New(ByVal poClient As TcpClient, ByVal poListener As clsDICOMListener)
                moClient = poClient
                moStream = poClient.GetStream
                ' A peer that stays silent makes Read throw after ARTIM_TIMEOUT, which aborts
                ' Serve or makes TryECHO return False.
                moStream.ReadTimeout = ARTIM_TIMEOUT
                moListener = poListener
            End Sub

            Private Sub Log(ByVal pstrDebug As String)
                ' TryECHO passes Nothing, so the calling side logs nothing.
                If moListener IsNot Nothing Then moListener.Log(pstrDebug)
            End Sub

            ' Reads the next PDU's type, and its bytes after the six-byte header.
            Private Sub ReadPDU()
                ' Header: the type, a reserved byte and a four-byte big-endian length; for
                ' example, 01 00 00 00 00 CD is an A-ASSOCIATE-RQ with 205 bytes following.
                Dim mbytHeader() As Byte = ReadBytes(6)
                mbytType = mbytHeader(0)
                mbytPDU = ReadBytes(ReadBigEndian(mbytHeader, 2, 4))
            End Sub

            ''' <summary>
            ''' A single Read may return fewer bytes than asked, so the loop continues until all
            ''' arrive; a count of 0 returns an empty array.
            ''' </summary>
            Private Function ReadBytes(ByVal plngCount As Integer) As Byte()
                Dim mbytData(plngCount - 1) As Byte
                Dim mlngRead As Integer
                While mlngRead < plngCount
                    Dim mlngCount As Integer = moStream.Read(mbytData, mlngRead, plngCount - mlngRead)
                    If mlngCount = 0 Then Throw New EndOfStreamException("the peer closed the connection")
                    mlngRead += mlngCount
                End While
                Return mbytData
            End Function

            Private Sub SendPDU(ByVal pbytType As Byte, ByVal pbytContent() As Byte)
                ' Builds the same six-byte header that ReadPDU expects.
                Dim mbytPDU() As Byte = Concat(New Byte() {pbytType, 0}, BigEndianBytes(pbytContent.Length, 4), pbytContent)
                moStream.Write(mbytPDU, 0, mbytPDU.Length)
            End Sub

            ' Collects the command fragments of P-DATA-TF PDUs, from the one just read to the last.
            Private Function ReadCommand() As clsDICOMMessage
                Dim oCommand As New MemoryStream
                Do
                    If mbytType <> 4 Then Throw New InvalidDataException("PDU type " & mbytType & " where P-DATA-TF was expected")
                    Dim mlngPos As Integer
                    ' Each PDV has a four-byte length that counts the context ID and control byte,
                    ' then those two bytes, then the fragment; with a length of 74, the fragment
                    ' is 72 bytes and the next PDV starts 78 bytes further.
                    While mlngPos + 6 <= mbytPDU.Length
                        Dim mlngLength As Integer = ReadBigEndian(mbytPDU, mlngPos, 4)
                        mbytContext = mbytPDU(mlngPos + 4)
                        ' Message control header: bit 0 for a command, bit 1 for its last fragment.
                        If (mbytPDU(mlngPos + 5) And 1) = 1 Then oCommand.Write(mbytPDU, mlngPos + 6, mlngLength - 2)
                        ' Control value 3 (a command's last fragment) completes the message;
                        ' data-set fragments have bit 0 clear and are skipped. Command sets are
                        ' always implicit VR little endian.
                        If mbytPDU(mlngPos + 5) = 3 Then Return New clsDICOMMessage(oCommand.ToArray, eTransferSyntaxUID.IMPLICIT_VR_LE)
                        mlngPos += 4 + mlngLength
                    End While
                    ' Without a last fragment, the command continues in the next PDU, which must
                    ' again be a P-DATA-TF.
                    ReadPDU()
                Loop
            End Function

            ' Sends a C-ECHO request (&H30) or response (&H8030, status 0).
            Private Sub SendEcho(ByVal plngCommandField As Integer, ByVal plngMessageIDTag As UInteger, ByVal plngMessageID As Integer)
                Dim oCommand As New clsDICOMMessage
                ' The group length starts at 0 and is patched once the size is known; elements
                ' stay in ascending tag order.
                oCommand.Add(&H0UI, "UL", 0)
                oCommand.Add(&H2UI, "UI", VERIFICATION_UID)
                oCommand.Add(&H100UI, "US", plngCommandField)
                oCommand.Add(plngMessageIDTag, "US", plngMessageID)
                ' Data set type &H101 says that no data set follows the command.
                oCommand.Add(&H800UI, "US", &H101)
                If plngCommandField = &H8030 Then oCommand.Add(&H900UI, "US", 0)

                Dim mbytCommand() As Byte = oCommand.GetBytes
                ' The group length counts the bytes after its own 12.
                Array.Copy(BitConverter.GetBytes(mbytCommand.Length - 12), 0, mbytCommand, 8, 4)
                ' The PDV length adds 2 for the context ID and control byte 3 (a command, last
                ' fragment); 78 command bytes give 80.
                SendPDU(4, Concat(BigEndianBytes(mbytCommand.Length + 2, 4), New Byte() {mbytContext, 3}, mbytCommand))
            End Sub

            ''' <summary>
            ''' Dispatches by PDU type: 1 associate, 4 data, 5 release, 7 abort. Any other type, or
            ''' any exception, sends an A-ABORT.
            ''' </summary>
            Friend Sub Serve()
                Try
                    Do
                        ReadPDU()
                        Select Case mbytType
                            Case 1
                                If Not Associate() Then Exit Do
                            Case 4
                                Dim oCommand As clsDICOMMessage = ReadCommand()
                                ' GetValue returns the number as decimal text, so a C-ECHO-RQ
                                ' command field reads "48". Any other command, or an unaccepted
                                ' context, aborts.
                                If oCommand.GetValue(&H100UI) <> CStr(&H30) OrElse Not mlstAccepted.Contains(mbytContext) Then Throw New InvalidDataException("command " & oCommand.GetValue(&H100UI) & " on presentation context " & mbytContext & " is not supported")
                                Log("C-ECHO-RQ received, message ID " & oCommand.GetValue(&H110UI))
                                ' CInt throws when the message ID is missing, since GetValue then
                                ' returns "", and Serve aborts.
                                SendEcho(&H8030, &H120UI, CInt(oCommand.GetValue(&H110UI)))
                                Log("C-ECHO-RSP sent, status 0000")
                            Case 5
                                ' The A-RELEASE-RP body is four reserved bytes.
                                SendPDU(6, New Byte(3) {})
                                Log("A-RELEASE-RQ received, A-RELEASE-RP sent")
                                Exit Do
                            Case 7
                                Log("A-ABORT received")
                                Exit Do
                            Case Else
                                Throw New InvalidDataException("unexpected PDU type " & mbytType)
                        End Select
                    Loop
                Catch ex As Exception
                    Log("A-ABORT sent: " & ex.Message)
                    Try
                        ' Sending may fail on a broken connection; that error is ignored, and
                        ' Finally still closes the client.
                        SendPDU(7, New Byte(3) {})
                    Catch
                    End Try
                Finally
                    moClient.Close()
                End Try
            End Sub

            ' Rejects another called AE title; accepts Verification with its first known transfer syntax.
            Private Function Associate() As Boolean
                ' RQ body: version (2 bytes), reserved (2), called AE at 4–19, calling AE at
                ' 20–35, 32 reserved bytes, then items from offset 68. A shorter PDU makes
                ' GetString throw, which aborts.
                Dim mstrCalled As String = Encoding.ASCII.GetString(mbytPDU, 4, 16).Trim
                Log("A-ASSOCIATE-RQ from " & Encoding.ASCII.GetString(mbytPDU, 20, 16).Trim & " to " & mstrCalled)
                ' Both titles are trimmed, and the comparison is case-sensitive.
                If mstrCalled <> moListener.DICOMInterface.AETitle.Trim Then
                    ' Rejected permanent by the service user: called AE title not recognized.
                    SendPDU(3, New Byte() {0, 1, 1, 7})
                    Log("A-ASSOCIATE-RJ sent: called AE title " & mstrCalled & " is not " & moListener.DICOMInterface.AETitle)
                    Return False
                End If

                Dim mlstItems As New List(Of Byte()) From {PDUItem(&H10, APPLICATION_CONTEXT_UID)}
                ' Only presentation context items (&H20) are read; their sub-items start after the
                ' context ID and three reserved bytes.
                For Each oItem In ReadItems(mbytPDU, 68).Where(Function(poItem) poItem.Type = &H20)
                    Dim mstrAbstract As String = ""
                    Dim mstrTransfer As String = ""
                    For Each oSubItem In ReadItems(oItem.Content, 4)
                        Dim mstrUID As String = ReadUID(oSubItem.Content)
                        If oSubItem.Type = &H30 Then mstrAbstract = mstrUID
                        ' The first known transfer syntax wins, in the proposer's order; proposing
                        ' an unknown UID, then explicit LE, then implicit LE picks explicit LE.
                        If oSubItem.Type = &H40 AndAlso mstrTransfer = "" AndAlso TransferSyntax(mstrUID) <> 0 Then mstrTransfer = mstrUID
                    Next

                    ' 0: accepted; 3: abstract syntax, 4: transfer syntaxes not supported.
                    Dim mbytResult As Byte = If(mstrAbstract <> VERIFICATION_UID, 3, If(mstrTransfer = "", 4, 0))
                    If mbytResult = 0 Then mlstAccepted.Add(oItem.Content(0))
                    Log("Presentation context " & oItem.Content(0) & " " & mstrAbstract & If(mbytResult = 0, " accepted with " & mstrTransfer, " refused, result " & mbytResult))
                    ' Refused contexts still carry a transfer syntax sub-item, filled with
                    ' implicit VR LE.
                    mlstItems.Add(PDUItem(&H21, Concat(New Byte() {oItem.Content(0), 0, mbytResult, 0}, PDUItem(&H40, If(mstrTransfer = "", TransferSyntaxUID(eTransferSyntaxUID.IMPLICIT_VR_LE), mstrTransfer)))))
                Next
                mlstItems.Add(UserInformation())

                ' The AC repeats the RQ's protocol version, AE titles and reserved bytes.
                SendPDU(2, Concat(mbytPDU.Take(68).ToArray, Concat(mlstItems.ToArray)))
                Log("A-ASSOCIATE-AC sent")
                Return True
            End Function

            ' True on a C-ECHO response of status 0; False on a rejection, an error or a time-out.
            Public Shared Function TryECHO(ByVal pstrIP As String, ByVal plngPort As Integer, ByVal pstrCallingAE As String, ByVal pstrCalledAE As String, ByVal peTransferSyntaxes() As eTransferSyntaxUID, ByVal pstrAbstractSyntaxes() As String) As Boolean
                Try
                    Using oClient As New TcpClient
                        ' Wait returns False on time-out, and Echo is then skipped; a refused
                        ' connection throws, and Catch returns False.
                        Return oClient.ConnectAsync(pstrIP, plngPort).Wait(ARTIM_TIMEOUT) AndAlso New clsDICOMSession(oClient, Nothing).Echo(pstrCallingAE, pstrCalledAE, peTransferSyntaxes, pstrAbstractSyntaxes)
                    End Using
                Catch ex As Exception
                    Return False
                End Try
            End Function

            Private Function Echo(ByVal pstrCallingAE As String, ByVal pstrCalledAE As String, ByVal peTransferSyntaxes() As eTransferSyntaxUID, ByVal pstrAbstractSyntaxes() As String) As Boolean
                Dim mlstItems As New List(Of Byte()) From {PDUItem(&H10, APPLICATION_CONTEXT_UID)}
                For mlngIndex As Integer = 0 To pstrAbstractSyntaxes.Length - 1
                    ' Context IDs are odd (1, 3, 5…), one per abstract syntax, and each proposes
                    ' every given transfer syntax.
                    mlstItems.Add(PDUItem(&H20, Concat(New Byte() {CByte(2 * mlngIndex + 1), 0, 0, 0}, PDUItem(&H30, pstrAbstractSyntaxes(mlngIndex)), Concat(peTransferSyntaxes.Select(Function(peTransfer) PDUItem(&H40, TransferSyntaxUID(peTransfer))).ToArray))))
                Next
                mlstItems.Add(UserInformation())
                ' Protocol version 1, two reserved bytes, then the called and the calling AE
                ' titles, each padded or cut to 16 characters, and 32 reserved zero bytes.
                SendPDU(1, Concat(New Byte() {0, 1, 0, 0}, Encoding.ASCII.GetBytes(pstrCalledAE.PadRight(16).Substring(0, 16) & pstrCallingAE.PadRight(16).Substring(0, 16)), New Byte(31) {}, Concat(mlstItems.ToArray)))

                ReadPDU()
                ' Takes the first context with result 0; when there is none, the default tuple's
                ' Content is Nothing.
                Dim oAccepted = ReadItems(mbytPDU, 68).FirstOrDefault(Function(poItem) poItem.Type = &H21 AndAlso poItem.Content(2) = 0)
                If mbytType <> 2 OrElse oAccepted.Content Is Nothing Then Return False

                mbytContext = oAccepted.Content(0)
                ' The request carries message ID 1 under tag &H110.
                SendEcho(&H30, &H110UI, 1)
                ReadPDU()
                Dim oResponse As clsDICOMMessage = ReadCommand()
                SendPDU(5, New Byte(3) {})
                ' Reads the release reply after the A-RELEASE-RQ; its type is not checked.
                ReadPDU()
                ' &H8030 reads as "32816", and a status of 0 as "0".
                Return oResponse.GetValue(&H100UI) = CStr(&H8030) AndAlso oResponse.GetValue(&H900UI) = "0"
            End Function
        End Class
    End Class
End Module
