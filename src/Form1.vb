''' <summary>
''' Sends a text message to a Spread group and shows the messages and errors that come back. The
''' Spread event handlers never touch the screen; they only append strings to ColMessage. Timer1
''' later empties that queue into the Received box. The constructor starts the connection, fills the
''' group with the computer name and a sample XML message, and enables the timer. Closing the form
''' calls DesInit.
''' </summary>
Public Class Form1
    '''Accetto un parametro !!!
    Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)
    ''' <summary>
    ''' Queue of pending log lines; items are added at the end and read from index 1, so the oldest
    ''' comes first.
    ''' </summary>
    Private ColMessage As New Collection
    Private WithEvents ObjSpread As New Spread

    Public Sub WriteOnLog(ByVal St As String)
        ' Prepends the entry with a blank line after it, so the newest entry shows at the top.
        Received.Text = St + vbCrLf + vbCrLf + Received.Text
    End Sub


    Private Sub ObjSpread_ExceptionHappen(ByVal FunctionName As String, ByVal ex As System.Exception) Handles ObjSpread.ExceptionHappen
        ColMessage.Add(" ObjSpread_ExceptionHappen " & FunctionName & " " & ex.Message)
    End Sub

    Private Sub ObjSpread_SpreadPollingError(ByVal r As Integer) Handles ObjSpread.SpreadPollingError
        ColMessage.Add(" ObjSpread_SpreadPollingError " & r)
    End Sub

    Sub ObjSpread_MessageArrive(ByVal Message As String) Handles ObjSpread.MessageArrive
        Dim st As String
        ' If queuing fails, the error goes to the debugger output and straight to the log box.
        Try
            '''Add message on a Collection
            ColMessage.Add(Message)
        Catch ex As Exception
            st = Now() & " ObjSpread_MessageArrive Exception !!!" & vbCrLf
            OutputDebugString(st)
            WriteOnLog(Now() & " ObjSpread_MessageArrive Exception !!!")
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ObjSpread.StartConnect()
        SpreadGroup.Text = My.Computer.Name
        Message.Text = "<perform><cmd>DisplayMessage</cmd><param><query><Param1> Hi, How are you? </Param1></query></param></perform>"
        Timer1.Enabled = True
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closes what StartConnect opened in the constructor.
        ObjSpread.DesInit()
    End Sub

    Private Sub CmdSendToSpread_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdSendToSpread.Click
        ObjSpread.SpreadSend(SpreadGroup.Text, Message.Text)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Received.Text = ""
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim st As String
        Dim wStr As String
        Try
            ' Reads and removes item 1 until the queue is empty. With three items, they are
            ' written in arrival order, so the third ends up at the top of Received.
            Do While ColMessage.Count > 0
                wStr = ColMessage(1)
                WriteOnLog(wStr)
                ColMessage.Remove(1)
            Loop
        Catch ex As Exception
            st = Now() & " Timer1_Tick Exception !!!" & vbCrLf
            OutputDebugString(st)
            WriteOnLog(Now() & " Timer1_Tick Exception !!!")
        End Try

    End Sub
End Class
