Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' The child process of PipeTests: the Mono C# shell loads this assembly in a child and calls
''' Listen, which closes its receiver once the test closes its input; the program then ends only
''' if Close ended the receiver's reader thread.
''' </summary>
Public Module PipeChild
    Friend Const PipeName As String = "\\.\pipe\SAMnetTests"
    Private WithEvents receiver As Messaging.MessageReceiver

    Public Sub Listen()
        receiver = New Messaging.MessageReceiver(PipeName)
        Console.WriteLine("ready")
        Console.ReadLine()
        receiver.Close()
    End Sub

    Private Sub receiver_onVrsData(ByVal message As String) Handles receiver.onVrsData
        Console.WriteLine("VRS:" & message)
    End Sub
End Module

Public Class PipeTests
    Private Const VRS As String = "x=VRS  " & vbCr

    ' Sends each text with sendMessage to a receiver in a child process and returns what its
    ' onVrsData got. sendMessage returns once the receiver has handled the text.
    Private Function Receive(ByVal ParamArray texts() As String) As String()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim pipes As String = Path.Combine(Path.GetTempPath(), "samnet-pipes-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("SAMNET_PIPE_DIR", pipes) ' read by the kernel32 stand-in
        Dim psi As New ProcessStartInfo("csharp", String.Format("-r:""{0}/SAMnetSrv.exe"" -r:""{0}/SAMnetSrv.Tests.dll"" -e {1}.Listen();", dir, GetType(PipeChild).FullName))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardInput = True
        psi.EnvironmentVariables("MONO_PATH") = dir
        Dim child As Process = Process.Start(psi)
        Try
            Assert.Equal("ready", child.StandardOutput.ReadLine())
            For Each text As String In texts
                Assert.True(Messaging.Pipe.sendMessage(PipeName, text))
            Next
            child.StandardInput.Close()
            Assert.True(child.WaitForExit(10000), "the receiver's program did not end")
        Finally
            If Not child.HasExited Then child.Kill()
            child.WaitForExit()
            If Directory.Exists(pipes) Then Directory.Delete(pipes, True)
            Environment.SetEnvironmentVariable("SAMNET_PIPE_DIR", Nothing)
        End Try
        Return child.StandardOutput.ReadToEnd().Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub VrsMessageReachesOnVrsData()
        Assert.Equal({"VRS:hello"}, Receive(VRS & "hello" & vbNullChar))
    End Sub

    ' The last send is longer than the receiver's read buffer (1000 bytes), so it comes in parts.
    <Fact>
    Public Sub MessagesAreSplitAtNulAndJoinedAcrossSendsAndReads()
        Dim longText As New String("L"c, 1500)
        Assert.Equal({"VRS:a", "VRS:b", "VRS:whole", "VRS:" & longText}, Receive(VRS & "a" & vbNullChar & VRS & "b" & vbNullChar, VRS & "wh", "ole" & vbNullChar, VRS & longText & vbNullChar))
    End Sub

    <Fact>
    Public Sub OtherReceiverAndMessageWithoutCrRaiseNothing()
        Assert.Empty(Receive("x=OTHER" & vbCr & "no" & vbNullChar & "no CR" & vbNullChar))
    End Sub

    <Fact>
    Public Sub SendMessageWithoutListenerReturnsFalse()
        Assert.False(Messaging.Pipe.sendMessage("\\.\pipe\SAMnetNobody", VRS & "lost" & vbNullChar))
    End Sub
End Class
