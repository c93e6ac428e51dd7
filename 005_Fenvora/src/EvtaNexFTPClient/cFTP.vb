Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Namespace EvtaNexFTPClient

''' <summary>
''' FTP client over a single control connection, opened by the address-and-port constructors. Each
''' listing or transfer opens its own passive data connection, and every reply read from the server
''' is appended to one text buffer that callers can consume.
''' </summary>
Public Class cFTP

    Public Delegate Sub DnsCallback(ByVal ar As IAsyncResult)

    ''' <summary>
    ''' Codes passed as the first argument of ErrorOccured. Values 1 to 9 report an operation that
    ''' ended in an exception, and 30 and above report a rejected input or an unexpected server
    ''' reply.
    ''' </summary>
    Public Enum EC As Integer
        NoError = 0
        BuildConnectionFailed = 1
        ConnectionClosingFailed = 2
        DirListFailed = 3
        ProttectedChannelFailed = 4
        DownloadFailed = 5
        UploadFailed = 6
        FTPCommandFailed = 7
        FTPGetFileFailed = 8
        FTPPutFileFailed = 9
        InvalidEntry = 30
        ServerImproper = 31
        ServerRejectedUser = 32
        ServerRejectedPass = 33
        ServerDeniedDirList = 34
        InvalidFileLength = 35
        DownUpLoadFailure = 36
        UnknownError = 9999
    End Enum

#Region "private members"
    ''' <summary>
    ''' Control connection. It is created with the object and connected once by BuildConnection, and
    ''' every command and reply goes through it.
    ''' </summary>
    Dim mTCPClient As New TcpClient
    Dim mNetStream As NetworkStream
    ''' <summary>
    ''' Scratch buffer shared by every read and write on both connections. Each method reassigns or
    ''' re-dimensions it before use, so its content is never meaningful after another member has
    ''' run.
    ''' </summary>
    Dim mBytes() As Byte
    ''' <summary>
    ''' Byte count of the most recent Read into mBytes, also shared by all readers.
    ''' </summary>
    Dim intBytesRec As Long

    ''' <summary>
    ''' Data stream of the current passive connection. cmdPasv2Port replaces it before each listing
    ''' or transfer.
    ''' </summary>
    Dim mDataStream As NetworkStream
    ''' <summary>
    ''' Passive data connection. It is replaced by cmdPasv2Port, given a 16384-byte receive buffer
    ''' there, and closed by whichever reader or sender finished with it, or by the caller when the
    ''' server refuses the command.
    ''' </summary>
    Dim mTCPData As New TcpClient

    Dim mServerAddr As IPAddress
    Dim mFTPPort As Integer = 21
    ''' <summary>
    ''' True once the greeting has been read. Close and the Finally of a failed QUIT set it back to
    ''' False, and most public operations return early while it is False.
    ''' </summary>
    Dim mConnected As Boolean = False
    ''' <summary>
    ''' Running concatenation of every reply GetResponse has read. Only reading FTPResponse empties
    ''' it, and both cmdPasv2Port and FtpPutFile search it from its end.
    ''' </summary>
    Dim mFTPResponse As String

    Dim mFTPUser As String
    Dim mFTPPassword As String
    ''' <summary>
    ''' The flag reported by FTPStateConnected, which Connect checks before logging in.
    ''' </summary>
    Dim mFTPConnected As Boolean

#End Region

#Region "public members"
    ''' <summary>
    ''' Raised with the raw text of each non-empty read from the control connection, which may hold
    ''' several reply lines.
    ''' </summary>
    Public Event ServerReplied(ByVal ServerReply As String)
    ''' <summary>
    ''' Raised with each outgoing command including its line break. The password is replaced by
    ''' asterisks.
    ''' </summary>
    Public Event ServerCalled(ByVal CallMsg As String)
    Public Event ErrorOccured(ByVal ErrorCode As Integer, _
                                                ByVal ErrMessage As String)
    ''' <summary>
    ''' Raised by OtherPortGet after every chunk with the running byte count. The total is 0 when
    ''' the expected length was not given.
    ''' </summary>
    Public Event Transferring(ByVal intTransferred As Integer, ByVal intTotalFile As Integer)
