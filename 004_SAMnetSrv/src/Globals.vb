Imports System.Threading

'========================================================================
' Severity / Log-Categories
'
Public Enum LogCat
    LOG_SERVICE
    LOG_MSG
    LOG_VRS
    LOG_WAVE
    LOG_CALL
    LOG_TAPI
    LOG_CFG
    LOG_CPND
    LOG_BKGD
End Enum

Namespace Messaging
    ''' <summary>
    ''' Win32 named-pipe declarations plus a server endpoint and a client helper. PipeEndpoint
    ''' creates one message-mode pipe instance and services it on its own thread, raising onData for
    ''' each received chunk. sendMessage is the client side, and Close also uses it to wake the
    ''' server thread.
    ''' </summary>
    Public Module Pipe
        ' The following constants are defined in WINBASE.H.
        Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
        Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
        Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
        Const PIPE_ACCESS_INBOUND As Short = &H1S
        Const PIPE_UNLIMITED_INSTANCES As Short = 255
        Const PIPE_ACCESS_DUPLEX As Short = &H3S
        Const PIPE_READMODE_MESSAGE As Short = &H2S
        Const PIPE_READMODE_BYTE As Short = &H0S
        Const PIPE_TYPE_MESSAGE As Short = &H4S
        Const PIPE_TYPE_BYTE As Short = &H0S
        Const PIPE_WAIT As Short = &H0S
        ''' <summary>
        ''' ReadFile reports this when a message is longer than the buffer; the reader keeps reading
        ''' until the rest has arrived.
        ''' </summary>
        Const ERROR_MORE_DATA As Long = 234
        ''' <summary>
        ''' ConnectNamedPipe fails with this code when a client connected before the call was made;
        ''' the reader treats it as a success.
        ''' </summary>
        Const ERROR_PIPE_CONNECTED As Long = 535
        Const INVALID_HANDLE_VALUE As Short = -1

        ' Needed for the SECURITY_ATTRIBUTES structure, next.
        Private Structure SECURITY_ATTRIBUTES
            ''' <summary>
            ''' nLength is set from Len(sa) before the structure is passed to CreateNamedPipe.
            ''' </summary>
            Dim nLength As Integer
            Dim lpSecurityDescriptor As Integer
            Dim bInheritHandle As Short
        End Structure

        ''' <summary>
        ''' CallNamedPipe connects, writes one message, reads the reply and closes, all in a single
        ''' call. The "A" alias marshals the pipe name as ANSI.
        ''' </summary>
        Public Declare Function CallNamedPipe Lib "kernel32" _
        Alias "CallNamedPipeA" (ByVal lpNamedPipeName As String, _
                                ByVal lpInBuffer() As Byte, _
                                ByVal nInBufferSize As Integer, _
                                ByVal lpOutBuffer() As Byte, _
                                ByVal nOutBufferSize As Integer, _
                                ByRef lpBytesRead As Integer, _
                                ByVal nTimeOut As Integer) As Integer

        ''' <summary>
        ''' sa is passed ByRef, so CreateNamedPipe receives a pointer to the structure.
        ''' </summary>
        Private Declare Function CreateNamedPipe Lib "kernel32" _
        Alias "CreateNamedPipeA" (ByVal lpName As String, _
        ByVal dwOpenMode As Integer, _
        ByVal dwPipeMode As Integer, _
        ByVal nMaxInstances As Integer, _
        ByVal nOutBufferSize As Integer, _
        ByVal nInBufferSize As Integer, _
        ByVal nDefaultTimeOut As Integer, _
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer

        Private Declare Function ConnectNamedPipe Lib "kernel32" ( _
            ByVal hNamedPipe As Integer, _
            ByVal lpOverlapped As Integer) As Integer

        Private Declare Function DisconnectNamedPipe Lib "kernel32" ( _
            ByVal hNamedPipe As Integer) As Integer

        ''' <summary>
        ''' Used only to send the zero-length reply that ends each client transaction.
        ''' </summary>
        Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
        Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
        Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
        Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
        Private Declare Function GetLastError Lib "kernel32" () As Integer

        ' Needed to allocate the Security Descriptor for the pipe.
        Public Declare Function GlobalAlloc Lib "kernel32" _
        (ByVal wFlags As Integer, ByVal dwBytes As Integer) As Integer
        Public Declare Function GlobalFree Lib "kernel32" _
        (ByVal hMem As Integer) As Integer

        ' Initializes the Security Descriptor for the pipe.
        Public Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal dwRevision As Integer) As Integer
        ' Sets the DACL of a security descriptor.
        Public Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal bDaclPresent As Integer, ByVal pDacl As Integer, ByVal bDaclDefaulted As Integer) As Integer

        ' The corresponding structure values are defined in WINNT.H
        Public Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = 20
        Public Const SECURITY_DESCRIPTOR_REVISION As Integer = 1

        ' The corresponding GMEM_ memory allocation specifications
        ' are defined in WINBASE.H
        Public Const GMEM_FIXED As Integer = &H0
        Public Const GMEM_ZEROINIT As Integer = &H40
        ''' <summary>
        ''' Fixed, zero-initialised memory means the value returned by GlobalAlloc is itself a
        ''' pointer, which is how pSD and pAcl are used.
        ''' </summary>
        Public Const GPTR As Integer = (GMEM_FIXED Or GMEM_ZEROINIT)


        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' Basis PipeEndpont class
        Public Class PipeEndpoint
            ''' <summary>
            ''' Owned by the reader thread, which closes it after its loop ends.
            ''' </summary>
            Dim hPipe As Integer
            ''' <summary>
            ''' Maximum bytes per ReadFile; longer messages arrive in several chunks, and each chunk
            ''' raises onData.
            ''' </summary>
            Const BUFFSIZE As Integer = 1000
            Dim recvBuffer() As Byte
            ''' <summary>
            ''' Set by Close and checked by ReaderThread once per handled connection.
            ''' </summary>
            Dim doStop As Boolean

            ''' <summary>
            ''' Raised on the reader thread, so handlers run there and not on the thread that
            ''' created the endpoint.
            ''' </summary>
            Protected Event onData(ByVal data As String)
            Dim helpThread As Thread
            Dim sa As SECURITY_ATTRIBUTES
            Dim pSD As Long
            ''' <summary>
            ''' Kept so Close can connect to this endpoint's own pipe.
            ''' </summary>
            Dim name As String


            ''' <summary>
            ''' Builds a security descriptor, creates the pipe and starts the reader. If any step
            ''' fails, the constructor logs the failure and returns with no thread running, so
            ''' onData is never raised.
            ''' </summary>
            Public Sub New(ByVal pipeName As String)
                Dim r As Integer
                Dim pAcl As Integer

                name = pipeName
                Try
                    ' Initialize the Security Descriptor for the Named Pipe.
                    pSD = GlobalAlloc(GPTR, SECURITY_DESCRIPTOR_MIN_LENGTH)
                    r = InitializeSecurityDescriptor(pSD, SECURITY_DESCRIPTOR_REVISION)
                    If r <> 0 Then

                        ' The DACL gives LocalSystem and Administrators full control, and authenticated
                        ' users the read and write access that a client's CallNamedPipe opens the pipe with.
                        Dim acl As System.Security.AccessControl.RawAcl = New System.Security.AccessControl.RawSecurityDescriptor("D:(A;;GA;;;SY)(A;;GA;;;BA)(A;;GRGW;;;AU)").DiscretionaryAcl
                        ' The array's upper bound is BinaryLength - 1, so it holds exactly
                        ' BinaryLength bytes.
                        Dim aclBytes(acl.BinaryLength - 1) As Byte
                        acl.GetBinaryForm(aclBytes, 0)
                        pAcl = GlobalAlloc(GPTR, aclBytes.Length)
                        System.Runtime.InteropServices.Marshal.Copy(aclBytes, 0, New IntPtr(pAcl), aclBytes.Length)
                        ' -1 is a nonzero BOOL meaning the DACL is present; Nothing becomes 0 for
                        ' an Integer, meaning not defaulted.
                        r = SetSecurityDescriptorDacl(pSD, -1, pAcl, Nothing)
                        If r <> 0 Then

                            ' Create named PIPE
                            sa.nLength = Len(sa)
                            sa.lpSecurityDescriptor = pSD
                            ' A nonzero value makes the pipe handle inheritable.
                            sa.bInheritHandle = -1
                            ' Message type and message read mode keep each client write together
                            ' as one message. The other arguments allow up to 10 instances, set
                            ' buffer sizes of 10000 out and 2000 in, and a 10000 ms default
                            ' timeout. Only this one instance is created, so clients are served
                            ' one at a time.
                            hPipe = CreateNamedPipe(pipeName, PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH, PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE, 10, 10000, 2000, 10000, sa)
                            If hPipe = INVALID_HANDLE_VALUE Then
                                LogMsg(LogCat.LOG_MSG, "CreateNamedPipe() failed - error: 0x" & Hex(GetLastError()))
                                Exit Sub
                            Else
                                LogMsg(LogCat.LOG_MSG, "CreateNamedPipe() succeded - hPipe = " & hPipe)
                            End If

                            ' Start helper thread
                            LogMsg(LogCat.LOG_MSG, "starting receiver-thread")
                            helpThread = New Thread(New ThreadStart(AddressOf Me.ReaderThread))
                            helpThread.Start()

                        Else
                            LogMsg(LogCat.LOG_MSG, "SetSecurityDescriptorDacl() failed - error: 0x" & Hex(GetLastError()))
                        End If
                    Else
                        LogMsg(LogCat.LOG_MSG, "InitializeSecurityDescriptor() failed - error: 0x" & Hex(GetLastError()))
                    End If

                Catch ex As Exception
                    LogError(ex, "Create PipeEndpont", False)
                Finally
                    ' The pipe keeps its own copy of the security descriptor.
                    GlobalFree(pAcl) : GlobalFree(pSD)
                End Try
            End Sub

            ''' <summary>
            ''' Ends the reader thread: with doStop set, a message of our own wakes its
            ''' ConnectNamedPipe, and the thread closes the pipe once its loop ends.
            ''' </summary>
            Public Sub Close()
                ' doStop must be set before the wake-up message arrives; otherwise the reader
                ' would loop back to ConnectNamedPipe and block again.
                doStop = True
                ' The reader reads this empty message as 0 bytes and raises onData with an empty
                ' string, so handlers can see "" during shutdown.
                sendMessage(name, "")
            End Sub

            ''' <summary>
            ''' Each pass of the loop handles one client: wait for a connection, read the whole
            ''' message, send an empty reply, then disconnect. The loop repeats until doStop is set.
            ''' </summary>
            Private Sub ReaderThread()
                ' Runtime errors, including one thrown by an onData handler, continue at the next
                ' statement and do not end the loop.
                On Error Resume Next
                Dim r As Integer
                Dim dwRead As Integer
                Dim err As Integer
                Dim asc As New System.Text.ASCIIEncoding

                ' ReDim with an upper bound of BUFFSIZE gives 1001 elements; reads request at most
                ' 1000 bytes.
                ReDim recvBuffer(BUFFSIZE)
                Do
                    ' incoming connection
                    r = pipe.ConnectNamedPipe(hPipe, 0)
                    ' A client that connected before the call is reported as ERROR_PIPE_CONNECTED.
                    If r Or pipe.GetLastError() = ERROR_PIPE_CONNECTED Then
                        Do
                            ' For a 2500-byte message, the first two reads return 1000 bytes with
                            ' ERROR_MORE_DATA and the third returns 500 with success. That raises
                            ' three onData events, each decoding its chunk separately.
                            r = pipe.ReadFile(hPipe, recvBuffer, BUFFSIZE, dwRead, 0)
                            If r = 0 Then
                                err = pipe.GetLastError()
                            Else
                                err = 0
                            End If
                            If r Or err = ERROR_MORE_DATA Then
                                LogMsg(LogCat.LOG_MSG, "ReadFile(" & hPipe & ") succeeded - " & dwRead & " bytes received.")
                                ' ASCIIEncoding turns any byte above 127 into '?'.
                                RaiseEvent onData(asc.GetString(recvBuffer, 0, dwRead))
                            Else
                                LogMsg(LogCat.LOG_MSG, "ReadFile(" & hPipe & ") failed - error: 0x" & Hex(err))
                            End If
                        Loop While err = ERROR_MORE_DATA
                    Else
                        LogMsg(LogCat.LOG_MSG, "ConnectNamedPipe(" & hPipe & ") failed - error: 0x" & Hex(pipe.GetLastError()))
                    End If

                    ' disconnect transaction
                    pipe.WriteFile(hPipe, New Byte() {}, 0, dwRead, 0)
                    ' Disconnecting frees this single instance for the next ConnectNamedPipe.
                    r = pipe.DisconnectNamedPipe(hPipe)
                    If r = 0 Then
                        LogMsg(LogCat.LOG_MSG, "DisconnectNamedPipe(" & hPipe & ") failed - error: " & Hex(pipe.GetLastError))
                        ' release the client
                    End If

                Loop Until doStop
                ' Reached only after a pass in which doStop was found set, which normally means
                ' after Close's wake-up message.
                pipe.CloseHandle(hPipe)

            End Sub
        End Class

        ' Returns True if successful
        Public Function sendMessage(ByVal pipe As String, ByVal message As String) As Boolean
            ' Sends one message as a CallNamedPipe transaction and returns True when the call
            ' succeeds. Whatever the server replies is discarded.
            Dim asc As System.Text.ASCIIEncoding
            Dim inBuff() As Byte
            Dim outBuff() As Byte
            Dim r As Integer
            Dim errNr As Integer

            Try
                ' convert message to bytes
                ReDim outBuff(0)
                asc = New System.Text.ASCIIEncoding
                ' Characters outside ASCII are encoded as '?'. A Nothing message throws here and
                ' ends in the Catch block, returning False.
                inBuff = asc.GetBytes(message.ToCharArray, 0, message.Length)

                ' send message
                r = CallNamedPipe(pipe, inBuff, inBuff.Length, outBuff, 0, 0, 30000)
                ' The output buffer size is 0, and the call waits up to 30000 ms for a free pipe
                ' instance.
                If r Then
                    LogMsg(LogCat.LOG_MSG, "sendMessage(" & pipe & "," & message & ") - succeeded")
                    sendMessage = True
                Else
                    ' The error code is read immediately after the failed call, before logging can
                    ' run other API calls.
                    errNr = GetLastError()
                    LogMsg(LogCat.LOG_MSG, "sendMessage(" & pipe & "," & message & ") - returned error: 0x" & Hex(errNr))
                    sendMessage = False
                End If

            Catch ex As Exception
                ' Exceptions are logged without being rethrown, so callers only ever see False.
                LogError(ex, "sendMessage(" & pipe & "," & message & ")", False)
                Return False
            End Try
        End Function

    End Module
End Namespace
