Imports Xunit

Public Class WaveEventsTests
    <Fact>
    Public Sub Smoke()
        Assert.True(True)
    End Sub
End Class