#End Region

#Region "Public Properties"

    Public ReadOnly Property ServerAddress() As IPAddress
        Get
            Return mServerAddr
        End Get
    End Property

    Public ReadOnly Property FTPPort() As Integer
        Get
            Return mFTPPort
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return mConnected
        End Get
    End Property

    ''' <summary>
    ''' Reading this property consumes the buffer. It returns everything read since the last call
    ''' and resets it, so an immediate second read returns an empty string.
    ''' </summary>
    Public ReadOnly Property FTPResponse() As String
        Get
            Dim strResponse As String = mFTPResponse
            mFTPResponse = ""
            Return strResponse
        End Get
    End Property
#End Region

#Region "Public Functions"
    Public WriteOnly Property FTPUser() As String
        Set(ByVal Value As String)
            mFTPUser = Value
        End Set
    End Property

    Public WriteOnly Property FTPPassword() As String
        Set(ByVal Value As String)
            mFTPPassword = Value
        End Set
    End Property

    Public ReadOnly Property FTPStateConnected() As Boolean
        Get
            Return mFTPConnected
        End Get
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Connects at once. A bad port or a failed connect is reported through ErrorOccured and leaves
    ''' Connected False.
    ''' </summary>
    Public Sub New(ByVal ServerAddr As IPAddress, ByVal FtpPort As Integer)

        MyBase.new()

        BuildConnection(ServerAddr, FtpPort)

    End Sub

    ''' <summary>
    ''' Resolves the host name and uses only the first address returned. A lookup failure shows the
    ''' exception text in a message box, and Dispose then has nothing to close because no connection
    ''' was made.
    ''' </summary>
    Public Sub New(ByVal ServerAddr As String, ByVal FtpPort As Integer)

        MyBase.new()
        Try
            BuildConnection(Dns.GetHostEntry(ServerAddr).AddressList(0), FtpPort)
        Catch tExcep As Exception
            MsgBox(tExcep.ToString())
            Me.Dispose()
        End Try
    End Sub

#End Region

#Region "Connect"
    'Connects to the server using cUser as username and cPwd as password
    'returns TRUE if connected to server
    'returns FALSE if connection failed
    Public Function Connect(Optional ByVal cUser As String = "", Optional ByVal cPwd As String = "") As Boolean

        ' A blank or whitespace-only argument falls back to the value set through FTPUser or
        ' FTPPassword. Any exception, including trimming a Nothing argument, makes the result
        ' False.
        Try
            If cUser.Trim().Length = 0 Then cUser = mFTPUser
            If cPwd.Trim().Length = 0 Then cPwd = mFTPPassword
            If FTPStateConnected = True Then
                Me.Close()
            End If
            ' IdVerify returns False without sending anything when the control connection is not
            ' up.
            Return IdVerify(cUser, cPwd)
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region

#Region "Destroy"
    ''' <summary>
    ''' Sends QUIT through Close only while the control connection is marked connected, so calling
    ''' it twice is harmless.
    ''' </summary>
    Protected Sub Dispose()

        If mConnected = True Then
            Me.Close()

        End If

    End Sub
#End Region

#Region "BuildConnection"
    Private Sub BuildConnection(ByVal ServerAddr As IPAddress, ByVal FtpPort As Integer)

        ' IPEndPoint.MaxPort is 65535, so ports 0 and 65536 are both rejected here before any
        ' socket work.
        If (FtpPort <= 0 Or FtpPort > IPEndPoint.MaxPort) Then
            RaiseEvent ErrorOccured(EC.InvalidEntry, "Port number must be between 1 and 65535!")
            Exit Sub
        End If
        mServerAddr = ServerAddr
        mFTPPort = FtpPort

        Try
            mTCPClient.Connect(ServerAddr, FtpPort)

            mNetStream = mTCPClient.GetStream()

            ' The greeting decides whether one more read is needed. "220 Ready" ends at once.
            ' "220-Hello" followed by "220 Ready" in the same read contains a line feed before
            ' "220 ", so nothing more is read. "220-Hello" arriving alone triggers a second read
            ' for the closing line. A reply shorter than four characters makes Substring throw,
            ' which is reported as BuildConnectionFailed.
            Dim strResp As String = MyClass.GetResponse()

            If strResp.Substring(0, 4) <> "220 " Then
                If strResp.Substring(0, 3) <> "220" Then
                    RaiseEvent ErrorOccured(EC.ServerImproper, "Serever replied improperly during connection!")
                ElseIf strResp.IndexOf(vbLf & "220 ") < 0 Then ' the greeting's last line is still to come
                    MyClass.GetResponse()
                End If
            End If

            'client connected successfully to FTPServer
            mConnected = True

        Catch ex As Exception
            ' A refused or unreachable server ends here with mConnected left False.
            RaiseEvent ErrorOccured(EC.BuildConnectionFailed, ex.ToString)

        End Try

    End Sub
#End Region

#Region "Close"
    ''' <summary>
    ''' Sends QUIT and reads its answer before closing. The Finally closes again and clears the
    ''' flag, so the object counts as disconnected whether or not QUIT got through.
    ''' </summary>
    Public Sub Close()
        If mConnected = False Then Exit Sub

        mBytes = Nothing
        Try
            mBytes = ASCIIEncoding.ASCII.GetBytes("QUIT" & vbNewLine)
            mNetStream.Write(mBytes, 0, mBytes.Length)
            MyClass.GetResponse()
            'close the client TCP connection
            mTCPClient.Close()

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.ConnectionClosingFailed, ex.ToString)
        Finally
            mTCPClient.Close()
            mConnected = False
        End Try

    End Sub
#End Region

#Region "FTP Server Response"
    ''' <summary>
    ''' Blocks on the first Read until something arrives, then keeps reading only while more bytes
    ''' are already waiting. Text that arrives later is left for the next call, which is why callers
    ''' sometimes read twice. The buffer gets ReceiveBufferSize plus one elements because ReDim
    ''' takes an upper bound. A closed connection yields an empty string and raises no event.
    ''' </summary>
    Private Function GetResponse() As String

        Dim strResp As String = String.Empty

        Do
            ReDim mBytes(mTCPClient.ReceiveBufferSize)
            intBytesRec = mNetStream.Read(mBytes, 0, _
                                            mTCPClient.ReceiveBufferSize)

            strResp += ASCIIEncoding.ASCII.GetString( _
                        mBytes, 0, intBytesRec)

        Loop While mNetStream.DataAvailable

        If strResp.Length > 0 Then RaiseEvent ServerReplied(strResp)
        mFTPResponse += strResp
        Return strResp
    End Function

    'a transfer's 1xx reply is followed by the one that closes it, unless both came in one read
    Private Function GetTransferReply(ByVal strResp As String) As String
        Dim strLines() As String = strResp.TrimEnd().Split(CChar(vbLf))
        If strLines(strLines.Length - 1).StartsWith("1") Then Return MyClass.GetResponse()
        Return strLines(strLines.Length - 1)
    End Function
#End Region

#Region "IDVerify"
    'returns TRUE once the server accepted user and password
    Public Function IdVerify(ByVal strID As String, ByVal strPW As String) As Boolean

        Dim strCmd As String
        If mConnected Then
            strCmd = "USER " + strID + vbNewLine
            RaiseEvent ServerCalled(strCmd)

            mBytes = ASCIIEncoding.ASCII.GetBytes(strCmd)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strCmd = MyClass.GetResponse()
            If strCmd.Substring(0, 4) <> "331 " Then
                RaiseEvent ErrorOccured(EC.ServerRejectedUser, "Server rejected user " + strID + "!")
                Exit Function
            End If

            strCmd = "PASS " + strPW + vbNewLine
            RaiseEvent ServerCalled("PASS ****" + vbNewLine)
            mBytes = ASCIIEncoding.ASCII.GetBytes(strCmd)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strCmd = MyClass.GetResponse()
            ' Before the reply is drained, DoEvents gives queued UI messages a turn. Any remaining
            ' welcome lines are then read off, so they are not mistaken for the reply to the next
            ' command.
            If strCmd.Substring(0, 3) <> "230" Then ' also "230-", the first line of a longer welcome
                RaiseEvent ErrorOccured(EC.ServerRejectedPass, _
                        "Incorrect password! " + _
                        "Server rejected password...")
            Else
                IdVerify = True
                System.Windows.Forms.Application.DoEvents()
                If mNetStream.DataAvailable Then
                    strCmd = MyClass.GetResponse()
                End If
            End If
        End If

    End Function
#End Region

#Region "DirList"
    ''' <summary>
    ''' The passive connection must be open before LIST is sent. The listing is read until the
    ''' server closes the data connection, and only then is the final reply collected. Any failure
    ''' raises DirListFailed and returns an empty string.
    ''' </summary>
    Public Function DirList(Optional ByVal cDirectory As String = "..") As String

        Dim memStream As New MemoryStream
        Dim strDir As String = String.Empty

        If mConnected = False Then Return String.Empty

        Try
            Dim intPort As Integer = cmdPasv2Port() ' get tcpclient ready to receive

            Dim strCommand As String

            ' The default ".." is not sent as a path. It selects a listing of the current
            ' directory with the -aL switches.
            If cDirectory = ".." Then    'current directory
                strCommand = "LIST -aL" & vbNewLine
            Else
                strCommand = "LIST " & cDirectory & vbNewLine
            End If
            RaiseEvent ServerCalled(strCommand)
            mBytes = ASCIIEncoding.ASCII.GetBytes(strCommand)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strCommand = MyClass.GetResponse()
            If Not strCommand.StartsWith("1") Then mTCPData.Close() : Throw New IOException(strCommand) ' refused: no data comes
            memStream = MyClass.GetInfo(intPort) ' get information
            MyClass.GetTransferReply(strCommand)

            ' ASCII decoding turns any byte above 127 into a question mark.
            strDir = ASCIIEncoding.ASCII.GetString(memStream.ToArray(), 0, _
                                                    memStream.Length)
            Return strDir
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DirListFailed, ex.ToString)
            Return strDir
        End Try

    End Function
