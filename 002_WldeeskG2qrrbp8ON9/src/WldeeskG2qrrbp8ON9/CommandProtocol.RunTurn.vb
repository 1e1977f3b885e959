' RunTurn plays out one scripted phase of a turn, picked by the DelayedAction it is given, and
' sends that phase's messages through SendMessageWithRetry. Each call pauses a timer, picks a
' delay, records the phase, clears the entry buffer and restarts the timer at the end. The
' module-level fields hold state across calls: entry slots that certain phases reset, a one-shot
' flag for the main menu, the target player index and the move count. ActiveSession must hold a
' GameSession before most phases run, since every branch except the plain-message ones casts it.
Imports OVEMU_Server

Namespace WldeeskG2qrrbp8ON9
    Partial Module CommandProtocol

        ''' <summary>
        ''' Set to e before any message goes out, so it names the newest phase even when a branch
        ''' throws.
        ''' </summary>
        Private _currentPhase As DelayedAction
        ''' <summary>
        ''' Reset to an empty string only by the FirstEntry phase; the other entry slots follow the
        ''' same pattern for their own phases.
        ''' </summary>
        Private _firstEntry As Object
        Private _secondEntry As Object
        Private _thirdEntry As Object
        Private _fourthEntry As Object
        ''' <summary>
        ''' Read only in MainMenu, and only when _enableRetry is set; it then sets JumpyVirus on the
        ''' session.
        ''' </summary>
        Private _isBusy As Boolean
        ''' <summary>
        ''' Cleared on every RunTurn call, whatever the phase.
        ''' </summary>
        Private _entryBuffer As Object
        ''' <summary>
        ''' Index into GameSession.Players for ChallengeResponse and ChallengeSetup. It is not
        ''' range-checked here, so a bad index throws inside the Try and is only logged.
        ''' </summary>
        Private _targetPlayerIndex As Integer
        ''' <summary>
        ''' One-shot flag: the first MainMenu run after it is set clears it and skips the extra
        ''' field.
        ''' </summary>
        Private _enableRetry As Boolean
        Private _lastActionTime As Long
        Private _remainingMoves As Integer
        ''' <summary>
        ''' Typed as Object and cast to GameSession at each use; if it holds another type, the cast
        ''' throws inside the Try and the phase is abandoned after logging.
        ''' </summary>
        Public ActiveSession As Object

        Public Sub RunTurn(ByVal e As DelayedAction)
            Dim delayText As String
            Dim sessionData, announcement As String
            Dim players() As GameSession.PlayerData
            Dim lastPlayer, playerIndex, virusCount, lastSeat, seat, choice, turnMoves, reply, targetMoves As Integer

            ' StopTimer and StartTimer sit outside the Try, so the timer is restarted even when a
            ' phase throws.
            StopTimer(ReadStoredValue())
            ' One delay is chosen per turn, and every message below reuses it, except in
            ' ChallengeSetup, which draws fresh delays.
            delayText = TrimText(GetTurnDelay().ToString())
            ' The last action time is the current moment. MainMenu may push it later.
            _lastActionTime = GetUnixTimestamp()
            _currentPhase = e
            _entryBuffer = ""
            ' Any exception from a phase is written to the console and swallowed, so callers
            ' always see a normal return.
            Try
                Select Case e
                    Case DelayedAction.MainMenu
                        ' The status message goes out before the shared session data is read.
                        SendMessageWithRetry(ConcatTwo(InvokeGameStatus(ActiveSession), ToBoxedInt(1522)), False, -1, 100, 200)
                        sessionData = GetSharedSession()
                        ' Splitting on the separator with no limit gives one element per field.
                        ' Example: nine fields give an upper bound of 8, so both tests pass and
                        ' the action time moves 4 later; five fields give 4, so only this test
                        ' passes (+2).
                        If GetArrayUpperBound(SplitText(sessionData, ToBoxedInt(5056), -1, CompareMethod.Binary), 1) > 3 Then
                            _lastActionTime += 2
                        End If
                        If GetArrayUpperBound(SplitText(sessionData, ToBoxedInt(5056), -1, CompareMethod.Binary), 1) > 7 Then
                            _lastActionTime += 2
                        End If
                        ' When the flag is set, the extra field is left off sessionData for this
                        ' one message.
                        If _enableRetry Then
                            _enableRetry = False
                            If _isBusy Then
                                CType(ActiveSession, GameSession).JumpyVirus = True
                            End If
                        Else
                            sessionData = ConcatThree(sessionData, ToBoxedInt(1522), GetExtraField(0))
                        End If
                        announcement = ""
                        ' The announcement is considered only when fewer than 900 remain before
                        ' GameEndTime. That includes a time already past the end, where the
                        ' difference is negative.
                        If CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp() < 900 Then
                            ' Random order changes which qualifying player is checked first.
                            players = InvokeGetPlayersRandomOrder(ActiveSession)
                            lastPlayer = GetArrayUpperBound(players, 1)
                            For playerIndex = 0 To lastPlayer
                                ' Only the first player who is not a probe, has found the virus
                                ' and holds all three cards is considered, because Exit For ends
                                ' the loop whether or not an announcement is made.
                                If Not players(playerIndex).IsProbe And players(playerIndex).FoundVirus And players(playerIndex).HasYellowCard And players(playerIndex).HasBlueCard And players(playerIndex).HasRedCard Then
                                    ' Starts at -1 and counts only even seats because of Step 2.
                                    ' Example: seats 0 and 2 found the virus, so the count is 1
                                    ' and the multiplier is 5; the floor is 0 only when the random
                                    ' value is below 0.2. A count of 6 makes the multiplier 0, so
                                    ' the announcement then always fires.
                                    virusCount = -1
                                    lastSeat = GetArrayUpperBound(CType(ActiveSession, GameSession).Players, 1)
                                    For seat = 0 To lastSeat Step 2
                                        If CType(ActiveSession, GameSession).Players(seat).FoundVirus Then
                                            virusCount += 1
                                        End If
                                    Next
                                    If FloorValue(NextRandomValue() * (6 - virusCount)) = 0 Then
                                        announcement = ConcatThree(ToBoxedInt(3704), TrimText(FormatColorName(players(playerIndex).Color.ToString())), ToBoxedInt(5110))
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                        ' When no announcement was chosen it is an empty string, so the message
                        ' simply begins with the next piece.
                        SendMessageWithRetry(ConcatArray(New String() {announcement, CStr(ToBoxedInt(5166)), CType(ActiveSession, GameSession).GetPlayerTurnSML_BSAT(-1), CStr(ToBoxedInt(1522)), sessionData, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)

                    Case DelayedAction.FourthEntry
                        _fourthEntry = ""
                        SendMessageWithRetry(ToBoxedInt(5276), False, -1, 100, 200)

                    Case DelayedAction.ChooseTarget
                        SendMessageWithRetry(ToBoxedInt(5740), False, -1, 100, 200)

                    Case DelayedAction.ThirdEntry
                        _thirdEntry = ""
                        SendMessageWithRetry(ToBoxedInt(5460), False, -1, 100, 200)

                    Case DelayedAction.EnterRoom
                        ' Only results 0 and 1 send a message; any other value sends nothing for
                        ' this phase.
                        choice = CreateRandomInt_Small(0, 2)
                        If choice = 0 Then
                            SendMessageWithRetry(ToBoxedInt(5552), False, -1, 100, 200)
                        ElseIf choice = 1 Then
                            SendMessageWithRetry(ToBoxedInt(5608), False, -1, 100, 200)
                        End If

                    Case DelayedAction.EnterSequence
                        ' Move rule: base 2, plus one for each of Disruptor, Negatron and Decoder,
                        ' then folded so that 0 or 1 items give 2 and 2 or 3 items give 3.
                        ' Example: Disruptor plus Decoder gives 4, which becomes 3. Probes always
                        ' keep 2.
                        turnMoves = 2
                        If Not CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe Then
                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDisruptor Then
                                turnMoves += 1
                            End If
                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasNegatron Then
                                turnMoves += 1
                            End If
                            If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDecoder Then
                                turnMoves += 1
                            End If
                            If turnMoves <= 3 Then
                                turnMoves = 2
                            Else
                                turnMoves = 3
                            End If
                        End If
                        _remainingMoves = turnMoves
                        ' A draw of 0 removes one move, so the count sent ranges from 1 to 3.
                        If CreateRandomInt_Small(0, 6) = 0 Then
                            _remainingMoves -= 1
                        End If
                        ' SelectValue picks the closing piece by whether exactly one move remains;
                        ' both choices carry the same delay.
                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5656)), delayText, CStr(ToBoxedInt(3598)), TrimText(_remainingMoves.ToString()), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5702))}), SelectValue(_remainingMoves = 1, ConcatTwo(ToBoxedInt(528), delayText), ConcatTwo(ToBoxedInt(5732), delayText))), ToBoxedInt(1522))), False, -1, 100, 200)

                    Case DelayedAction.ChallengeResponse
                        ' This uses the same move rule as EnterSequence, but applied to
                        ' _targetPlayerIndex, with a different random draw for the lost move.
                        targetMoves = 2
                        If Not CType(ActiveSession, GameSession).Players(_targetPlayerIndex).IsProbe Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDisruptor Then
                                targetMoves += 1
                            End If
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasNegatron Then
                                targetMoves += 1
                            End If
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDecoder Then
                                targetMoves += 1
                            End If
                            If targetMoves <= 3 Then
                                targetMoves = 2
                            Else
                                targetMoves = 3
                            End If
                        End If
                        _remainingMoves = targetMoves
                        If CreateRandomInt_Small(0, 4) = 0 Then
                            _remainingMoves -= 1
                        End If
                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5656)), delayText, CStr(ToBoxedInt(3598)), TrimText(_remainingMoves.ToString()), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5702))}), SelectValue(_remainingMoves = 1, ConcatTwo(ToBoxedInt(528), delayText), ConcatTwo(ToBoxedInt(5732), delayText))), ToBoxedInt(1522))), False, -1, 100, 200)

                    Case DelayedAction.FirstEntry
                        _firstEntry = ""
                        SendMessageWithRetry(ToBoxedInt(5188), False, -1, 100, 200)

                    Case DelayedAction.SecondEntry
                        _secondEntry = ""
                        SendMessageWithRetry(ToBoxedInt(5366), False, -1, 100, 200)

                    Case DelayedAction.SelectMode
                        SendMessageWithRetry(ToBoxedInt(5062), False, -1, 100, 200)

                    Case DelayedAction.ChallengeSetup
                        ' Names both the current-turn player and the target player; it is the
                        ' first of two or three messages this phase sends.
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5824)), delayText, CStr(ToBoxedInt(5868)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                        ' Each of the three ChallengeSetup messages gets its own delay, because
                        ' delayText is replaced before each later send.
                        delayText = TrimText(GetTurnDelay().ToString())
                        ' Only replies 0 and 1 send the middle message; other results skip it,
                        ' leaving two messages.
                        reply = CreateRandomInt_Small(0, 3)
                        If reply = 0 Then
                            SendMessageWithRetry(ConcatThree(ToBoxedInt(5886), delayText, ToBoxedInt(1522)), False, -1, 100, 200)
                        ElseIf reply = 1 Then
                            SendMessageWithRetry(ConcatThree(ToBoxedInt(5928), delayText, ToBoxedInt(1522)), False, -1, 100, 200)
                        End If
                        delayText = TrimText(GetTurnDelay().ToString())
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), delayText, CStr(ToBoxedInt(5976)), delayText, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                End Select
            Catch ex As Exception
                ' Logs the message and stack trace but does not rethrow, so the caller never
                ' learns that the phase failed.
                WriteConsole(ConcatFourStrings(GetExceptionMessage(ex), ToBoxedInt(1522), GetExceptionStackTrace(ex), ToBoxedInt(1522)))
            End Try
            ' ReadStoredValue is read again here rather than reused from the start, so a change
            ' made during the turn is picked up on restart.
            StartTimer(ReadStoredValue())
        End Sub

    End Module
End Namespace
