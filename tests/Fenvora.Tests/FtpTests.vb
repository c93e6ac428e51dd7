Imports System.IO
Imports System.Net.Sockets
Imports Fenvora.EvtaNexFTPClient
Imports Xunit

''' <summary>
''' cFTP against a real FTP server (pyftpdlib from Debian's packages) on a loopback port.
''' </summary>
Public Class FtpServerFixture
    Implements IDisposable
    Public Const Port As Integer = 2121
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "samnet-ftp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    ''' <summary>pyftpdlib as Debian ships it, with one user.</summary>
    Public Sub New()
        Directory.CreateDirectory(Root)
        Dim script = Path.Combine(Root, "..", Path.GetFileName(Root) & ".py")
        File.WriteAllLines(script, {
            "import sys",
            "from pyftpdlib.authorizers import DummyAuthorizer",
            "from pyftpdlib.handlers import FTPHandler",
            "from pyftpdlib.servers import FTPServer",
            "FTPHandler.authorizer = DummyAuthorizer()",
            "FTPHandler.authorizer.add_user('samnet', 'secret', sys.argv[1], perm='elradfmw')",
            $"FTPServer(('127.0.0.1', {Port}), FTPHandler).serve_forever()"})
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"{script} {Root}") With {.UseShellExecute = False, .RedirectStandardError = True})
        server.BeginErrorReadLine()
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port) : End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill() : server.WaitForExit()
        Directory.Delete(Root, True)
        File.Delete(Path.Combine(Root, "..", Path.GetFileName(Root) & ".py"))
    End Sub
End Class