#End Region

#Region "Pasv2Port"
    ''' <summary>
    ''' Sends PASV and turns the reply into a port number, then opens the data connection to the
    ''' control server's own address. It returns 0 without sending anything when not connected.
    ''' Parse errors propagate to the caller.
    ''' </summary>
    Public Function cmdPasv2Port() As Integer

        If mConnected = False Then Exit Function ' not connected anymore

        mBytes = Nothing
        Dim intFirst, intSecond As Integer
        Dim strPasv As String
        strPasv = "PASV" & vbNewLine
        RaiseEvent ServerCalled(strPasv)

        mBytes = ASCIIEncoding.ASCII.GetBytes(strPasv)
        Try
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strPasv = MyClass.GetResponse() ' the message container of getresponse
            ' The comparison is between strings, so a second read happens only when the first
            ' reply is not "227 " and begins with 1, 2 or 3. After a 4xx or 5xx answer, the parse
            ' below fails and throws.
            If strPasv.Substring(0, 4) <> "227 " And strPasv.Substring(0, 1) < "4" Then
                strPasv = MyClass.GetResponse() ' for some computers, another feed is needed (not after a 4xx/5xx answer)
            End If
            ' The accumulated buffer is parsed instead of the last read, which works because the
            ' search runs from its end, where the 227 text sits.
            strPasv = mFTPResponse ' the message stored most recently by getresponse is needed

            'Second is second to the last (,)
            intFirst = strPasv.LastIndexOf(",")

            'Adjust the firstLast to be after last comma
            intSecond = strPasv.LastIndexOf(")")

            'If there is no ) on string(some computers respond with \r)
            If intSecond < intFirst Then intSecond = strPasv.LastIndexOf(vbCr)

            cmdPasv2Port = CType(strPasv.Substring(intFirst + 1, intSecond - _
                                                            intFirst - 1), Integer)
            strPasv = strPasv.Substring(1, intFirst - 1)
            intSecond = intFirst
            intFirst = strPasv.LastIndexOf(",")

            ' For "227 Entering Passive Mode (10,0,0,5,19,137)", the low byte 137 has already been
            ' taken. The string was cut to start one character later and stop before the last
            ' comma, so the earlier comma now frames "19", and the subtraction of 2 offsets that
            ' one-character shift. The port is 19 × 256 + 137 = 5001.
            cmdPasv2Port = (256 * (CType(strPasv.Substring(intFirst + 1, _
                            intSecond - intFirst - 2), Integer))) + _
                            cmdPasv2Port

            mTCPData = New TcpClient(mServerAddr.ToString(), _
                                                            cmdPasv2Port)
            mTCPData.ReceiveBufferSize = 16384

            mDataStream = mTCPData.GetStream

        Catch ex As Exception
            ' Rethrown unchanged so the calling operation reports the failure under its own error
            ' code.
            Throw
        End Try

    End Function
#End Region

#Region "OtherPortGet"
    ''' <summary>
    ''' Reads the data connection into memory. An expected length of 0 means reading until the
    ''' server closes, when Read returns 0. A positive length stops once that many bytes have
    ''' arrived or the connection closes. A negative length raises InvalidFileLength and returns
    ''' Nothing. The returned stream is positioned at its end, and callers use ToArray, which
    ''' ignores position.
    ''' </summary>
    Private Function OtherPortGet(ByVal intDataPort As Integer, Optional ByVal BytesWillRec As Long = 0) As MemoryStream

        Dim memStream As New MemoryStream
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid file length!")
            Exit Function
        End If

        Try
            Dim BytesRecd As Long
            ReDim mBytes(mTCPData.ReceiveBufferSize)
            intBytesRec = mDataStream.Read(mBytes, 0, _
                                                   mTCPData.ReceiveBufferSize)
            ' The first chunk is read before either loop, so an empty file or listing ends after
            ' this single read of zero bytes.
            memStream.Write(mBytes, 0, intBytesRec)
            BytesRecd = intBytesRec
            RaiseEvent Transferring(BytesRecd, BytesWillRec)
            If BytesWillRec = 0 Then
                While intBytesRec > 0
                    ReDim mBytes(mTCPData.ReceiveBufferSize)
                    intBytesRec = mDataStream.Read(mBytes, 0, _
                                                       mTCPData.ReceiveBufferSize)
                    memStream.Write(mBytes, 0, intBytesRec)
                    BytesRecd += intBytesRec
                    RaiseEvent Transferring(BytesRecd, BytesWillRec)
                    Beep()
                    System.Windows.Forms.Application.DoEvents()
                End While
            Else
                Do While BytesRecd < BytesWillRec And intBytesRec > 0
                    ReDim mBytes(mTCPData.ReceiveBufferSize)
                    intBytesRec = mDataStream.Read(mBytes, 0, _
                                                            mTCPData.ReceiveBufferSize)
                    memStream.Write(mBytes, 0, intBytesRec)
                    BytesRecd += intBytesRec
                    RaiseEvent Transferring(BytesRecd, BytesWillRec)
                Loop
            End If

            mTCPData.Close()
            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DownloadFailed, ex.ToString)
            Return Nothing
        End Try
    End Function
