Imports Fenvora
Imports Xunit

' EvtaNexAppInfos on this test assembly (SDK defaults: title = assembly name, version 1.0.0.0).
Public Class AppInfosTests

    <Fact>
    Public Sub TitleVersionAndPathOfAnAssembly()
        Dim asm As Reflection.Assembly = GetType(AppInfosTests).Assembly
        Dim info As New EvtaNexAppInfos(asm)

        Assert.Equal("Fenvora.Tests", info.GetTitle())
        Assert.Equal("1.0.0.0", info.getVersion(True))
        Assert.Equal("1.0.0", info.getVersion(False))
        Assert.Equal(IO.Path.GetDirectoryName(asm.Location), info.GetPath())
    End Sub

End Class
