<Collection("Spread")>
Public Class SpreadTests
    Private ReadOnly Arrived As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly PollingErrors As New Concurrent.ConcurrentQueue(Of Integer)

    ' A Spread on the daemon at port@localhost, as Form1 joins it, that records what it raises.
    Private Function Connect(ByVal port As Integer) As Spread
        Dim spread As New Spread
        AddHandler spread.MessageArrive, Sub(m) Arrived.Enqueue(m)
        AddHandler spread.SpreadPollingError, Sub(r) PollingErrors.Enqueue(r)
        spread.SpreadConfiguration = port & "@localhost"
        spread.StartConnect()
        Return spread
    End Function

    <Fact>
    Public Sub ConnectsToTheConfiguredDaemon()
        Using other As New Daemon(4813)
            Dim spread = Connect(4813)
            Try
                Assert.True(spread.SpreadSend("gui", "via 4813"))
                Assert.True(Pump(Function() Arrived.Contains("via 4813")))
                Assert.Contains("-> gui, 8 bytes", other.Printed)
            Finally
                spread.DesInit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectsWhenTheDaemonComesBack()
        Using other As New Daemon(4823)
            Dim spread = Connect(4823)
            Try
                other.Stop()
                Assert.True(Pump(Function() PollingErrors.Contains(-8) OrElse PollingErrors.Contains(-11)))
                other.Start()
                Assert.True(Pump(Function() spread.SpreadSend("gui", "back") AndAlso Pump(Function() Arrived.Contains("back"), 500)))
            Finally
                spread.DesInit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ZeroPadsToTheLength()
        Dim spread As New Spread
        Assert.Equal("07", spread.Zero(7))
        Assert.Equal("0005", spread.Zero(5, 4))
        Assert.Equal("123", spread.Zero(123))
    End Sub
End Class