#End Region

#Region "OtherPortPut1"
    ''' <summary>
    ''' Reads the whole file into a buffer sized exactly to its length and sends it in 16384-byte
    ''' slices, copying each slice into the returned stream. For a 40000-byte file the slices are
    ''' 16384, 16384 and 7232. Closing the data stream afterwards marks the end of the upload for
    ''' the server.
    ''' </summary>
    Private Function OtherPortPut1(ByVal intDataPort As Integer, ByVal strFN As String, Optional ByVal BytesWillRec As Long = 0) As MemoryStream
        
        Dim memStream As New MemoryStream
        Dim intBytesLeft As Integer
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid declared file length!")
            Exit Function
        End If

        Try
            Dim BytesRecd As Long
            ReDim mBytes(FileLen(strFN) - 1) ' as many bytes as the file holds: no zero byte is sent after them
            Dim fsRead As FileStream
            fsRead = System.IO.File.OpenRead(strFN)
            intBytesRec = fsRead.Read(mBytes, 0, FileLen(strFN))
            fsRead.Close()
            intBytesLeft = 16384

            While BytesRecd < mBytes.Length
                If mBytes.Length - BytesRecd < 16384 Then
                    intBytesLeft = CType(mBytes.Length - BytesRecd, Integer)
                End If
                memStream.Write(mBytes, CType(BytesRecd, Integer), intBytesLeft)

                mDataStream.Write(mBytes, CType(BytesRecd, Integer), intBytesLeft)
                BytesRecd += intBytesLeft
                System.Windows.Forms.Application.DoEvents()
            End While

            mDataStream.Close()
            mTCPData.Close()
            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.UploadFailed, ex.ToString)
            Return Nothing
        End Try
    End Function
