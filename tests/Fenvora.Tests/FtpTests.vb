Imports System.IO
Imports System.Net.Sockets
Imports Fenvora.EvtaNexFTPClient
Imports Xunit

''' <summary>
''' F5: cFTP against a real FTP server (pyftpdlib from Debian's packages) on a loopback port.
''' </summary>
Public Class FtpServerFixture
    Implements IDisposable
    Public Const Port As Integer = 2121
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "samnet-ftp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    ''' <summary>
    ''' pyftpdlib with one user. Its "226" reply waits a moment, as over a real network: cFTP reads
    ''' each reply with one read, so on loopback "150" and "226" could otherwise arrive as one.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Root)
        Dim script = Path.Combine(Root, "..", Path.GetFileName(Root) & ".py")
        File.WriteAllLines(script, {
            "import sys, time",
            "from pyftpdlib.authorizers import DummyAuthorizer",
            "from pyftpdlib.handlers import FTPHandler",
            "from pyftpdlib.servers import FTPServer",
            "class H(FTPHandler):",
            "    def respond(self, resp, logfun=None):",
            "        if resp[:3] == '226': time.sleep(0.2)",
            "        FTPHandler.respond(self, resp)",
            "H.authorizer = DummyAuthorizer()",
            "H.authorizer.add_user('samnet', 'secret', sys.argv[1], perm='elradfmw')",
            $"FTPServer(('127.0.0.1', {Port}), H).serve_forever()"})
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

    Private Function LoggedIn() As cFTP
        Dim ftp As New cFTP("127.0.0.1", FtpServerFixture.Port)
        ftp.Connect("samnet", "secret")
        Return ftp
    End Function

    <Fact>
    Public Sub PutListGetRenameDelete()
        Dim local = Path.Combine(srv.Root, "..", Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(local, "billing data 123")
        Dim ftp = LoggedIn()
        ftp.FtpPutFile(local, "up.txt", 0)
        Assert.Equal("billing data 123", File.ReadAllText(Path.Combine(srv.Root, "up.txt")))
        ftp.Close()

        ftp = LoggedIn()
        Assert.Contains("up.txt", ftp.DirList())
        ftp.Close()

        ftp = LoggedIn()
        Dim dest = local & ".down"
        ftp.FtpGetFile("up.txt", dest, New FileInfo(Path.Combine(srv.Root, "up.txt")).Length)
        Assert.Equal("billing data 123", File.ReadAllText(dest))
        Assert.True(ftp.RenameFile("up.txt", "moved.txt"))
        Assert.True(File.Exists(Path.Combine(srv.Root, "moved.txt")))
        Assert.True(ftp.DeleteFile("moved.txt"))
        Assert.False(File.Exists(Path.Combine(srv.Root, "moved.txt")))
        ftp.Close()
        File.Delete(local) : File.Delete(dest)
    End Sub

    <Fact>
    Public Sub FoldersAndRawCommand()
        Dim ftp = LoggedIn()
        Assert.True(ftp.FolderOp("archive"))
        Assert.True(Directory.Exists(Path.Combine(srv.Root, "archive")))
        Assert.True(ftp.FolderOp("archive", False))
        Assert.False(Directory.Exists(Path.Combine(srv.Root, "archive")))
        Assert.StartsWith("257 ", ftp.FtpCommand("PWD"))
        ftp.Close()
    End Sub

    <Fact>
    Public Sub WrongPasswordIsReported()
        Dim errors As New List(Of Integer)
        Dim ftp As New cFTP("127.0.0.1", FtpServerFixture.Port)
        AddHandler ftp.ErrorOccured, Sub(code, msg) errors.Add(code)
        ftp.Connect("samnet", "wrong")
        Assert.Equal({CInt(cFTP.EC.ServerRejectedPass)}, errors)
    End Sub
End Class
