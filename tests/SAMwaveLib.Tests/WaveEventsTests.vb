Imports System.Runtime.InteropServices.ComTypes
Imports SAMwaveLib
Imports Xunit

''' <summary>
''' playDone handlers reach the control's connection point through _IWaveCtrlEvents_EventProvider.
''' The connection point belongs to the COM control, which is not on this machine; this one only
''' keeps the advised sinks so the test can fire playDone on them.
''' </summary>
Public Class WaveEventsTests
    Implements IConnectionPointContainer, IConnectionPoint

    ''' <summary>
    ''' Each advised sink, keyed by the cookie that Advise handed out.
    ''' </summary>
    Private ReadOnly sinks As New Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Cookies start at 1 and only grow, so a removed cookie is never given out again.
    ''' </summary>
    Private nextCookie As Integer = 1
    ''' <summary>
    ''' The interface id last passed to FindConnectionPoint.
    ''' </summary>
    Private askedFor As Guid

    <Fact>
    Public Sub HandlersAreAdvisedDispatchedAndUnadvisedOneByOne()
        ' The provider gets this object as the control's connection-point container.
        Dim events As _IWaveCtrlEvents_Event = New _IWaveCtrlEvents_EventProvider(Me)
        Dim first As New List(Of Integer), second As New List(Of Integer)
        Dim h1 As _IWaveCtrlEvents_playDoneEventHandler = Sub(dev) first.Add(dev)
        Dim h2 As _IWaveCtrlEvents_playDoneEventHandler = Sub(dev) second.Add(dev)

        ' Each AddHandler advises its own sink, so two handlers leave two sinks.
        AddHandler events.playDone, h1
        AddHandler events.playDone, h2
        ' The provider asked for the connection point of the _IWaveCtrlEvents interface.
        Assert.Equal(GetType(_IWaveCtrlEvents).GUID, askedFor)
        Assert.Equal(2, sinks.Count)
        ' Each sink is fired with device 3, as the control would fire it.
        For Each sink In sinks.Values
            DirectCast(sink, _IWaveCtrlEvents).playDone(3)
        Next
        Assert.Equal({3}, first)
        Assert.Equal({3}, second)

        ' RemoveHandler unadvises only h1's sink by its cookie; the single sink left delivers to
        ' h2 alone.
        RemoveHandler events.playDone, h1
        Assert.Equal(1, sinks.Count)
        DirectCast(sinks.Values.Single(), _IWaveCtrlEvents).playDone(4)
        Assert.Equal({3}, first)
        Assert.Equal({3, 4}, second)
    End Sub

    Public Sub FindConnectionPoint(ByRef riid As Guid, ByRef ppCP As IConnectionPoint) Implements IConnectionPointContainer.FindConnectionPoint
        askedFor = riid
        ' This object serves as the connection point for any interface id.
        ppCP = Me
    End Sub

    Public Sub Advise(pUnkSink As Object, ByRef pdwCookie As Integer) Implements IConnectionPoint.Advise
        pdwCookie = nextCookie
        ' Stores the sink under the cookie given back to the provider, which passes it to Unadvise
        ' later.
        sinks(nextCookie) = pUnkSink
        nextCookie += 1
    End Sub

    Public Sub Unadvise(dwCookie As Integer) Implements IConnectionPoint.Unadvise
        ' Removing a cookie that is not there leaves the dictionary unchanged.
        sinks.Remove(dwCookie)
    End Sub

    ''' <summary>
    ''' The test never reaches these four members.
    ''' </summary>
    Public Sub EnumConnectionPoints(ByRef ppEnum As IEnumConnectionPoints) Implements IConnectionPointContainer.EnumConnectionPoints
        Throw New NotImplementedException()
    End Sub
    Public Sub GetConnectionInterface(ByRef pIID As Guid) Implements IConnectionPoint.GetConnectionInterface
        Throw New NotImplementedException()
    End Sub
    Public Sub GetConnectionPointContainer(ByRef ppCPC As IConnectionPointContainer) Implements IConnectionPoint.GetConnectionPointContainer
        Throw New NotImplementedException()
    End Sub
    Public Sub EnumConnections(ByRef ppEnum As IEnumConnections) Implements IConnectionPoint.EnumConnections
        Throw New NotImplementedException()
    End Sub
End Class