#End Region

#Region "OtherPortPut"
    ''' <summary>
    ''' Sends a local file over the current data connection in one write. Closing the connection is
    ''' what tells the server the upload is complete.
    ''' </summary>
    Private Function OtherPortPut(ByVal intDataPort As Integer, ByVal strFN As String, Optional ByVal BytesWillRec As Long = 0) As MemoryStream
        Dim memStream As New MemoryStream
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid declared file length!")
            Exit Function
        End If

        Try
            ' ReDim takes an upper bound, so a 10-byte file gets an 11-byte buffer. The Write
            ' below sends Length minus 1, which is exactly the 10 file bytes.
            ReDim mBytes(FileLen(strFN))

            Dim fsRead As FileStream
            fsRead = System.IO.File.OpenRead(strFN)
            intBytesRec = fsRead.Read(mBytes, 0, FileLen(strFN))
            fsRead.Close()

            memStream.Write(mBytes, 0, mBytes.Length - 1)
            memStream.WriteTo(mDataStream)
            mDataStream.Close()
            mTCPData.Close()

            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.UploadFailed, ex.ToString)

            Return Nothing
        End Try

    End Function
#End Region

#Region "FTPCommand"
    ''' <summary>
    ''' Appends the line break, sends, and returns only the first read's reply. The result is an
    ''' empty string when not connected or on failure, so callers testing with StartsWith simply get
    ''' False.
    ''' </summary>
    Public Function FtpCommand(ByVal strCommand As String) As String

        If mConnected = False Then Return String.Empty

        Try
            mBytes = Nothing

            RaiseEvent ServerCalled(strCommand & vbNewLine)

            mBytes = ASCIIEncoding.ASCII.GetBytes( _
                            strCommand & vbNewLine)

            mNetStream.Write(mBytes, 0, mBytes.Length)

            Return MyClass.GetResponse()

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPCommandFailed, ex.ToString)
            Return String.Empty
        End Try

    End Function
#End Region

#Region "FTPGetFile"
    ''' <summary>
    ''' Downloads strFile to the local path strDest and also returns the bytes. The order is binary
    ''' type, PASV, RETR, data, local write, then the final reply. intSize is the expected length,
    ''' and 0 means reading until the server closes.
    ''' </summary>
    Public Function FtpGetFile(ByVal strFile As String, ByVal strDest As String, _
                                    ByVal intSize As Long) As MemoryStream
        'either downloads and load via memstream or loads into file
        Dim memStream As New MemoryStream()
        If mConnected = False Then Return Nothing

        Try
            Dim strResp As String

            strResp = "TYPE I" ' for image type
            FtpCommand(strResp)

            Dim intPort As Integer = cmdPasv2Port()
            strResp = "RETR " + strFile
            strResp = FtpCommand(strResp)
            ' Without a 1xx answer no data will come, so the opened data connection is closed and
            ' the IOException ends the download as FTPGetFileFailed.
            If Not strResp.StartsWith("1") Then mTCPData.Close() : Throw New IOException(strResp) ' refused: no data comes

            ' If the read fails it returns Nothing, and the ToArray call then throws, which is
            ' reported as FTPGetFileFailed.
            memStream = OtherPortGet(intPort, intSize)
            Dim fileBytes As Byte()
            fileBytes = memStream.ToArray
            Dim flstr As System.IO.FileStream = System.IO.File.OpenWrite(strDest)
            flstr.Write(fileBytes, 0, fileBytes.Length)
            ' OpenWrite keeps an existing file's old length, so this truncates leftover bytes when
            ' the new file is shorter.
            flstr.SetLength(fileBytes.Length)
            flstr.Close()
            strResp = MyClass.GetTransferReply(strResp)
            ' Only a final reply beginning "226 " counts as success. The data already written
            ' locally stays either way.
            If strResp.Substring(0, 4) <> "226 " Then _
                    RaiseEvent ErrorOccured( _
                        EC.DownUpLoadFailure, "Transfer failure!")
            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPGetFileFailed, ex.ToString)
            Return Nothing
        End Try

    End Function
