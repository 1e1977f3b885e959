' A timer handler drives a timed game session from state that the module shares across calls: the
' current phase, the time of the last action, the half-typed entry buffer, and three queued
' announcement strings for time, probes and sectors. Each tick first retries a stalled setup entry
' phase. Then, while a session is active and the phase is not None, it sends any announcement
' queued on an earlier tick and decides which new ones to queue. Queued text goes out only in
' MainMenu with an empty entry buffer, so announcements wait while someone is mid-entry. When the
' end time passes, result lines are sent, and every tick ends by restarting the timer with the
' interval from ReadStoredValue.
Imports OVEMU_Server

Namespace WldeeskG2qrrbp8ON9
    Partial Module CommandProtocol
        ''' <summary>
        ''' Runs once per timer tick. It retries stalled setup phases, queues and sends time, probe
        ''' and sector announcements, sends results when time runs out, and restarts the timer at
        ''' the end. Times are compared in the same units that GetUnixTimestamp returns.
        ''' </summary>
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Private Sub ProcessGameTurn(e As Object, o As Object)
            ' These Static flags keep their values across every call of this method, not per
            ' session. Each warning is therefore queued once per countdown, and can fire again
            ' only after remaining time has gone back above 240.
            Static warnedThreeMinutes As Boolean = False
            Static warnedTwoMinutes As Boolean = False
            Static warnedOneMinute As Boolean = False

            Try
                ' Only the four entry phases take part in this stall recovery; ChallengeResponse,
                ' EnterSequence and MainMenu have their own 10-unit timeouts further down.
                If _currentPhase = DelayedAction.FirstEntry Or _currentPhase = DelayedAction.FourthEntry Or _currentPhase = DelayedAction.SecondEntry Or _currentPhase = DelayedAction.ThirdEntry Then
                    ' A setup phase counts as stalled after more than 15 ticks without action. It
                    ' is only retried when no entry is half typed.
                    If GetUnixTimestamp() - _lastActionTime > 15 Then
                        If _entryBuffer = "" Then
                            ' Each stalled phase raises its own counter, then tries the other
                            ' phases in a fixed cycle: first, second, third, fourth entry, and back
                            ' to the first. The stalled phase is tried last. A phase qualifies only
                            ' while its counter is under 2 and its text is shorter than 2
                            ' characters. If none qualify, the game state is reset. Example:
                            ' FirstEntry stalls, _firstEntrySkips goes from 0 to 1, and with
                            ' _secondEntrySkips 0 and an empty _secondEntry, SecondEntry is
                            ' scheduled next. These counters are never lowered here.
                            Select Case _currentPhase
                                Case DelayedAction.FirstEntry
                                    _firstEntrySkips = _firstEntrySkips + 1
                                    If _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                                        RunTurn(DelayedAction.SecondEntry)
                                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                                        RunTurn(DelayedAction.ThirdEntry)
                                    ElseIf _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                                        RunTurn(DelayedAction.FourthEntry)
                                    ElseIf _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                                        RunTurn(DelayedAction.FirstEntry)
                                    Else
                                        ' Example: FirstEntry stalls a second time, so
                                        ' _firstEntrySkips reaches 2 and it can no longer retry
                                        ' itself. RunSetup follows only if the other three phases
                                        ' are also at 2 skips or already hold 2 or more
                                        ' characters.
                                        RunSetup()
                                    End If
                                Case DelayedAction.SecondEntry
                                    _secondEntrySkips = _secondEntrySkips + 1
                                    If _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                                        RunTurn(DelayedAction.ThirdEntry)
                                    ElseIf _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                                        RunTurn(DelayedAction.FourthEntry)
                                    ElseIf _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                                        RunTurn(DelayedAction.FirstEntry)
                                    ElseIf _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                                        RunTurn(DelayedAction.SecondEntry)
                                    Else
                                        RunSetup()
                                    End If
                                ' Example: ThirdEntry stalls while _fourthEntrySkips is already 2,
                                ' _firstEntrySkips is 0 and _firstEntry is shorter than 2
                                ' characters. FourthEntry is passed over and FirstEntry is
                                ' scheduled.
                                Case DelayedAction.ThirdEntry
                                    _thirdEntrySkips = _thirdEntrySkips + 1
                                    If _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                                        RunTurn(DelayedAction.FourthEntry)
                                    ElseIf _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                                        RunTurn(DelayedAction.FirstEntry)
                                    ElseIf _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                                        RunTurn(DelayedAction.SecondEntry)
                                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                                        RunTurn(DelayedAction.ThirdEntry)
                                    Else
                                        RunSetup()
                                    End If
                                Case DelayedAction.FourthEntry
                                    _fourthEntrySkips = _fourthEntrySkips + 1
                                    If _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                                        RunTurn(DelayedAction.FirstEntry)
                                    ElseIf _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                                        RunTurn(DelayedAction.SecondEntry)
                                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                                        RunTurn(DelayedAction.ThirdEntry)
                                    ElseIf _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                                        RunTurn(DelayedAction.FourthEntry)
                                    Else
                                        RunSetup()
                                    End If
                            End Select
                        End If
                    End If
                End If

                ' Every access casts ActiveSession to GameSession. If it holds another type, the
                ' cast throws and the tick ends in the Catch block, which still restarts the
                ' timer.
                If ActiveSession IsNot Nothing Then
                    If _currentPhase <> DelayedAction.None Then
                        ' Both values are taken once, at the start of this block. The probe,
                        ' sector and threshold checks below read the timestamp again, so near a
                        ' boundary they can see a later time than remainingTime.
                        Dim elapsedTime As Long = GetUnixTimestamp() - CType(ActiveSession, GameSession).GameStartTime
                        Dim remainingTime As Long = CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp()
                        Dim timeMessageSent As Boolean = False

                        ' A message queued on an earlier tick goes out only in the MainMenu phase
                        ' with no entry half typed. Otherwise it waits, and a later
                        ' assignment can replace it.
                        If _timeMessage <> "" Then
                            If _currentPhase = DelayedAction.MainMenu Then
                                If _entryBuffer = "" Then
                                    ' timeMessageSent stops the five-minute check below from
                                    ' queuing a new message on the same tick that one was just
                                    ' sent.
                                    SendMessageWithRetry(_timeMessage, False, -1, 100, 200)
                                    _timeMessage = ""
                                    timeMessageSent = True
                                End If
                            End If
                        End If

                        ' Only ticks where remainingTime is an exact multiple of 300 queue this
                        ' message. For example, 600 and 0 qualify, while 599 and 601 do not.
                        ' Nothing is queued while _enableRetry is set.
                        If remainingTime Mod 300 = 0 Then
                            If Not _enableRetry Then
                                If Not timeMessageSent Then
                                    ' FormatMinutes gives the remaining-time text, from the end
                                    ' time minus now. It is split on the ToBoxedInt(478)
                                    ' separator, only the first piece is kept, trimmed and passed
                                    ' through GetStatusText, and then it is joined with the
                                    ' session reference and a line suffix.
                                    _timeMessage = ConcatArray(New String() {CStr(ToBoxedInt(6222)), GetSessionReference(), CStr(ToBoxedInt(6256)), GetStatusText(TrimText(SplitText(FormatMinutes(CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp()), ToBoxedInt(478), -1, CompareMethod.Binary)(0))), CStr(ToBoxedInt(6284)), GetLineSuffix(0), CStr(ToBoxedInt(1522))})
                                End If
                            End If
                        End If

                        ' Above 240 all three warning flags reset, so a new countdown, or a later
                        ' end time, can warn again. Between 180 and 240 the flags are neither
                        ' reset nor set.
                        If remainingTime > 240 Then
                            warnedThreeMinutes = False
                            warnedTwoMinutes = False
                            warnedOneMinute = False
                        End If

                        ' These assignments overwrite _timeMessage even while an earlier message
                        ' is still waiting, so the newest warning replaces an unsent one. Example:
                        ' a tick at 150 queues the three-minute text. If MainMenu stays busy until
                        ' 110 remain, the two-minute text replaces it before it is ever sent.
                        If remainingTime < 180 Then
                            If Not warnedThreeMinutes Then
                                warnedThreeMinutes = True
                                _timeMessage = ConcatThree(ToBoxedInt(6356), GetStatusText(TrimText(SplitText(FormatMinutes(CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp()), ToBoxedInt(478), -1, CompareMethod.Binary)(0))), ToBoxedInt(6284))
                            End If
                        End If

                        If remainingTime < 120 Then
                            If Not warnedTwoMinutes Then
                                warnedTwoMinutes = True
                                _timeMessage = ConcatThree(ToBoxedInt(6356), GetStatusText(TrimText(SplitText(FormatMinutes(CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp()), ToBoxedInt(478), -1, CompareMethod.Binary)(0))), ToBoxedInt(6284))
                            End If
                        End If

                        ' Below 60 a fixed message replaces whatever time text is still queued,
                        ' and like the other warnings it fires once per countdown.
                        If remainingTime < 60 Then
                            If Not warnedOneMinute Then
                                warnedOneMinute = True
                                _timeMessage = CStr(ToBoxedInt(6410))
                            End If
                        End If

                        ' Probe handling runs only while fewer than 480 units remain. A probe
                        ' message queued earlier is therefore also sent only inside that window.
                        If CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp() < 480 Then
                            Dim probesFound As Integer = 0
                            ' Only even indices of Players are visited because of Step 2; with an
                            ' upper bound of 7 these are 0, 2, 4 and 6. Every Players loop in this
                            ' method uses the same stride.
                            For countIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                If CType(ActiveSession, GameSession).Players(countIndex).ProbeFound Then
                                    probesFound = probesFound + 1
                                End If
                            Next

                            Dim probeMessageSent As Boolean = False
                            ' The probe message follows the same send rule as the time message:
                            ' the MainMenu phase and an empty entry buffer.
                            If _probeMessage <> "" Then
                                If _currentPhase = DelayedAction.MainMenu Then
                                    If _entryBuffer = "" Then
                                        SendMessageWithRetry(_probeMessage, False, -1, 100, 200)
                                        probeMessageSent = True
                                        ' The message is lowercased and tested for colours in the
                                        ' order red, yellow, green, blue, and the first match
                                        ' wins. Clearing ProbeFound removes that colour from later
                                        ' counts. If the current turn belongs to a probe of that
                                        ' colour, the turn is advanced and MainMenu is rescheduled.
                                        If FindTextIndex(ToLowerText(_probeMessage), ToBoxedInt(24), CompareMethod.Binary) > 0 Then
                                            For redIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                                If CType(ActiveSession, GameSession).Players(redIndex).Color = GameSession.Colors.Red Then
                                                    ' Every even-indexed player of the matched colour is
                                                    ' cleared, not just the first, so one announcement
                                                    ' removes that colour completely from the next
                                                    ' tick's count.
                                                    CType(ActiveSession, GameSession).Players(redIndex).ProbeFound = False
                                                End If
                                            Next
                                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe And CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color = GameSession.Colors.Red Then
                                                AdvanceTurn(ActiveSession)
                                                RunTurn(DelayedAction.MainMenu)
                                            End If
                                        ElseIf FindTextIndex(ToLowerText(_probeMessage), ToBoxedInt(534), CompareMethod.Binary) > 0 Then
                                            For yellowIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                                If CType(ActiveSession, GameSession).Players(yellowIndex).Color = GameSession.Colors.Yellow Then
                                                    CType(ActiveSession, GameSession).Players(yellowIndex).ProbeFound = False
                                                End If
                                            Next
                                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe And CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color = GameSession.Colors.Yellow Then
                                                AdvanceTurn(ActiveSession)
                                                RunTurn(DelayedAction.MainMenu)
                                            End If
                                        ElseIf FindTextIndex(ToLowerText(_probeMessage), ToBoxedInt(550), CompareMethod.Binary) > 0 Then
                                            For greenIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                                If CType(ActiveSession, GameSession).Players(greenIndex).Color = GameSession.Colors.Green Then
                                                    CType(ActiveSession, GameSession).Players(greenIndex).ProbeFound = False
                                                End If
                                            Next
                                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe And CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color = GameSession.Colors.Green Then
                                                AdvanceTurn(ActiveSession)
                                                RunTurn(DelayedAction.MainMenu)
                                            End If
                                        ElseIf FindTextIndex(ToLowerText(_probeMessage), ToBoxedInt(564), CompareMethod.Binary) > 0 Then
                                            For blueIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                                If CType(ActiveSession, GameSession).Players(blueIndex).Color = GameSession.Colors.Blue Then
                                                    CType(ActiveSession, GameSession).Players(blueIndex).ProbeFound = False
                                                End If
                                            Next
                                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe And CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color = GameSession.Colors.Blue Then
                                                AdvanceTurn(ActiveSession)
                                                RunTurn(DelayedAction.MainMenu)
                                            End If
                                        End If
                                        ' The queued probe text is cleared after sending, whether
                                        ' or not any colour branch matched it.
                                        _probeMessage = ""
                                    End If
                                End If
                            End If

                            ' No new probe announcement is chosen on a tick that sent one. The
                            ' next tick recounts ProbeFound after the clear above, so the new
                            ' choice uses the reduced count.
                            If Not probeMessageSent Then
                                Dim probeCheckTime As Long = GetUnixTimestamp()
                                ' And binds tighter than Or, so each time limit pairs with one
                                ' count: 1 found below 240, 2 below 300, 3 below 420, 4 below 480.
                                ' Example: with 350 remaining, 3 found qualifies because 350 <
                                ' 420, but 2 found does not because 350 >= 300. A count of 0 never
                                ' qualifies.
                                If CType(ActiveSession, GameSession).GameEndTime - probeCheckTime < 240 And probesFound = 1 Or CType(ActiveSession, GameSession).GameEndTime - probeCheckTime < 300 And probesFound = 2 Or CType(ActiveSession, GameSession).GameEndTime - probeCheckTime < 420 And probesFound = 3 Or CType(ActiveSession, GameSession).GameEndTime - probeCheckTime < 480 And probesFound = 4 Then
                                    Dim probeChosen As Boolean = False
                                    ' Random colour numbers are drawn until one equals the Color,
                                    ' as an Integer, of an even-indexed player whose ProbeFound is
                                    ' set. Each qualifying count above means at least one such
                                    ' player exists. While an earlier probe message waits unsent,
                                    ' a qualifying tick chooses again and overwrites it.
                                    Do While Not probeChosen
                                        Dim randomColor As Integer = CreateRandomInt_Small(0, 4)
                                        For probeIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                            If CInt(CType(ActiveSession, GameSession).Players(probeIndex).Color) = randomColor And CType(ActiveSession, GameSession).Players(probeIndex).ProbeFound Then
                                                probeChosen = True
                                                ' The announced colour is the enum name of
                                                ' randomColor passed through FormatText, placed
                                                ' between fixed message parts and a line suffix.
                                                _probeMessage = ConcatArray(New String() {CStr(ToBoxedInt(6524)), FormatText(CType(randomColor, GameSession.Colors).ToString()), CStr(ToBoxedInt(4542)), GetLineSuffix(0), CStr(ToBoxedInt(1522))})
                                                Exit For
                                            End If
                                        Next
                                    Loop
                                End If
                            End If
                        End If

                        ' _shutdownCheckCount is only read in this method. While it stays below 2,
                        ' this block runs on every tick with fewer than 540 units remaining.
                        If _shutdownCheckCount < 2 And CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp() < 540 Then
                            Dim shutdownCount As Integer = 0
                            ' shutdownCount counts the four sector flags and ranges from 0 to 4.
                            ' It decides below whether another sector may be announced yet.
                            If CType(ActiveSession, GameSession).RedSectorShutdown Then
                                shutdownCount = shutdownCount + 1
                            End If
                            If CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                shutdownCount = shutdownCount + 1
                            End If
                            If CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                shutdownCount = shutdownCount + 1
                            End If
                            If CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                shutdownCount = shutdownCount + 1
                            End If

                            Dim sectorMessageSent As Boolean = False
                            If _sectorMessage <> "" Then
                                If _currentPhase = DelayedAction.MainMenu Then
                                    If _entryBuffer = "" Then
                                        ' Sending the sector message sets the matching shutdown
                                        ' flag, so shutdownCount is one higher on the next tick.
                                        ' The tests for the four flags use the same text lookups,
                                        ' order and positive-result rule as the probe branches.
                                        SendMessageWithRetry(_sectorMessage, False, -1, 100, 200)
                                        sectorMessageSent = True
                                        If FindTextIndex(ToLowerText(_sectorMessage), ToBoxedInt(24), CompareMethod.Binary) > 0 Then
                                            CType(ActiveSession, GameSession).RedSectorShutdown = True
                                        ElseIf FindTextIndex(ToLowerText(_sectorMessage), ToBoxedInt(534), CompareMethod.Binary) > 0 Then
                                            CType(ActiveSession, GameSession).YellowSectorShutdown = True
                                        ElseIf FindTextIndex(ToLowerText(_sectorMessage), ToBoxedInt(550), CompareMethod.Binary) > 0 Then
                                            CType(ActiveSession, GameSession).GreenSectorShutdown = True
                                        ElseIf FindTextIndex(ToLowerText(_sectorMessage), ToBoxedInt(564), CompareMethod.Binary) > 0 Then
                                            CType(ActiveSession, GameSession).BlueSectorShutdown = True
                                        End If
                                        _sectorMessage = ""
                                    End If
                                End If
                            End If

                            ' As with probes, no new sector is chosen on the tick one was sent,
                            ' and a waiting unsent sector message can be overwritten by a new
                            ' choice.
                            If Not sectorMessageSent Then
                                Dim sectorCheckTime As Long = GetUnixTimestamp()
                                Dim sectorChosen As Boolean = False
                                ' The limits are: no sectors shut below 540, one shut below 360,
                                ' two shut below 180. With three or four shut, no further sector
                                ' is queued. Example: at 300 remaining with one shut, 300 < 360
                                ' qualifies.
                                If CType(ActiveSession, GameSession).GameEndTime - sectorCheckTime < 180 And shutdownCount = 2 Or CType(ActiveSession, GameSession).GameEndTime - sectorCheckTime < 360 And shutdownCount = 1 Or CType(ActiveSession, GameSession).GameEndTime - sectorCheckTime < 540 And shutdownCount = 0 Then
                                    Do While Not sectorChosen
                                        Dim randomSector As Integer = CreateRandomInt_Small(0, 4)
                                        ' A draw is rejected when it equals the Sector of the room
                                        ' that GetRoomByIndex returns for VirusRoom and the
                                        ' current player's colour. A draw whose sector flag is
                                        ' already set is also rejected, and the loop draws again.
                                        If CInt(GetRoomByIndex(ActiveSession, CType(ActiveSession, GameSession).VirusRoom, CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color).Sector) <> randomSector Then
                                            ' Draws 0 to 3 map to the Red, Yellow, Green and Blue
                                            ' flags in that order. A value outside 0 to 3 matches
                                            ' no Case, leaves sectorChosen false and repeats the
                                            ' draw.
                                            Select Case randomSector
                                                Case 0
                                                    If Not CType(ActiveSession, GameSession).RedSectorShutdown Then
                                                        _sectorMessage = ConcatFourStrings(ToBoxedInt(6222), GetSessionReference(), ToBoxedInt(6622), GetLineSuffix(0))
                                                        sectorChosen = True
                                                    End If
                                                Case 1
                                                    If Not CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                                        _sectorMessage = ConcatFourStrings(ToBoxedInt(6222), GetSessionReference(), ToBoxedInt(6706), GetLineSuffix(0))
                                                        sectorChosen = True
                                                    End If
                                                Case 2
                                                    If Not CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                                        _sectorMessage = ConcatFourStrings(ToBoxedInt(6222), GetSessionReference(), ToBoxedInt(6796), GetLineSuffix(0))
                                                        sectorChosen = True
                                                    End If
                                                Case 3
                                                    If Not CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                                        _sectorMessage = ConcatFourStrings(ToBoxedInt(6222), GetSessionReference(), ToBoxedInt(6884), GetLineSuffix(0))
                                                        sectorChosen = True
                                                    End If
                                            End Select
                                        End If
                                    Loop
                                End If
                            End If
                        End If

                        ' RunTurn(None) is called before any result text is sent. The results are
                        ' a fixed opening, a separator, the session line, one line per
                        ' even-indexed player's colour, and a closing separator.
                        If remainingTime <= 0 Then
                            RunTurn(DelayedAction.None)
                            SendMessageWithRetry(ToBoxedInt(6970), False, -1, 100, 200)
                            SendMessageWithRetry(ToBoxedInt(6178), False, -1, 100, 200)
                            SendMessageWithRetry(ConcatTwo(GetSessionReference(), ToBoxedInt(1522)), False, -1, 100, 200)
                            For resultIndex As Integer = 0 To GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1) Step 2
                                ' Each result line wraps the player's colour name, formatted and
                                ' trimmed, between two fixed text parts.
                                SendMessageWithRetry(ConcatThree(ToBoxedInt(3704), TrimText(FormatText(CType(ActiveSession, GameSession).Players(resultIndex).Color.ToString())), ToBoxedInt(7130)), False, -1, 100, 200)
                            Next
                            SendMessageWithRetry(ToBoxedInt(6178), False, -1, 100, 200)
                        End If

                        ' During the first 30 ticks after the game starts, a quiet MainMenu phase
                        ' is left alone. After that, more than 10 ticks without action reschedules
                        ' it.
                        If GetUnixTimestamp() - CType(ActiveSession, GameSession).GameStartTime > 30 Then
                            If _currentPhase = DelayedAction.MainMenu And GetUnixTimestamp() - _lastActionTime > 10 Then
                                RunTurn(DelayedAction.MainMenu)
                            End If
                        End If

                        ' A ChallengeResponse or EnterSequence phase with more than 10 units since
                        ' the last action is pushed on by calling ProcessTurn with an empty entry,
                        ' 0 and True.
                        If _currentPhase = DelayedAction.ChallengeResponse Or _currentPhase = DelayedAction.EnterSequence Then
                            If GetUnixTimestamp() - _lastActionTime > 10 Then
                                ProcessTurn("", 0, True)
                            End If
                        End If

                        ' elapsedTime was taken at the start of the session block, so status goes
                        ' out only when it is an exact multiple of 20 (40 yes, 41 no). It is sent
                        ' only in phases outside the listed menu, setup, None and Finished phases.
                        If elapsedTime Mod 20 = 0 Then
                            If Not (_currentPhase = DelayedAction.MainMenu Or _currentPhase = DelayedAction.None Or _currentPhase = DelayedAction.FirstEntry Or _currentPhase = DelayedAction.FourthEntry Or _currentPhase = DelayedAction.ThirdEntry Or _currentPhase = DelayedAction.SecondEntry Or _currentPhase = DelayedAction.Finished) Then
                                SendMessageWithRetry(ConcatTwo(InvokeGameStatus(ActiveSession), ToBoxedInt(1522)), False, -1, 100, 200)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any exception is written to the console with its message and stack trace.
                ' Control then falls through to the restart below, so one failing tick does not
                ' stop later ones.
                WriteConsole(ConcatFourStrings(GetExceptionMessage(ex), ToBoxedInt(1522), GetExceptionStackTrace(ex), ToBoxedInt(1522)))
            End Try

            ' The timer is restarted on every path, including after an exception, with the
            ' interval read from ReadStoredValue. Because the restart comes after all other work,
            ' the Static flags and queued messages are all updated before it runs.
            StartTimer(ReadStoredValue())
        End Sub
    End Module
End Namespace
