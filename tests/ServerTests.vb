''' <summary>
''' The server's jobs: start, setup, play and the timed events.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' Challenges the two-character target from the menu and, when a response is given, sets it
    ''' and answers it at once.
    ''' </summary>
    Private Sub Challenge(ByVal target As String, Optional ByVal response As String = Nothing, Optional ByVal answer As String = Nothing)
        ' Text(6) is the menu choice that opens target selection (see
        ' Play_MenuPassesTheTurnAndOpensChallengeAndRoom). Each character of the target is then
        ' sent as its own turn.
        CommandProtocol.ProcessTurn(Text(6))
        CommandProtocol.ProcessTurn(target.Substring(0, 1))
        CommandProtocol.ProcessTurn(target.Substring(1, 1))
        If response IsNot Nothing Then
            CommandProtocol.ProcessTurn(response)
            CommandProtocol.ProcessTurn(answer, 0, True)
        End If
    End Sub

    <Fact>
    Public Sub Start_ServerAnswersAClientThatHasNotGivenItsName()
        ' Runs the built server as its own process under mono, so the real Sub Main start-up is
        ' exercised.
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim server As Process = Process.Start(info)
        Try
            ' The first output line must contain 17130 before the test tries to connect.
            Assert.Contains("17130", server.StandardOutput.ReadLine())
            Using client As New TcpClient("127.0.0.1", CommandProtocol.ServerPort)
                client.ReceiveTimeout = 5000
                ' A line sent before any name is given must still get an answer.
                Send(client, "hello" & vbCrLf)
                Assert.Contains(Text(9282), ReadUntil(client, Text(9282)))
            End Using
        Finally
            ' Killed in Finally so a failed assertion does not leave the server running.
            server.Kill()
            server.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub Setup_EveryEntrySkippedReportsAndStaysInSetup()
        ResetServer()
        Using client As TcpClient = JoinClient(1)
            CallProtocol("SetClientRow", 1, "Alice")
            ' Text(1530) is the reset command that ResetServer also sends.
            Send(client, Text(1530))
            ReadUntil(client, Text(1950))
            Send(client, Text(0))
            ' The reply after Text(0) lists the named player of row 1.
            Assert.Contains("Alice", ReadUntil(client, Text(5188)))
            ' Each skip moves to the next entry still open; after two skips of each, setup runs.
            For Each prompt As Integer In {5366, 5460, 5276, 5188, 5366, 5460, 5276, 6034}
                ' Text(2036) is the skip token, and each prompt read confirms which entry setup
                ' moved to.
                Send(client, Text(2036))
                ReadUntil(client, Text(prompt))
            Next
        End Using
        ' After the last skip, setup returns to mode selection and creates no session.
        Assert.Equal(DelayedAction.SelectMode, Phase())
        Assert.Null(CommandProtocol.ActiveSession)
    End Sub

    <Fact>
    Public Sub Setup_ModeNumbersShiftByThreeFromTheThirdSkip()
        ResetServer()
        CommandProtocol.ProcessTurn(Text(2036))
        CommandProtocol.ProcessTurn(Text(2036))
        CommandProtocol.ProcessTurn(Text(6))
        ' After two skips, mode Text(6) still maps to 1.
        Assert.Equal(1, GetPrivate(Nothing, "_difficulty"))
        ResetServer()
        For skip As Integer = 1 To 3
            CommandProtocol.ProcessTurn(Text(2036))
        Next
        CommandProtocol.ProcessTurn(Text(6))
        ' A third skip shifts the same choice by three, to 4, and setup starts over at the first
        ' entry.
        Assert.Equal(4, GetPrivate(Nothing, "_difficulty"))
        Assert.Equal(DelayedAction.FirstEntry, Phase())
    End Sub

    <Fact>
    Public Sub Setup_EntriesOnlyTakeTheEntryValuesAndTheSkipToken()
        ResetServer()
        CommandProtocol.ProcessTurn(Text(0))
        ' A value that is neither an entry value nor the skip token leaves the phase where it was.
        CommandProtocol.ProcessTurn("x")
        Assert.Equal(DelayedAction.FirstEntry, Phase())
        ' The skip token is matched without regard to case.
        CommandProtocol.ProcessTurn(Text(2036).ToUpper())
        Assert.Equal(DelayedAction.SecondEntry, Phase())
    End Sub

    <Fact>
    Public Sub Play_MenuPassesTheTurnAndOpensChallengeAndRoom()
        ' Slots are 0 red agent, 1 red probe, 2 blue agent, 3 blue probe.
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        session.WhosTurn = 0
        CommandProtocol.ProcessTurn(Text(0))
        ' The red probe is skipped while its agent has not found it.
        Assert.Equal(2, session.WhosTurn)
        Assert.Equal(DelayedAction.MainMenu, Phase())
        CommandProtocol.ProcessTurn(Text(6))
        Assert.Equal(DelayedAction.ChooseTarget, Phase())
        ' Skipping at target selection returns to the menu without passing the turn.
        CommandProtocol.ProcessTurn(Text(2036))
        Assert.Equal(DelayedAction.MainMenu, Phase())
        ' Text(12) is the menu choice that leads to room entry.
        CommandProtocol.ProcessTurn(Text(12))
        Assert.Equal(DelayedAction.EnterRoom, Phase())
    End Sub

    <Fact>
    Public Sub Play_ChallengeOwnColourOrMissingPlayerIsRefused()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        session.WhosTurn = 0
        For Each target As String In {"00", "10", "12"}
            ' A refused target returns to the menu each time and never uses up the turn.
            Challenge(target)
            Assert.Equal(DelayedAction.MainMenu, Phase())
        Next
        Assert.Equal(0, session.WhosTurn)
    End Sub

    <Fact>
    Public Sub Play_ChallengeDefendedOrStolen()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        session.WhosTurn = 0
        ' The blue agent in slot 2 is the one challenged and holds the red card.
        session.Players(2).HasRedCard = True
        ' The answer "k" matches the response "K" apart from case, so the defence holds.
        Challenge("01", "K", "k")
        Assert.True(session.Players(2).HasRedCard)
        Assert.Equal(2, session.WhosTurn)

        session.WhosTurn = 0
        ' The answer "z" does not match "k", so this time the challenge is not defended.
        Challenge("01", "k", "z")
        ' Stolen, destroyed, or a jump that takes nothing: never two red cards.
        Assert.False(session.Players(0).HasRedCard And session.Players(2).HasRedCard)
        Assert.Equal(2, session.WhosTurn)
        Assert.Equal(DelayedAction.MainMenu, Phase())
    End Sub

    <Fact>
    Public Sub Play_SequenceJudgedAndTurnPassed()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        session.WhosTurn = 0
        session.Players(0).HasDecoder = True
        CommandProtocol.RunTurn(DelayedAction.EnterSequence)
        ' With the decoder held, "01234" is judged without the decoder being lost, and the turn
        ' moves past the unfound red probe.
        CommandProtocol.ProcessTurn("01234", 0, True)
        Assert.True(session.Players(0).HasDecoder)
        Assert.Equal(2, session.WhosTurn)
        ' A failed sequence with nothing to lose still ends, on the sector jump.
        CommandProtocol.RunTurn(DelayedAction.EnterSequence)
        CommandProtocol.ProcessTurn("", 0, True)
        ' From slot 2, the unfound blue probe in slot 3 is skipped and the turn wraps to 0.
        Assert.Equal(0, session.WhosTurn)
        Assert.Equal(DelayedAction.MainMenu, Phase())
    End Sub

    <Fact>
    Public Sub Play_VirusCodeEndsTheGameOnlyWhenRight()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        session.WhosTurn = 0
        CommandProtocol.RunTurn(DelayedAction.EnterVirusCode)
        ' A wrong code passes the turn as any failed action does.
        CommandProtocol.ProcessTurn("zz")
        Assert.Equal(2, session.WhosTurn)
        Assert.Equal(DelayedAction.MainMenu, Phase())
        CommandProtocol.RunTurn(DelayedAction.EnterVirusCode)
        ' The right code is accepted in upper case, so it is compared without regard to case.
        CommandProtocol.ProcessTurn(session.VirusCode.ToUpper())
        Assert.Equal(DelayedAction.Finished, Phase())
        ' Once finished, further input leaves the game finished.
        CommandProtocol.ProcessTurn(Text(0))
        Assert.Equal(DelayedAction.Finished, Phase())
    End Sub

    <Fact>
    Public Sub Timer_StalledSetupEntryMovesOn()
        ResetServer()
        CommandProtocol.ProcessTurn(Text(0))
        ' Setting the last action 20 seconds back makes the timer treat the open entry as stalled.
        SetPrivate(Nothing, "_lastActionTime", GetUnixTimestamp() - 20)
        ' The timer callback is invoked directly with Nothing for both of its arguments.
        CallProtocol("ProcessGameTurn", Nothing, Nothing)
        Assert.Equal(DelayedAction.SecondEntry, Phase())
        ' The timed move counts as one first-entry skip, the same counter that player skips raise.
        Assert.Equal(1, GetPrivate(Nothing, "_firstEntrySkips"))
    End Sub

    <Fact>
    Public Sub Timer_QuietGameIsPromptedAndPendingEntryFinished()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        ' Starting 60 seconds ago puts the game past its opening, so a quiet spell draws a prompt.
        session.GameStartTime = GetUnixTimestamp() - 60
        SetPrivate(Nothing, "_lastActionTime", GetUnixTimestamp() - 20)
        CallProtocol("ProcessGameTurn", Nothing, Nothing)
        ' The prompt counts as an action and resets the idle clock to now.
        Assert.True(GetPrivate(Nothing, "_lastActionTime") >= GetUnixTimestamp() - 1)
        session.WhosTurn = 0
        CommandProtocol.RunTurn(DelayedAction.EnterSequence)
        SetPrivate(Nothing, "_lastActionTime", GetUnixTimestamp() - 20)
        ' With a sequence entry pending, the timer finishes that entry rather than only prompting.
        CallProtocol("ProcessGameTurn", Nothing, Nothing)
        Assert.Equal(DelayedAction.MainMenu, Phase())
        Assert.Equal(2, session.WhosTurn)
    End Sub

    <Fact>
    Public Sub Timer_TimeUpEndsTheGameAndSendsResults()
        Dim session As GameSession = StartPlaying(GameSession.Colors.Red, GameSession.Colors.Blue)
        ' The end time has already passed, so the next tick that reaches the time-up check ends
        ' the game.
        session.GameEndTime = GetUnixTimestamp() - 1
        ' The results are read by a client joined under id 2.
        Using client As TcpClient = JoinClient(2)
            ' The minute warnings before it need the hidden number words and fail until each
            ' has fired once.
            For tick As Integer = 1 To 3
                CallProtocol("ProcessGameTurn", Nothing, Nothing)
            Next
            ' The results sent to clients name Blue, the only other colour in play.
            Assert.Contains(Text(3704) & "Blue" & Text(7130), ReadUntil(client, "Blue" & Text(7130)))
        End Using
        ' After the results go out, the server is back to no pending action.
        Assert.Equal(DelayedAction.None, Phase())
    End Sub
End Class