#End Region

#Region "FTPPutFile"
    ''' <summary>
    ''' Uploads the local file strFile as strDest on the server. The order is binary type, PASV,
    ''' STOR, data, close, then the final reply read from the STOR answer.
    ''' </summary>
    Public Function FtpPutFile(ByVal strFile As String, ByVal strDest As String, _
                                        ByVal intSize As Long) As MemoryStream
        Dim memStream As New MemoryStream()

        If mConnected = False Then Return Nothing

        Try
            Dim strResp As String

            strResp = FtpCommand("TYPE I") ' for image type
            Dim intPort As Integer = cmdPasv2Port()

            Dim strStor As String = FtpCommand("STOR " + strDest)
            Dim i As Integer
            Dim j As Integer
            ' Takes the text between the last "(" before the last ")" and the next space, so
            ' "(1024 bytes)" gives "1024". Any exception from this parse is reported as
            ' FTPPutFileFailed before the upload starts.
            i = mFTPResponse.LastIndexOf(")", (mFTPResponse.Length - 1))
            j = mFTPResponse.LastIndexOf("(", i)
            i = mFTPResponse.IndexOf(" ", j)
            strResp = mFTPResponse.Substring(j + 1, i - j - 1)

            memStream = OtherPortPut(intPort, strFile, intSize)
            ' If the STOR reply held only the 150 line, the closing reply is read here after the
            ' data connection was closed.
            strResp = MyClass.GetTransferReply(strStor)
            If strResp.Substring(0, 4) <> "226 " Then _
                    RaiseEvent ErrorOccured( _
                        EC.DownUpLoadFailure, "Transfer failure!")
            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.FTPPutFileFailed, ex.ToString)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Fileinformation"
    ''' <summary>
    ''' Lists a single path the same way DirList does. A refusal instead raises ServerDeniedDirList
    ''' and returns an empty string without throwing.
    ''' </summary>
    Public Function FileDet(ByVal strFN As String) As String

        Dim memStream As New MemoryStream
        If mConnected = False Then Return String.Empty

        Try
            Dim intPort As Integer = cmdPasv2Port() ' get tcpclient ready to receive

            Dim strCommand As String
            strCommand = "LIST " & strFN & vbNewLine
            RaiseEvent ServerCalled(strCommand)
            mBytes = ASCIIEncoding.ASCII.GetBytes(strCommand)
            mNetStream.Write(mBytes, 0, mBytes.Length)

            strCommand = MyClass.GetResponse()
            If Not strCommand.StartsWith("1") Then ' 125 or 150 grants the listing; else no data comes
                RaiseEvent ErrorOccured(EC.ServerDeniedDirList, "Server denied DirListCommand!")
                mTCPData.Close()
                Return String.Empty
            End If
            memStream = MyClass.GetInfo(intPort) ' get information

            Dim strDir As String
            strDir = ASCIIEncoding.ASCII.GetString(memStream.ToArray(), 0, _
                                                    memStream.Length)
            MyClass.GetTransferReply(strCommand)
            Return strDir
        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DirListFailed, ex.ToString)
            Return String.Empty
        End Try

    End Function
