''' <summary>
''' The client's jobs, run in real windows (under Xvfb here).
''' </summary>
Public Class ClientTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, ending in a slash so file
    ''' names can be appended directly, as the config check does with "ovemu/ovemu_config.xml".
    ''' </summary>
    Private ReadOnly _data As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/"
    Private _window As OVEmu.Form1

    Private Function NewWindow() As OVEmu.Form1
        ' Keeps the default Form1 instance in a field so Dispose can close it even when an
        ' assertion has failed.
        _window = OVEmu.My.MyProject.Forms.Form1
        _window.App_Data = _data
        _window.App_Path = AppDomain.CurrentDomain.BaseDirectory & "\"
        Return _window
    End Function

    Private Function ShowWithDialog(ByVal window As OVEmu.Form1) As OVEmu.JoinStart
        window.Show()
        ' The join dialog appears only after the window is shown, so this waits for it to open
        ' before returning it.
        Pump(Function() Application.OpenForms.OfType(Of OVEmu.JoinStart)().Any())
        Return Application.OpenForms.OfType(Of OVEmu.JoinStart)().First()
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds and fails the test after 20 seconds; the 10
    ''' ms sleep stops the wait from spinning.
    ''' </summary>
    Private Sub Pump(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Closes the window first, then deletes the data folder and all its contents if it was
    ''' created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _window IsNot Nothing Then _window.Close()
        If IO.Directory.Exists(_data) Then IO.Directory.Delete(_data, True)
    End Sub

    <Fact>
    Public Sub Start_WindowOpensTheJoinDialogFilledIn()
        Dim window As OVEmu.Form1 = NewWindow()
        window.ChosenAddress = "game.example"
        Dim dialog As OVEmu.JoinStart = ShowWithDialog(window)
        Assert.Equal(window.FormTitle, window.Text)
        Assert.Equal("Player", dialog.txtPlayerName.Text)
        Assert.Equal("game.example", dialog.txtJoinAddress.Text)
        Assert.Equal("CHOOSE_NICKNAME", dialog.Label1.Text)
        Assert.Equal("NEW_GAME", dialog.Button2.Text)
    End Sub

    <Fact>
    Public Sub Connect_SendsTheCleanedNameAndShowsTheAnswer()
        ' The listener must be bound on the protocol's port before the click so the client's
        ' connection finds it; it is stopped after the single accept.
        Dim listener As New TcpListener(IPAddress.Loopback, CommandProtocol.ServerPort)
        listener.Start()
        Dim window As OVEmu.Form1 = NewWindow()
        Dim dialog As OVEmu.JoinStart = ShowWithDialog(window)
        ' "B", escape, "o\b" and a line break become "Bob" followed by one CRLF, so the escape,
        ' the backslash and the typed line break are all dropped before sending.
        dialog.txtPlayerName.Text = "B" & Chr(27) & "o\b" & vbCrLf
        dialog.txtJoinAddress.Text = "localhost"
        dialog.Button1.PerformClick()
        Using server As TcpClient = listener.AcceptTcpClient()
            listener.Stop()
            server.ReceiveTimeout = 5000
            Assert.Equal("Bob" & vbCrLf, ReadUntil(server, vbLf))
            Send(server, "welcome")
            Pump(Function() window.txtOutput.Text.Contains("welcome"))
        End Using
        Assert.True(dialog.IsDisposed)
        Assert.Equal(window.FormTitle & " MSG_CONNECTED_TO localhost", window.Text)
    End Sub

    <Fact>
    Public Sub Host_StartsTheServerWithFiveMoreMinutesAndJoinsIt()
        Dim window As OVEmu.Form1 = NewWindow()
        Dim dialog As OVEmu.JoinStart = ShowWithDialog(window)
        ' The host button raises a modal question, so a timer polls every 100 ms for a message
        ' box, clicks its Yes button and stops at the first one found.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(form) form.GetType().Name.Contains("MessageBox")).ToArray()
                                        answer.Stop()
                                        box.Controls.OfType(Of Button)().First(Function(button) button.Text = "Yes").PerformClick()
                                    Next
                                End Sub
        answer.Start()
        dialog.Button2.PerformClick()
        Pump(Function() window.txtOutput.Text.Contains(Text(9282)))
        ' The hosted server process is only reachable through a private field, read here by
        ' reflection.
        Dim server As Process = GetPrivate(window, "_hostedServer")
        Assert.Equal("/slacktime", server.StartInfo.Arguments)
        Assert.Equal(window.FormTitle & "  MSG_YOU_ARE_HOSTING", window.Text)
        ' Closing the window must also end the hosted server, which is checked within five
        ' seconds.
        window.Close()
        Assert.True(server.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub RememberName_EscapeClosesTheDialogAndWritesTheConfig()
        Dim window As OVEmu.Form1 = NewWindow()
        Dim dialog As OVEmu.JoinStart = ShowWithDialog(window)
        ' The private KeyDown handler is invoked directly with Escape, since the test sends no
        ' real key press.
        GetType(OVEmu.JoinStart).GetMethod("JoinStart_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {dialog, New KeyEventArgs(Keys.Escape)})
        Pump(Function() dialog.IsDisposed)
        ' With the stand-in table the tag is never found, so what is written is empty.
        Assert.True(IO.File.Exists(_data & "ovemu/ovemu_config.xml"))
    End Sub

    <Fact>
    Public Sub AlwaysOnTop_ReachesTheWindowAndTheDialog()
        Dim window As OVEmu.Form1 = NewWindow()
        ' Toggling before the dialog exists checks that the dialog takes on TopMost when it opens;
        ' the second click turns it off again.
        window.AlwaysOnTopToolStripMenuItem2.PerformClick()
        Dim dialog As OVEmu.JoinStart = ShowWithDialog(window)
        Assert.True(window.TopMost)
        Assert.True(dialog.TopMost)
        window.AlwaysOnTopToolStripMenuItem2.PerformClick()
        Assert.False(window.TopMost)
    End Sub
End Class
