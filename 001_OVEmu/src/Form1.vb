''' <summary>
''' Client window for a text game server. On load it reads the player name from a per-user config
''' file, then shows JoinStart modelessly, which either joins ChosenAddress directly or first starts
''' a local server program and waits for it to accept connections. After connecting, it sends the
''' name as one line. A background thread then appends received ASCII text to txtOutput, and each
''' key pressed in the window is sent at once. Closing the form kills a hosted server that is still
''' running.
''' </summary>
Public Class Form1
    ' The server's port, CommandProtocol.ServerPort.
    Private Const ServerPort As Integer = 17130

    Public App_Path As String = Application.StartupPath & "\"
    Public App_Data As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\"
    Public Language As String = "English"
    Public FormTitle As String = My.Application.Info.Title
    Public ChosenPlayerName As String = ""
    Public ChosenAddress As String = ""

    Private _connection As System.Net.Sockets.TcpClient
    Private _hostedServer As Process

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources._1433290669_omega_64
        Me.Text = FormTitle
        ' The config is read from the user's application data folder, not from App_Path.
        ChosenPlayerName = HelperFunctions.ExtractBetween(HelperFunctions.ReadFile(App_Data & "ovemu\ovemu_config.xml"), "playername")
    End Sub

    Private Sub Form1_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' Modeless, so that Escape and both of its buttons can dispose it.
        JoinStart.Show(Me)
    End Sub

    Private Sub AlwaysOnTopToolStripMenuItem2_CheckedChanged(sender As Object, e As System.EventArgs) Handles AlwaysOnTopToolStripMenuItem2.CheckedChanged
        Me.TopMost = AlwaysOnTopToolStripMenuItem2.Checked
    End Sub

    ''' <summary>
    ''' Connects to ChosenAddress, sends the chosen name as one line and shows all that the server
    ''' sends. Keys typed in the window go to the server from then on.
    ''' </summary>
    Public Sub JoinStartButton()
        Dim reader As System.Threading.Thread
        Try
            ' A failed connect only writes the socket error to the output box and returns, so
            ' nothing is sent and no reader thread starts.
            _connection = New System.Net.Sockets.TcpClient(ChosenAddress, ServerPort)
        Catch ex As System.Net.Sockets.SocketException
            txtOutput.AppendText(ex.Message & vbCrLf)
            Return
        End Try
        SendToServer(ChosenPlayerName & vbCrLf)
        reader = New System.Threading.Thread(AddressOf ReadFromServer)
        ' As a background thread, the reader does not keep the process alive after the form
        ' closes.
        reader.IsBackground = True
        reader.Start(_connection)
    End Sub

    ''' <summary>
    ''' Starts the server program beside the client and joins it once it listens.
    ''' </summary>
    Public Sub NewHostedGame(ByVal AddFiveMinutes As Boolean)
        _hostedServer = Process.Start(App_Path & "App.exe", If(AddFiveMinutes, "/slacktime", ""))
        ' Polls at most 50 times, 200 ms apart, so about 10 seconds. JoinStartButton runs
        ' afterwards even if no probe succeeded, and reports its own error.
        For attempt As Integer = 1 To 50
            Try
                Using probe As New System.Net.Sockets.TcpClient(ChosenAddress, ServerPort)
                End Using
                Exit For
            Catch ex As System.Net.Sockets.SocketException
                System.Threading.Thread.Sleep(200)
            End Try
        Next
        JoinStartButton()
    End Sub

    Private Sub ReadFromServer(ByVal connection As Object)
        Dim buffer(4095) As Byte
        Dim count As Integer
        Try
            ' Read returns 0 when the server closes the stream, which ends the loop.
            count = connection.GetStream().Read(buffer, 0, buffer.Length)
            Do While count > 0
                Dim text As String = System.Text.Encoding.ASCII.GetString(buffer, 0, count)
                ' text is a new local on each pass, so reusing buffer on the next read cannot
                ' change what the UI thread appends.
                Me.BeginInvoke(Sub() txtOutput.AppendText(text))
                count = connection.GetStream().Read(buffer, 0, buffer.Length)
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
    End Sub

    Private Sub SendToServer(ByVal text As String)
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
        _connection.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Form1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        If _connection IsNot Nothing AndAlso _connection.Connected Then
            ' Each key goes out as one ASCII byte. Characters outside ASCII become '?'.
            SendToServer(e.KeyChar)
            e.Handled = True
        End If
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _hostedServer IsNot Nothing AndAlso Not _hostedServer.HasExited Then _hostedServer.Kill()
    End Sub
End Class