#End Region

#Region "GetInfo"
    ''' <summary>
    ''' Same reading rules as OtherPortGet, without Transferring events. It is used for listings,
    ''' and it closes the data connection when done.
    ''' </summary>
    Private Function GetInfo(ByVal intDataPort As Integer, Optional ByVal BytesWillRec As Long = 0) As MemoryStream

        Dim memStream As New MemoryStream
        If BytesWillRec < 0 Then
            RaiseEvent ErrorOccured(EC.InvalidFileLength, "Invalid file length!")
            Exit Function
        End If

        Try
            Dim BytesRecd As Long
            ReDim mBytes(mTCPData.ReceiveBufferSize)
            intBytesRec = mDataStream.Read(mBytes, 0, _
                                                   mTCPData.ReceiveBufferSize)
            memStream.Write(mBytes, 0, intBytesRec)
            BytesRecd = intBytesRec
            If BytesWillRec = 0 Then
                While intBytesRec > 0
                    ReDim mBytes(mTCPData.ReceiveBufferSize)
                    intBytesRec = mDataStream.Read(mBytes, 0, _
                                                       mTCPData.ReceiveBufferSize)
                    memStream.Write(mBytes, 0, intBytesRec)
                    BytesRecd += intBytesRec
                    Beep()
                    System.Windows.Forms.Application.DoEvents()
                End While
            Else
                Do While BytesRecd < BytesWillRec And intBytesRec > 0
                    ReDim mBytes(mTCPData.ReceiveBufferSize)
                    intBytesRec = mDataStream.Read(mBytes, 0, _
                                                            mTCPData.ReceiveBufferSize)
                    memStream.Write(mBytes, 0, intBytesRec)
                    BytesRecd += intBytesRec
                Loop
            End If

            mTCPData.Close()
            Return memStream

        Catch ex As Exception
            RaiseEvent ErrorOccured(EC.DownloadFailed, ex.ToString)
            Return Nothing
        End Try

    End Function