Public Class FtpTests
    Implements IClassFixture(Of FtpServerFixture)
    Private ReadOnly srv As FtpServerFixture

    Public Sub New(fixture As FtpServerFixture)
        srv = fixture
    End Sub

    ' The README's sequence and the other calls in one session: each transfer's closing reply is
    ' read by its own call, so the next command gets its own reply.
    <Fact>
    Public Sub OneSessionListsGetsPutsAndChangesTheServerFolder()
        Dim data(100000 - 1) As Byte
        Call New Random(1).NextBytes(data)
        File.WriteAllBytes(Path.Combine(srv.Root, "report.csv"), data)
        Dim local = Path.Combine(srv.Root, "..", Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(local, "billing data 123")
        Dim ftp As New cFTP("127.0.0.1", FtpServerFixture.Port)
        Assert.True(ftp.Connect("samnet", "secret"))
        Assert.Contains("report.csv", ftp.DirList())
        Assert.True(ftp.FolderOp("archive"))
        Assert.True(Directory.Exists(Path.Combine(srv.Root, "archive")))
        ftp.FtpGetFile("report.csv", local & ".down", 0)
        Assert.Equal(data, File.ReadAllBytes(local & ".down"))
        ' A declared size beyond the file's: the read ends when the server closes the data connection.
        Assert.True(Task.Run(Sub() ftp.FtpGetFile("report.csv", local & ".down", data.Length + 1000)).Wait(20000))
        Assert.Equal(data, File.ReadAllBytes(local & ".down"))
        Assert.True(ftp.FolderOp("archive", False))
        Assert.False(Directory.Exists(Path.Combine(srv.Root, "archive")))
        Assert.Contains("report.csv", ftp.FileDet("report.csv"))
        ' A long session: its replies pass 32767 characters before the upload.
        For n = 1 To 1000 : ftp.FtpCommand("NOOP") : Next
        ftp.FtpPutFile(local, "up.txt", 0)
        Assert.Equal("billing data 123", File.ReadAllText(Path.Combine(srv.Root, "up.txt")))
        Assert.True(ftp.RenameFile("up.txt", "moved.txt"))
        Assert.True(File.Exists(Path.Combine(srv.Root, "moved.txt")))
        Assert.True(ftp.DeleteFile("moved.txt"))
        Assert.False(File.Exists(Path.Combine(srv.Root, "moved.txt")))
        Assert.StartsWith("257 ", ftp.FtpCommand("PWD"))
        ftp.Close()
        Assert.False(ftp.Connected)
        Assert.False(ftp.FolderOp("archive"))
        Assert.False(ftp.RenameFile("report.csv", "moved.csv"))
        Assert.False(ftp.DeleteFile("report.csv"))
        File.Delete(local) : File.Delete(local & ".down")
    End Sub

    ' A listing or download that the server refuses (550, no such file) ends at once with its error
    ' and leaves the local file as it was; a granted one (pyftpdlib answers 125 or 150) raises none.
    <Fact>
    Public Sub RefusedListingOrDownloadEndsAtOnce()
        File.WriteAllText(Path.Combine(srv.Root, "here.csv"), "x")
        Dim local = Path.Combine(srv.Root, "..", Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(local, "kept")
        Dim errors As New List(Of Integer)
        Dim ftp As New cFTP("127.0.0.1", FtpServerFixture.Port)
        AddHandler ftp.ErrorOccured, Sub(code, msg) errors.Add(code)
        Assert.True(ftp.Connect("samnet", "secret"))
        Assert.Contains("here.csv", ftp.FileDet("here.csv"))
        Assert.Empty(errors)
        Assert.True(Task.Run(Sub() Assert.Equal("", ftp.DirList("nosuch"))).Wait(10000))
        Assert.True(Task.Run(Sub() Assert.Equal("", ftp.FileDet("nosuch.csv"))).Wait(10000))
        Assert.True(Task.Run(Sub() Assert.Null(ftp.FtpGetFile("nosuch.csv", local, 0))).Wait(10000))
        Assert.Equal("kept", File.ReadAllText(local))
        Assert.Equal({CInt(cFTP.EC.DirListFailed), CInt(cFTP.EC.ServerDeniedDirList), CInt(cFTP.EC.FTPGetFileFailed)}, errors)
        Assert.Contains("here.csv", ftp.DirList())
        ftp.Close()
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsReported()
        Dim errors As New List(Of Integer)
        Dim ftp As New cFTP("127.0.0.1", FtpServerFixture.Port)
        AddHandler ftp.ErrorOccured, Sub(code, msg) errors.Add(code)
        Assert.False(ftp.Connect("samnet", "wrong"))
        Assert.Equal({CInt(cFTP.EC.ServerRejectedPass)}, errors)
        ' With no server at all there is no login either.
        Assert.False(New cFTP("127.0.0.1", 1).Connect("samnet", "secret"))
    End Sub

    ' A server that greets and welcomes the login in two lines sent at once (as pyftpdlib does for a
    ' banner or login message over 75 characters), whose passive port cannot be reached (nothing
    ' listens on port 1), then that refuses PASV: each listing fails before LIST is sent (a server
    ' waits for the data connection before it answers LIST), and no reply is awaited after the
    ' greeting or the refusal.
    <Fact>
    Public Sub RefusedDataConnectionFailsTheListing()
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim seen As New List(Of String)
        Dim server = Task.Run(Sub()
                                  Using c = listener.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True}
                                      w.Write("220-SAMnet test server" & vbCrLf & "220 ready" & vbCrLf)
                                      Dim line = r.ReadLine()
                                      While line IsNot Nothing
                                          seen.Add(line)
                                          If line.StartsWith("USER") Then w.Write("331 password" & vbCrLf)
                                          If line.StartsWith("PASS") Then w.Write("230-Welcome" & vbCrLf & "230 logged in" & vbCrLf)
                                          If line = "PASV" Then w.Write(If(seen.FindAll(Function(l) l = "PASV").Count = 1, "227 Entering Passive Mode (127,0,0,1,0,1).", "550 Permission denied.") & vbCrLf)
                                          If line = "QUIT" Then w.Write("221 bye" & vbCrLf)
                                          line = r.ReadLine()
                                      End While
                                  End Using
                              End Sub)
        Dim errors As New List(Of Integer)
        Dim ftp As cFTP = Nothing
        Assert.True(Task.Run(Sub() ftp = New cFTP("127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port)).Wait(10000))
        AddHandler ftp.ErrorOccured, Sub(code, msg) errors.Add(code)
        Assert.True(ftp.Connect("samnet", "secret"))
        Assert.True(Task.Run(Sub() Assert.Equal("", ftp.DirList())).Wait(10000))
        Assert.True(Task.Run(Sub() Assert.Equal("", ftp.DirList())).Wait(10000))
        Assert.Equal({CInt(cFTP.EC.DirListFailed), CInt(cFTP.EC.DirListFailed)}, errors)
        Assert.DoesNotContain("LIST -aL", seen)
        ftp.Close()
        server.Wait(5000)
        listener.Stop()
    End Sub
End Class
