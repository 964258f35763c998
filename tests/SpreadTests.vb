''' <summary>
''' Tests the Spread component without a window, mostly against daemons of its own on 4813 and 4823,
''' apart from the shared one on 4803. Event handlers fill the Arrived and PollingErrors queues,
''' which the tests poll with Pump. The shared collection keeps these tests from running alongside
''' Form1Tests.
''' </summary>
<Collection("Spread")>
Public Class SpreadTests
    Private ReadOnly Arrived As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly PollingErrors As New Concurrent.ConcurrentQueue(Of Integer)

    ' Runs body with a daemon of its own on port and a Spread connected to it at port@localhost,
    ' as Form1 joins it, recording what it raises; then disconnects.
    Private Sub OnOwnDaemon(ByVal port As Integer, ByVal body As Action(Of Daemon, Spread))
        Using other As New Daemon(port)
            Dim spread As New Spread
            AddHandler spread.MessageArrive, Sub(m) Arrived.Enqueue(m)
            AddHandler spread.SpreadPollingError, Sub(r) PollingErrors.Enqueue(r)
            spread.SpreadConfiguration = port & "@localhost"
            spread.StartConnect()
            Try
                body(other, spread)
            Finally
                ' DesInit runs before the Using disposes the daemon, so the disconnect reaches a
                ' running daemon unless body stopped it.
                spread.DesInit()
            End Try
        End Using
    End Sub

    ' The long messages make a tick take longer than the timer's 100 ms.
    <Fact>
    Public Sub ConnectsToTheConfiguredDaemonAndReceivesSlowTicksWholeAndInOrder()
        OnOwnDaemon(4813, Sub(other, spread)
                              Assert.True(spread.SpreadSend("gui", "via 4813"))
                              Assert.True(Pump(Function() Arrived.Contains("via 4813")))
                              Assert.Contains("-> gui, 8 bytes", other.Printed)
                              ' The sizes are 8, 30000, 20000 and 10000. Later messages are
                              ' shorter, so one that overtook a longer one would break the order
                              ' checked below.
                              Dim sent = {"via 4813", New String("a"c, 30000), New String("b"c, 20000), New String("c"c, 10000)}
                              For Each message In sent.Skip(1)
                                  Assert.True(spread.SpreadSend("gui", message))
                              Next
                              ' On timeout, the failure message lists the lengths that did arrive.
                              Assert.True(Pump(Function() Arrived.Count >= sent.Length, 20000), String.Join(",", Arrived.Select(Function(m) m.Length)))
                              Assert.Equal(sent, Arrived)
                          End Sub)
    End Sub

    <Fact>
    Public Sub ReconnectsWhenTheDaemonComesBack()
        OnOwnDaemon(4823, Sub(other, spread)
                              other.Stop()
                              Assert.True(Pump(Function() PollingErrors.Contains(-8) OrElse PollingErrors.Contains(-11)))
                              other.Start()
                              ' Each outer try sends again and gives the message 500 ms to arrive,
                              ' until both succeed within 5000 ms.
                              Assert.True(Pump(Function() spread.SpreadSend("gui", "back") AndAlso Pump(Function() Arrived.Contains("back"), 500)))
                          End Sub)
    End Sub

    <Fact>
    Public Sub ZeroPadsToTheLength()
        Dim spread As New Spread
        Assert.Equal("07", spread.Zero(7))
        Assert.Equal("0005", spread.Zero(5, 4))
        ' A number longer than the width is left as it is.
        Assert.Equal("123", spread.Zero(123))
    End Sub
End Class