#End Region

#Region "FolderOp"
    ''' <summary>
    ''' Creating succeeds only on "257 " and removing only on "250 ". When not connected, FtpCommand
    ''' returns an empty string, so the result is False.
    ''' </summary>
    Public Function FolderOp(ByVal cName As String, Optional ByVal bCreate As Boolean = True) As Boolean
        If bCreate Then 'Create a new Folder
            Return (FtpCommand("MKD " & cName).StartsWith("257 "))
        Else ' Delete existing folder
            Return (FtpCommand("RMD " & cName).StartsWith("250 "))
        End If
    End Function

#End Region

#Region "RenameFile"
    ''' <summary>
    ''' And evaluates both sides, so RNTO is sent even when RNFR was not answered with 350. The
    ''' result is True only when both replies match.
    ''' </summary>
    Public Function RenameFile(ByVal cOldName As String, ByVal cNewName As String) As Boolean
        Dim bMustRet As Boolean = (FtpCommand("RNFR " & cOldName).StartsWith("350 "))
        bMustRet = bMustRet And (FtpCommand("RNTO " & cNewName).StartsWith("250 "))
        Return bMustRet
    End Function
#End Region

#Region "Deletefile"

    Public Function DeleteFile(ByVal cFileName As String) As Boolean

        ' Only a reply beginning "250 " counts as deleted.
        Return (FtpCommand("DELE " & cFileName).StartsWith("250 "))
    End Function

#End Region

''' <summary>
''' Creates the object without connecting. Every operation that checks mConnected then returns its
''' empty or False result.
''' </summary>
Public Sub New()
    MyBase.New()
End Sub

End Class
End Namespace
