' Runs the stand-in daemon stubs/spreadd (path in SPREADD) on a port and keeps what it prints.
Public Class Daemon
    Implements IDisposable
    Private ReadOnly Port As Integer
    Private ReadOnly Output As New Text.StringBuilder
    Private Proc As Process

    Public Sub New(ByVal port As Integer)
        Me.Port = port
        Start()
    End Sub

    Public Sub Start()
        Dim info As New ProcessStartInfo(Environment.GetEnvironmentVariable("SPREADD"), Port.ToString())
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Proc = Process.Start(info)
        AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock Output
                                                    Output.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
        If Not Pump(Function() Printed.Contains("listening on 127.0.0.1:" & Port)) Then
            Throw New Exception("spreadd did not start on " & Port & ": is another daemon there?")
        End If
    End Sub

    ' What the daemon has printed so far.
    Public ReadOnly Property Printed() As String
        Get
            SyncLock Output
                Return Output.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub [Stop]()
        Proc.Kill()
        Proc.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then [Stop]()
    End Sub
End Class

' The daemon on 4803, where Form1 connects, shared by all tests, which run one at a time.
Public Class MainDaemon
    Inherits Daemon
    Public Sub New()
        MyBase.New(4803)
    End Sub
End Class

<CollectionDefinition("Spread")>
Public Class SpreadCollection
    Implements ICollectionFixture(Of MainDaemon)
End Class

Public Module Wait
    ' Runs the window's messages until done() holds or ms milliseconds have passed.
    Public Function Pump(ByVal done As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim deadline As Date = Now.AddMilliseconds(ms)
        Do Until done() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return done()
    End Function

    ' A shown Form1, as the program opens it.
    Public Function OpenForm() As Form1
        Dim form As New Form1
        form.Show()
        Pump(Function() False, 200)
        Return form
    End Function

    ' Runs body on a shown Form1 and closes the window after.
    Public Sub InForm(ByVal body As Action(Of Form1))
        Dim form = OpenForm()
        Try
            body(form)
        Finally
            form.Close()
        End Try
    End Sub
End Module
