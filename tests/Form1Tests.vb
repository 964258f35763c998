''' <summary>
''' Drives a shown Form1 against the shared daemon on 4803 and checks both the window's boxes and
''' what the daemon prints. Every test gets the same MainDaemon through the constructor and runs
''' alone. Each test awaits asynchronous effects with Pump, which also keeps the window's messages
''' running.
''' </summary>
<Collection("Spread")>
Public Class Form1Tests
    Private ReadOnly Daemon As MainDaemon

    Public Sub New(ByVal daemon As MainDaemon)
        Me.Daemon = daemon
    End Sub

    <Fact>
    Public Sub StartJoinsGroupsAndFillsAddresseeAndMessage()
        InForm(Sub(form)
                   Assert.Equal(Environment.MachineName, form.SpreadGroup.Text)
                   Assert.Contains("<cmd>DisplayMessage</cmd>", form.Message.Text)
                   ' The join reaches the daemon's log only after a while, so this polls for up to
                   ' 5000 ms.
                   Assert.True(Pump(Function() Daemon.Printed.Contains("localhost API_" & Environment.MachineName)))
                   Assert.Contains("localhost gui", Daemon.Printed)
               End Sub)
    End Sub

    <Fact>
    Public Sub ClearEmptiesReceived()
        InForm(Sub(form)
                   form.Received.Text = "old entry"
                   form.Button1.PerformClick()
                   Assert.Equal("", form.Received.Text)
               End Sub)
    End Sub

    ' Sends the text from the window to the group, as a click on Send does.
    Private Sub Send(ByVal form As Form1, ByVal group As String, ByVal text As String)
        form.SpreadGroup.Text = group
        form.Message.Text = text
        form.CmdSendToSpread.PerformClick()
    End Sub

    <Fact>
    Public Sub SentMessagesShowNewestOnTopAndEmptyAddresseeSendsNothing()
        InForm(Sub(form)
                   Send(form, "gui", "first")
                   Send(form, "gui", "second")
                   Dim expected = "second" & vbCrLf & vbCrLf & "first" & vbCrLf & vbCrLf
                   Assert.True(Pump(Function() form.Received.Text = expected), form.Received.Text)
                   ' Split gives one more piece than there are occurrences, so 3 multicasts give
                   ' 4. Equal counts before and after mean the empty addressee sent nothing.
                   Dim multicasts = Function() Daemon.Printed.Split(New String() {"multicast"}, StringSplitOptions.None).Length
                   Dim before = multicasts()
                   Send(form, "", "third")
                   ' Here done never holds, so this just runs messages for 500 ms to give a stray
                   ' send time to show.
                   Pump(Function() False, 500)
                   Assert.Equal(expected, form.Received.Text)
                   Assert.Equal(before, multicasts())
               End Sub)
    End Sub

    <Fact>
    Public Sub FragmentsShowAsOneMessageOnceTheLastArrives()
        InForm(Sub(form)
                   Send(form, "gui", "@@ab@@2/1$$hi")
                   Pump(Function() False, 500)
                   Assert.Equal("", form.Received.Text)
                   Send(form, "gui", "@@ab@@2/2$$yo")
                   Assert.True(Pump(Function() form.Received.Text <> ""))
                   Assert.Equal("hiyo" & vbCrLf & vbCrLf, form.Received.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub PollingErrorsWithoutDaemonFillTheLogIntact()
        Daemon.Stop()
        ' Makes Windows Forms throw when a control is touched off its own thread.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            InForm(Sub(form)
                       Assert.True(Pump(Function() form.Received.Lines.Length > 12))
                       Dim entries = form.Received.Text.Split(New String() {vbCrLf & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                       ' Each entry between blank lines must be exactly the error text, so a torn
                       ' or merged write fails.
                       Assert.All(entries, Sub(entry) Assert.Equal(" ObjSpread_SpreadPollingError -11", entry))
                   End Sub)
        Finally
            ' Restarts the shared daemon so later tests find it on 4803.
            Daemon.Start()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingTheWindowLeavesAndDisconnects()
        Dim form = OpenForm()
        Dim before = Daemon.Printed.Length
        form.Close()
        Assert.True(Pump(Function() Daemon.Printed.Substring(before).Contains("disconnect")))
        Assert.Contains("leave ", Daemon.Printed.Substring(before))
    End Sub
End Class
