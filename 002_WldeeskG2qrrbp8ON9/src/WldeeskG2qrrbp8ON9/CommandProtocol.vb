Imports OVEMU_Server

Namespace WldeeskG2qrrbp8ON9
    Partial Module CommandProtocol

        ''' <summary>
        ''' Handles one input from a player and dispatches on _currentPhase. Each phase either waits
        ''' for more characters or calls RunTurn to set the next phase. The source number is
        ''' echoed in replies. When immediate is set, the sequence and challenge entries finish at
        ''' once regardless of length, and the per-character echo is skipped.
        ''' </summary>
        Public Sub ProcessTurn(ByVal command As Object, Optional ByVal source As Long = 0, Optional ByVal immediate As Boolean = False)
            ' Every local keeps its default value until a case assigns it. Only two cases leave
            ' the Select without Exit Sub: the last step of EnterRoom and the failed defence in
            ' ChallengeResponse. Each of them sets stolen before the steal loop below tests it.
            Dim pause As String
            Dim number As Integer
            Dim phase As DelayedAction
            Dim modeChosen As Boolean
            Dim modeInput As String
            Dim menuInput As String
            Dim roomInput As String
            Dim roomCode As String
            Dim room As GameSession.Rooms
            Dim player As Integer
            Dim canEnter As Boolean
            Dim sectorClosed As Boolean
            Dim sector As GameSession.Colors
            Dim attempts As Integer
            Dim itemGiven As Boolean
            Dim itemRoll As Integer
            Dim hintSent As Boolean
            Dim hintRoll As Integer
            Dim roll As Integer
            Dim penaltyDone As Boolean
            Dim sectorAnnounced As Boolean
            Dim sectorRoll As Integer
            Dim opponent As Integer
            Dim stolen As Boolean
            Dim destroyItem As Boolean
            Dim stealRoll As Integer
            Dim jumpAnnounced As Boolean
            Dim jumpRoll As Integer

            ' The pause fragment is spliced between spoken phrases. It uses the session's turn
            ' delay when a session exists, otherwise the default.
            pause = CStr(ToBoxedInt(154))
            ' GetTurnDelay draws a new value from CreateRandomInt_Small(100, 200) on every call,
            ' so the pause can differ between two inputs. After the reset command clears
            ' ActiveSession, the fixed text set just above is used instead.
            If ActiveSession IsNot Nothing Then
                pause = TrimText(GetTurnDelay().ToString())
            End If

            ' This check runs before the phase switch, so the reset command works in every phase,
            ' including Finished. It does not exit, so the same command then falls into the
            ' SelectMode case and is tested as a mode choice.
            If CompareTextValues(command, ToBoxedInt(1530), False) = 0 Then
                ' Every session wrapper casts ActiveSession and calls a member on it. With Nothing
                ' here, any phase that reaches a wrapper throws NullReferenceException. An
                ' exception raised while a client message is handled is written to the console by
                ' ServeClient, and that connection stays open.
                ActiveSession = Nothing
                _currentPhase = DelayedAction.SelectMode
                SendMessageWithRetry(ToBoxedInt(484), False, -1, 100, 200)
                SendMessageWithRetry("", True, -1, 100, 200)
                SendMessageWithRetry(ToBoxedInt(1950), False, -1, 100, 200)
                ' The four setup buffers, their skip counts and the shared _entryBuffer are all
                ' cleared together, so the rotation that starts at FirstEntry finds every entry
                ' open again.
                _firstEntry = ""
                _secondEntry = ""
                _thirdEntry = ""
                _fourthEntry = ""
                _firstEntrySkips = 0
                _secondEntrySkips = 0
                _thirdEntrySkips = 0
                _fourthEntrySkips = 0
                _entryBuffer = ""
                ' -1 is the same no-target value that ChooseTarget stores for a choice outside
                ' 0-7.
                _targetPlayerIndex = -1
                _lastResponse = ""
                _enableRetry = True
                _failedAttempts = 0
                ' The reset leaves _timeBonus, _difficulty and _remainingMoves as they were. Only
                ' the fields listed here go back to their start values.
                _isBusy = False
            End If

            ' Like the reset check, this runs before the phase switch and is honoured in any
            ' phase.
            If CompareTextValues(command, ToBoxedInt(1602), False) = 0 Then
                SendMessageWithRetry(ToBoxedInt(1608), False, -1, 100, 200)
                ' EndApplication runs the End statement, which stops the whole process at once.
                ' Every client connection goes down with it, and no later line of this call runs.
                EndApplication()
            End If

            ' The phase is read once, after the reset check may have changed it. RunTurn calls
            ' inside a case change the phase for the next input, not for the rest of this call.
            phase = _currentPhase
            Select Case phase
                Case DelayedAction.Finished
                    Exit Sub

                Case DelayedAction.SelectMode
                    modeChosen = False
                    ' CStr throws InvalidCastException when the command cannot be turned into
                    ' text. All four tests below use a binary comparison, so letter case matters.
                    modeInput = CStr(command)
                    If CompareTextValues(modeInput, ToBoxedInt(0), False) = 0 Then
                        ' CInt(source) throws OverflowException for a Long outside the Integer
                        ' range. Each accepted mode reply is a fixed text, then the sender's row
                        ' name from LookupRowName, then that mode's own text.
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2056)), False, -1, 100, 200)
                        ' The three choices map to modes 0-2, or to 3-5 once _isBusy is set. For
                        ' example, the second choice gives 1, or 4 when busy.
                        _difficulty = ToIntValue(AddValues(0, SelectValue(_isBusy, 3, 0)))
                        modeChosen = True
                    ElseIf CompareTextValues(modeInput, ToBoxedInt(6), False) = 0 Then
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2146)), False, -1, 100, 200)
                        _difficulty = ToIntValue(AddValues(1, SelectValue(_isBusy, 3, 0)))
                        modeChosen = True
                    ElseIf CompareTextValues(modeInput, ToBoxedInt(12), False) = 0 Then
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2234)), False, -1, 100, 200)
                        _difficulty = ToIntValue(AddValues(2, SelectValue(_isBusy, 3, 0)))
                        modeChosen = True
                    ElseIf CompareTextValues(modeInput, ToBoxedInt(2036), False) = 0 Then
                        ' _failedAttempts is only cleared by the reset command, so from the third
                        ' skip onward _isBusy stays True until a reset. That shifts the mode
                        ' numbers and turns on InvokeVirusJump after a wrong virus code.
                        _failedAttempts += 1
                        ' Unlike the entry phases, this phase compares the skip token without
                        ' lowercasing it first, so the input must match the stored text exactly,
                        ' letter case included.
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2322)), False, -1, 100, 200)
                        ' For example, the first and second skips leave _isBusy False. The third
                        ' skip and every later one set it True and also send the extra notice.
                        If _failedAttempts < 3 Then
                            _isBusy = False
                        Else
                            _isBusy = True
                            SendMessageWithRetry(ConcatTwo(GetPhrase(1), ToBoxedInt(1522)), False, -1, 100, 200)
                        End If
                        ' modeChosen stays False on this path, so after SelectMode is re-armed the
                        ' FirstEntry step below is not reached.
                        RunTurn(DelayedAction.SelectMode)
                    End If
                    ' Input that matches none of the four texts sends nothing and leaves the phase
                    ' on SelectMode.
                    If modeChosen Then
                        RunTurn(DelayedAction.FirstEntry)
                    End If
                    Exit Sub

                Case DelayedAction.FirstEntry
                    ' Only the three entry values and the skip token are accepted here. Anything
                    ' else is ignored with no reply and no phase change.
                    If Not (CompareTextValues(command, ToBoxedInt(0), False) = 0 Or CompareTextValues(command, ToBoxedInt(6), False) = 0 Or CompareTextValues(command, ToBoxedInt(12), False) = 0 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    ' The reply goes out before the value is stored, so it is sent for every
                    ' accepted input, including the one that completes the entry. It repeats the
                    ' command only when the command is the skip token; otherwise a fixed text
                    ' stands in for the value. SelectValue uses IIf, so both choices are evaluated
                    ' every time.
                    SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2380)), SelectValue(CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0, command, ToBoxedInt(2404))), ToBoxedInt(1522)), ToBoxedInt(2426)), ToBoxedInt(1522))), False, -1, 100, 200)
                    ' Each setup entry collects exactly two characters in its own buffer. The skip
                    ' token empties the buffer and counts one skip for that entry.
                    _firstEntry = ConcatTwo(_firstEntry, command)
                    ' For example, from an empty buffer the first value gives length 1 and the
                    ' call ends here. The second value gives length 2 and the rotation below runs.
                    ' A skip token passes this test at once, whatever the length.
                    If Not (GetTextLength(_firstEntry) = 2 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    If CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0 Then
                        ' A skip after one value also throws that value away, so the entry starts
                        ' again from empty.
                        _firstEntry = ""
                        ' Two skips close the entry even though its buffer is empty, so setup can
                        ' run with this entry blank.
                        _firstEntrySkips += 1
                    End If
                    ' Round-robin over the four entries, starting with the one after this entry
                    ' and ending with this one. An entry is still open while its buffer holds
                    ' fewer than 2 characters and it has been skipped fewer than 2 times. When
                    ' none is open, the game state is reset.
                    If _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                        RunTurn(DelayedAction.SecondEntry)
                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                        RunTurn(DelayedAction.ThirdEntry)
                    ElseIf _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                        ' For example, suppose the second entry holds 2 characters, the third has
                        ' been skipped twice and the fourth holds 1. Control then moves to
                        ' FourthEntry.
                        RunTurn(DelayedAction.FourthEntry)
                    ElseIf _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                        RunTurn(DelayedAction.FirstEntry)
                    Else
                        ' This is reached only when every entry is full or has been skipped twice.
                        ' For example, buffers of 2, 2, 0 and 2 characters, with the third skipped
                        ' twice, lead here.
                        RunSetup()
                    End If
                    Exit Sub

                Case DelayedAction.SecondEntry
                    ' Same acceptance rule as the first entry, using _secondEntry and
                    ' _secondEntrySkips.
                    If Not (CompareTextValues(command, ToBoxedInt(0), False) = 0 Or CompareTextValues(command, ToBoxedInt(6), False) = 0 Or CompareTextValues(command, ToBoxedInt(12), False) = 0 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2380)), SelectValue(CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0, command, ToBoxedInt(2404))), ToBoxedInt(1522)), ToBoxedInt(2426)), ToBoxedInt(1522))), False, -1, 100, 200)
                    ' The raw command is appended, not its lowercase form. A skip token in any
                    ' letter case is still removed just below, because that test lowercases the
                    ' command.
                    _secondEntry = ConcatTwo(_secondEntry, command)
                    If Not (GetTextLength(_secondEntry) = 2 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    If CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0 Then
                        _secondEntry = ""
                        ' Skips on this entry count only toward its own limit of two. The other
                        ' three counters are not touched here.
                        _secondEntrySkips += 1
                    End If
                    ' Same rotation as the first entry, starting from the third entry and ending
                    ' with this one.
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
                    Exit Sub

                Case DelayedAction.ThirdEntry
                    ' Same acceptance rule, using _thirdEntry and _thirdEntrySkips.
                    If Not (CompareTextValues(command, ToBoxedInt(0), False) = 0 Or CompareTextValues(command, ToBoxedInt(6), False) = 0 Or CompareTextValues(command, ToBoxedInt(12), False) = 0 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2380)), SelectValue(CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0, command, ToBoxedInt(2404))), ToBoxedInt(1522)), ToBoxedInt(2426)), ToBoxedInt(1522))), False, -1, 100, 200)
                    ' Only _thirdEntry is written in this phase. The other buffers are read by the
                    ' rotation but never changed here.
                    _thirdEntry = ConcatTwo(_thirdEntry, command)
                    If Not (GetTextLength(_thirdEntry) = 2 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    If CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0 Then
                        _thirdEntry = ""
                        _thirdEntrySkips += 1
                    End If
                    ' Same rotation, starting from the fourth entry and wrapping back to this one.
                    If _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                        RunTurn(DelayedAction.FourthEntry)
                    ElseIf _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                        ' For example, suppose the third entry completes, the fourth is full and
                        ' the first still holds 1 character. FirstEntry is then armed next.
                        RunTurn(DelayedAction.FirstEntry)
                    ElseIf _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                        RunTurn(DelayedAction.SecondEntry)
                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                        RunTurn(DelayedAction.ThirdEntry)
                    Else
                        RunSetup()
                    End If
                    Exit Sub

                Case DelayedAction.FourthEntry
                    ' Same acceptance rule, using _fourthEntry and _fourthEntrySkips.
                    If Not (CompareTextValues(command, ToBoxedInt(0), False) = 0 Or CompareTextValues(command, ToBoxedInt(6), False) = 0 Or CompareTextValues(command, ToBoxedInt(12), False) = 0 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2380)), SelectValue(CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0, command, ToBoxedInt(2404))), ToBoxedInt(1522)), ToBoxedInt(2426)), ToBoxedInt(1522))), False, -1, 100, 200)
                    _fourthEntry = ConcatTwo(_fourthEntry, command)
                    If Not (GetTextLength(_fourthEntry) = 2 Or CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0) Then
                        Exit Sub
                    End If
                    If CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0 Then
                        _fourthEntry = ""
                        _fourthEntrySkips += 1
                    End If
                    ' Same rotation, wrapping from the first entry round to this one.
                    If _firstEntrySkips < 2 And GetTextLength(_firstEntry) < 2 Then
                        ' The fourth entry wraps round to the first, so after input on the fourth
                        ' entry the first entry is always the first candidate.
                        RunTurn(DelayedAction.FirstEntry)
                    ElseIf _secondEntrySkips < 2 And GetTextLength(_secondEntry) < 2 Then
                        RunTurn(DelayedAction.SecondEntry)
                    ElseIf _thirdEntrySkips < 2 And GetTextLength(_thirdEntry) < 2 Then
                        RunTurn(DelayedAction.ThirdEntry)
                    ElseIf _fourthEntrySkips < 2 And GetTextLength(_fourthEntry) < 2 Then
                        RunTurn(DelayedAction.FourthEntry)
                    Else
                        ' Setup is reached from whichever entry phase closes the last open entry.
                        ' This line covers the case where the fourth entry is that last one.
                        RunSetup()
                    End If
                    Exit Sub

                Case DelayedAction.MainMenu
                    menuInput = CStr(command)
                    ' The first value passes the turn and stays on the menu. The second starts a
                    ' challenge, and the third starts a room check. Any other input leaves the
                    ' phase unchanged.
                    If CompareTextValues(menuInput, ToBoxedInt(0), False) = 0 Then
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2454)), False, -1, 100, 200)
                        ' NextTurn runs before the menu is re-armed, so the next menu input is
                        ' taken for the next player. Passing adds nothing to _timeBonus.
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                    ElseIf CompareTextValues(menuInput, ToBoxedInt(6), False) = 0 Then
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2512)), False, -1, 100, 200)
                        ' Choosing a challenge uses no turn by itself. The turn passes only once
                        ' the challenge response has been judged.
                        RunTurn(DelayedAction.ChooseTarget)
                    ElseIf CompareTextValues(menuInput, ToBoxedInt(12), False) = 0 Then
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2570)), False, -1, 100, 200)
                        ' Room entry collects into the shared _entryBuffer, the same buffer that
                        ' the sequence and challenge phases use.
                        RunTurn(DelayedAction.EnterRoom)
                    End If
                    Exit Sub

                Case DelayedAction.EnterRoom
                    roomInput = CStr(command)
                    ' Only the three entry values build a room code. The skip token re-arms the
                    ' same phase, and any other input is dropped silently.
                    If CompareTextValues(roomInput, ToBoxedInt(0), False) <> 0 AndAlso CompareTextValues(roomInput, ToBoxedInt(6), False) <> 0 AndAlso CompareTextValues(roomInput, ToBoxedInt(12), False) <> 0 Then
                        If CompareTextValues(roomInput, ToBoxedInt(2036), False) = 0 Then
                            ' The skip leaves _entryBuffer as it is. Characters already collected
                            ' stay, and the next valid input continues the same code.
                            RunTurn(DelayedAction.EnterRoom)
                        End If
                        Exit Sub
                    End If
                    _entryBuffer = ConcatTwo(_entryBuffer, command)
                    ' This echo is sent for every accepted character. It includes the status text
                    ' that GetStatusText returns for that single character.
                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2042)), LookupRowName(CInt(source)), CStr(ToBoxedInt(2380)), CStr(command), CStr(ToBoxedInt(2818)), GetStatusText(command), CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                    ' Waits until three characters have been collected. The buffer is cleared
                    ' before validation, so a rejected code starts fresh.
                    If GetTextLength(_entryBuffer) <> 3 Then
                        Exit Sub
                    End If
                    ' For example, three accepted inputs leave their three characters in order,
                    ' and that string is the room code passed to GetRoomIndex and GetRoom.
                    roomCode = CStr(_entryBuffer)
                    _entryBuffer = ""
                    ' Valid room indices are 0-23. A higher index reports an error and returns to
                    ' the menu without using up the turn.
                    If GetRoomIndex(ActiveSession, roomCode) > 23 Then
                        ' The code is not recorded as the last checked room, so this rejection has
                        ' no effect on a later item draw.
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2746)), pause, CStr(ToBoxedInt(2812)), GetPhrase(1), CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                        RunTurn(DelayedAction.MainMenu)
                        Exit Sub
                    End If
                    ' The room is looked up relative to the colour of the player whose turn it is,
                    ' not the paired inventory slot.
                    room = GetRoom(ActiveSession, roomCode, CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color)
                    ' Odd turn slots use the inventory of the even slot just below them. For
                    ' example, WhosTurn 3 acts as player 2, and WhosTurn 2 stays 2.
                    player = CType(ActiveSession, GameSession).WhosTurn
                    ' (WhosTurn + 1) Mod 2 = 0 holds only for odd slots. WhosTurn 1 gives 2 Mod 2
                    ' = 0, so player becomes 0. WhosTurn 0 gives 1 Mod 2 = 1 and stays 0.
                    If (CType(ActiveSession, GameSession).WhosTurn + 1) Mod 2 = 0 Then
                        player -= 1
                    End If
                    ' Green rooms are always open. Blue, red and yellow rooms need the matching
                    ' card in the paired inventory.
                    canEnter = False
                    ' The colour tests use And, not AndAlso, so the card flag is read even when
                    ' the colour differs. A branch is still taken only when both parts are True. A
                    ' room of any other colour stays closed.
                    If room.Color = GameSession.Colors.Green Then
                        canEnter = True
                    ElseIf room.Color = GameSession.Colors.Blue And CType(ActiveSession, GameSession).Players(player).HasBlueCard Then
                        canEnter = True
                    ElseIf room.Color = GameSession.Colors.Red And CType(ActiveSession, GameSession).Players(player).HasRedCard Then
                        canEnter = True
                    ElseIf room.Color = GameSession.Colors.Yellow And CType(ActiveSession, GameSession).Players(player).HasYellowCard Then
                        canEnter = True
                    End If
                    ' A denied entry still records the room as last checked and ends the turn.
                    If Not canEnter Then
                        ' Writing LastCheckedRoom on a denied entry affects the item draw below.
                        ' If this inventory then enters the same room successfully, the draw is
                        ' skipped because the index already matches.
                        CType(ActiveSession, GameSession).Players(player).LastCheckedRoom = GetRoomIndex(ActiveSession, roomCode)
                        SendMessageWithRetry(ToBoxedInt(3976), False, -1, 100, 200)
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        Exit Sub
                    End If
                    ' Virus code entry is offered only to a non-probe slot whose paired inventory
                    ' holds the Disruptor, the Negatron and the Decoder. Otherwise the room is
                    ' handled like any other.
                    If room.HasVirus And Not CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe And CType(ActiveSession, GameSession).Players(player).HasDisruptor And CType(ActiveSession, GameSession).Players(player).HasNegatron And CType(ActiveSession, GameSession).Players(player).HasDecoder Then
                        ' Branching here skips the sector shutdown check below, so a virus room
                        ' inside a shut-down sector still leads to code entry.
                        RunTurn(DelayedAction.EnterVirusCode)
                        Exit Sub
                    End If
                    sectorClosed = False
                    ' Shutdown is judged by room.Sector, while the lock check above used
                    ' room.Color.
                    sector = room.Sector
                    ' A sector value other than the four colours leaves sectorClosed False, so the
                    ' room counts as open.
                    Select Case sector
                        Case GameSession.Colors.Red
                            If CType(ActiveSession, GameSession).RedSectorShutdown Then
                                sectorClosed = True
                            End If
                        Case GameSession.Colors.Yellow
                            If CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                sectorClosed = True
                            End If
                        Case GameSession.Colors.Green
                            If CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                sectorClosed = True
                            End If
                        Case GameSession.Colors.Blue
                            If CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                sectorClosed = True
                            End If
                    End Select
                    ' A shut-down sector is treated like a locked room: the room is recorded and
                    ' the turn ends.
                    If sectorClosed Then
                        ' As with a locked room, recording the room here means that entering it
                        ' again next will not run the item draw.
                        CType(ActiveSession, GameSession).Players(player).LastCheckedRoom = GetRoomIndex(ActiveSession, roomCode)
                        SendMessageWithRetry(ToBoxedInt(3976), False, -1, 100, 200)
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        Exit Sub
                    End If
                    ' Rooms that are not positive never award items. They end either in a sequence
                    ' or in a sector hint.
                    If Not room.IsPositive Then
                        ' On a roll of 1 the player must enter a sequence. The room is recorded,
                        ' but the turn is not advanced until the sequence has been judged.
                        If CreateRandomInt_Small(0, 2) = 1 Then
                            ' The announcement names room.Number. It is sent before the phase
                            ' changes, so the next input is read as sequence text.
                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3542)), pause, CStr(ToBoxedInt(3598)), room.Number, CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3630))}), False, -1, 100, 200)
                            CType(ActiveSession, GameSession).Players(player).LastCheckedRoom = GetRoomIndex(ActiveSession, roomCode)
                            RunTurn(DelayedAction.EnterSequence)
                            Exit Sub
                        End If
                        ' The opening text of the hint is sent once, before the sector is chosen.
                        SendMessageWithRetry(ToBoxedInt(3664), False, -1, 100, 200)
                        hintSent = False
                        ' Repeats until it draws a sector that is not shut down, so at least one
                        ' sector must be open for this to finish.
                        Do While Not hintSent
                            ' A draw that names a shut-down sector, or any draw outside 0 to 3,
                            ' sends nothing, and the loop draws again.
                            hintRoll = CreateRandomInt_Small(0, 4)
                            Select Case hintRoll
                                Case 0
                                    If Not CType(ActiveSession, GameSession).RedSectorShutdown Then
                                        ' The name is cut at the first separator text, and only
                                        ' the part before it is kept. When the name contains the
                                        ' 3728 text anywhere, an extra fragment with a pause is
                                        ' inserted. The red case uses the 3742 text for that
                                        ' fragment, and the other three cases use the 382 text.
                                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatTwo(ToBoxedInt(3704), SplitText(GetPlayerName(CType(ActiveSession, GameSession)(-1)), ToBoxedInt(478), -1, CompareMethod.Binary)(0)), SelectValue(FindTextIndex(CType(ActiveSession, GameSession)(-1), ToBoxedInt(3728), CompareMethod.Binary) > 0, ConcatThree(ToBoxedInt(528), pause, ToBoxedInt(3742)), "")), ToBoxedInt(528)), pause), ToBoxedInt(3772)), pause), ToBoxedInt(3818)), pause), ToBoxedInt(3844)), pause), ToBoxedInt(1522))), False, -1, 100, 200)
                                        hintSent = True
                                    End If
                                Case 1
                                    If Not CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatTwo(ToBoxedInt(3704), SplitText(GetPlayerName(CType(ActiveSession, GameSession)(-1)), ToBoxedInt(478), -1, CompareMethod.Binary)(0)), SelectValue(FindTextIndex(CType(ActiveSession, GameSession)(-1), ToBoxedInt(3728), CompareMethod.Binary) > 0, ConcatThree(ToBoxedInt(528), pause, ToBoxedInt(382)), "")), ToBoxedInt(528)), pause), ToBoxedInt(3772)), pause), ToBoxedInt(3886)), pause), ToBoxedInt(3844)), pause), ToBoxedInt(1522))), False, -1, 100, 200)
                                        hintSent = True
                                    End If
                                Case 2
                                    If Not CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatTwo(ToBoxedInt(3704), SplitText(GetPlayerName(CType(ActiveSession, GameSession)(-1)), ToBoxedInt(478), -1, CompareMethod.Binary)(0)), SelectValue(FindTextIndex(CType(ActiveSession, GameSession)(-1), ToBoxedInt(3728), CompareMethod.Binary) > 0, ConcatThree(ToBoxedInt(528), pause, ToBoxedInt(382)), "")), ToBoxedInt(528)), pause), ToBoxedInt(3772)), pause), ToBoxedInt(3918)), pause), ToBoxedInt(3844)), pause), ToBoxedInt(1522))), False, -1, 100, 200)
                                        hintSent = True
                                    End If
                                Case 3
                                    If Not CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatTwo(ToBoxedInt(3704), SplitText(GetPlayerName(CType(ActiveSession, GameSession)(-1)), ToBoxedInt(478), -1, CompareMethod.Binary)(0)), SelectValue(FindTextIndex(CType(ActiveSession, GameSession)(-1), ToBoxedInt(3728), CompareMethod.Binary) > 0, ConcatThree(ToBoxedInt(528), pause, ToBoxedInt(382)), "")), ToBoxedInt(528)), pause), ToBoxedInt(3772)), pause), ToBoxedInt(3948)), pause), ToBoxedInt(3844)), pause), ToBoxedInt(1522))), False, -1, 100, 200)
                                        hintSent = True
                                    End If
                            End Select
                        Loop
                        CType(ActiveSession, GameSession).Players(player).LastCheckedRoom = GetRoomIndex(ActiveSession, roomCode)
                        ' The room code is spoken with every occurrence of the separator text
                        ' removed.
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(3482), ReplaceText(InvokeGetRoomCode(ActiveSession), ToBoxedInt(478), "", 1, -1, CompareMethod.Binary), ToBoxedInt(1522)), False, -1, 100, 200)
                        ' The turn passes before the phase returns to the menu, and the bonus is
                        ' added after both.
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        ' Only this outcome adds 4 to _timeBonus. Sequence and challenge outcomes
                        ' add 10.
                        _timeBonus += 4
                        Exit Sub
                    End If
                    ' Items are awarded only when this room differs from the room this player last
                    ' checked.
                    If CType(ActiveSession, GameSession).Players(player).LastCheckedRoom <> GetRoomIndex(ActiveSession, roomCode) Then
                        ' attempts counts only draws that hit an item already held. A new item or
                        ' a no-item draw ends the loop through itemGiven instead.
                        attempts = 0
                        itemGiven = False
                        ' At most five draws that hit an item already held. A draw of 0 with 600
                        ' or fewer ticks left neither counts nor awards, so it just redraws.
                        Do While Not (attempts > 4 Or itemGiven)
                            ' Randomize is called on every pass, so the generator is reseeded from
                            ' the system timer before each draw.
                            RandomizeSeed()
                            itemRoll = CreateRandomInt_Small(0, 4)
                            Select Case itemRoll
                                Case 0
                                    ' A probe that has already been found counts as a miss, like
                                    ' any other item already held.
                                    If CType(ActiveSession, GameSession).Players(player).ProbeFound Then
                                        attempts += 1
                                    ElseIf CType(ActiveSession, GameSession).GameEndTime - GetUnixTimestamp() > 600 Then
                                        CType(ActiveSession, GameSession).Players(player).ProbeFound = True
                                        SendMessageWithRetry(ToBoxedInt(2926), False, -1, 100, 200)
                                        itemGiven = True
                                    End If
                                Case 1
                                    ' In a red room, or when at most one red room is left for the
                                    ' current player's colour, the draw gives the Negatron instead
                                    ' of the red card.
                                    If room.Color = GameSession.Colors.Red Or InvokeCountAvailableRooms(ActiveSession, GameSession.Colors.Red, CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color) <= 1 Then
                                        ' Only the paired inventory is checked and changed. The
                                        ' count of available rooms uses the colour of the player
                                        ' whose turn it is.
                                        If CType(ActiveSession, GameSession).Players(player).HasNegatron Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasNegatron = True
                                            SendMessageWithRetry(ToBoxedInt(2988), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    Else
                                        If CType(ActiveSession, GameSession).Players(player).HasRedCard Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasRedCard = True
                                            SendMessageWithRetry(ToBoxedInt(3056), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    End If
                                Case 2
                                    ' Same rule for blue: the Disruptor replaces the blue card.
                                    If room.Color = GameSession.Colors.Blue Or InvokeCountAvailableRooms(ActiveSession, GameSession.Colors.Blue, CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color) <= 1 Then
                                        If CType(ActiveSession, GameSession).Players(player).HasDisruptor Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasDisruptor = True
                                            SendMessageWithRetry(ToBoxedInt(3150), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    Else
                                        If CType(ActiveSession, GameSession).Players(player).HasBlueCard Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasBlueCard = True
                                            SendMessageWithRetry(ToBoxedInt(3220), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    End If
                                Case 3
                                    ' Same rule for yellow: the Decoder replaces the yellow card.
                                    If room.Color = GameSession.Colors.Yellow Or InvokeCountAvailableRooms(ActiveSession, GameSession.Colors.Yellow, CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color) <= 1 Then
                                        If CType(ActiveSession, GameSession).Players(player).HasDecoder Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasDecoder = True
                                            SendMessageWithRetry(ToBoxedInt(3316), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    Else
                                        If CType(ActiveSession, GameSession).Players(player).HasYellowCard Then
                                            attempts += 1
                                        Else
                                            CType(ActiveSession, GameSession).Players(player).HasYellowCard = True
                                            SendMessageWithRetry(ToBoxedInt(3382), False, -1, 100, 200)
                                            itemGiven = True
                                        End If
                                    End If
                                ' Any other draw is a no-item result and ends the loop.
                                Case Else
                                    ' This sets itemGiven as well, so the shared flag ends the
                                    ' loop even though nothing was given. The check after the loop
                                    ' therefore speaks only after five misses.
                                    SendMessageWithRetry(ToBoxedInt(2874), False, -1, 100, 200)
                                    itemGiven = True
                            End Select
                        Loop
                        ' After five misses, the player hears the same no-item reply as an empty
                        ' draw.
                        If Not itemGiven Then
                            SendMessageWithRetry(ToBoxedInt(2874), False, -1, 100, 200)
                        End If
                        ' Recording the room after the draw is what makes a direct return to the
                        ' same room give nothing.
                        CType(ActiveSession, GameSession).Players(player).LastCheckedRoom = GetRoomIndex(ActiveSession, roomCode)
                        InvokeGetRoomCode(ActiveSession)
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(3482), ReplaceText(InvokeGetRoomCode(ActiveSession), ToBoxedInt(478), "", 1, -1, CompareMethod.Binary), ToBoxedInt(1522)), False, -1, 100, 200)
                        ' Every outcome of the draw ends the turn the same way, and this path adds
                        ' nothing to _timeBonus.
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        Exit Sub
                    End If
                    ' The room this player checked last gives nothing. With stolen set, falling
                    ' out of the Select skips the steal loop below and only ends the turn.
                    stolen = True

                Case DelayedAction.EnterSequence
                    ' The character is stored before the echo. On an immediate call, the text
                    ' collected so far is judged even when it is shorter than _remainingMoves.
                    _entryBuffer = ConcatTwo(_entryBuffer, command)
                    If Not immediate Then
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2042)), LookupRowName(CInt(source)), CStr(ToBoxedInt(2380)), CStr(command), CStr(ToBoxedInt(2710))}), False, -1, 100, 200)
                    End If
                    ' Collects characters until their count equals _remainingMoves, or until an
                    ' immediate call ends the entry early.
                    If Not (GetTextLength(_entryBuffer) = _remainingMoves Or immediate) Then
                        Exit Sub
                    End If
                    ' The skip token inside the entered text is replaced before matching, and the
                    ' buffer is cleared so the next entry starts empty.
                    Dim entered As Object = ReplaceText(ToLowerText(_entryBuffer), ToBoxedInt(2036), ToBoxedInt(4416), 1, -1, CompareMethod.Binary)
                    ' The buffer is cleared as soon as the entry is judged, so the next sequence
                    ' starts from empty whatever the outcome.
                    _entryBuffer = ""
                    roll = CreateRandomInt_Small(0, 4)
                    ' Success means the entered text contains the rolled digit. Only a failure
                    ' costs the player anything.
                    If FindTextIndex(entered, TrimText(roll.ToString()), CompareMethod.Binary) > 0 Then
                        ' For example, with roll 3, the entered text 123 finds 3 at position 3 and
                        ' succeeds. The entered text 12 gives InStr 0 and fails.
                        SendMessageWithRetry(ToBoxedInt(4422), False, -1, 100, 200)
                    Else
                        SendMessageWithRetry(ToBoxedInt(4500), False, -1, 100, 200)
                        ' Penalties here act on the WhosTurn slot itself, not on the paired
                        ' inventory that room entry uses for cards and items.
                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).IsProbe Then
                            ' On a failed sequence by a probe slot, the found flag is cleared on
                            ' the slot just below it rather than on the probe itself.
                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn - 1).ProbeFound = False
                            ' The probe branch ends after its message. No item is removed and no
                            ' sector jump is drawn.
                            SendMessageWithRetry(ConcatThree(ToBoxedInt(3704), SplitText(GetPlayerName(CType(ActiveSession, GameSession)(-1)), ToBoxedInt(478), -1, CompareMethod.Binary)(0), ToBoxedInt(4542)), False, -1, 100, 200)
                        Else
                            ' penaltyDone ends the outer loop. Each item case sets it only when it
                            ' actually removes something.
                            penaltyDone = False
                            ' Draws 0-5 remove that item only if it is held, otherwise the loop
                            ' draws again. Draw 6 always ends the loop with a sector jump, so an
                            ' empty inventory still ends here.
                            Do While Not penaltyDone
                                ' roll is reused for the penalty draw, because its earlier value
                                ' has already been judged.
                                roll = CreateRandomInt_Small(0, 7)
                                Select Case roll
                                    Case 0
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasRedCard Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasRedCard = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4606)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 1
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasYellowCard Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasYellowCard = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4732)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 2
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasBlueCard Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasBlueCard = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4784)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 3
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasNegatron Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasNegatron = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4832)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 4
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDecoder Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDecoder = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4868)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 5
                                        If CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDisruptor Then
                                            penaltyDone = True
                                            CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).HasDisruptor = False
                                            SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4902)), pause, CStr(ToBoxedInt(4694)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        End If
                                    Case 6
                                        ' The opening text of the jump is sent once, before its
                                        ' sector is drawn.
                                        SendMessageWithRetry(ToBoxedInt(3664), False, -1, 100, 200)
                                        penaltyDone = True
                                        sectorAnnounced = False
                                        ' As in the hint loop, a draw that names a shut-down
                                        ' sector sends nothing and is repeated. The message names
                                        ' the current player through GetPlayerTurnSML(-1).
                                        Do While Not sectorAnnounced
                                            sectorRoll = CreateRandomInt_Small(0, 4)
                                            Select Case sectorRoll
                                                Case 0
                                                    If Not CType(ActiveSession, GameSession).RedSectorShutdown Then
                                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3818)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                                        sectorAnnounced = True
                                                    End If
                                                Case 1
                                                    If Not CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3886)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                                        sectorAnnounced = True
                                                    End If
                                                Case 2
                                                    If Not CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3918)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                                        sectorAnnounced = True
                                                    End If
                                                Case 3
                                                    If Not CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3948)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                                        sectorAnnounced = True
                                                    End If
                                            End Select
                                        Loop
                                End Select
                            Loop
                        End If
                    End If
                    ' The room code is spoken after every sequence outcome: success, probe loss
                    ' and penalty alike.
                    SendMessageWithRetry(ConcatThree(ToBoxedInt(3482), ReplaceText(InvokeGetRoomCode(ActiveSession), ToBoxedInt(478), "", 1, -1, CompareMethod.Binary), ToBoxedInt(1522)), False, -1, 100, 200)
                    AdvanceTurn(ActiveSession)
                    RunTurn(DelayedAction.MainMenu)
                    ' The time bonus of 10 is added whether the sequence succeeded or failed.
                    _timeBonus += 10
                    Exit Sub

                Case DelayedAction.EnterVirusCode
                    ' The acknowledgement is sent for every input in this phase before the code is
                    ' judged. A single input decides the outcome; nothing is collected character
                    ' by character.
                    SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(4030)), False, -1, 100, 200)
                    ' The code comparison ignores case. A match moves to Finished, after which
                    ' every input except reset or quit is ignored.
                    If CompareTextValues(ToLowerText(GetVirusCode(ActiveSession)), ToLowerText(command), False) = 0 Then
                        ' The phase is set to Finished before the success text is sent, and the
                        ' turn does not pass.
                        RunTurn(DelayedAction.Finished)
                        SendMessageWithRetry(ToBoxedInt(4104), False, -1, 100, 200)
                    Else
                        SendMessageWithRetry(ConcatThree(ToBoxedInt(4350), GetPhrase(1), ToBoxedInt(1522)), False, -1, 100, 200)
                        ' After repeated skips at mode selection, a wrong code also triggers a
                        ' virus jump before the turn passes.
                        If _isBusy Then
                            InvokeVirusJump(ActiveSession)
                        End If
                        ' A wrong code uses up the turn. Neither outcome of this phase adds to
                        ' _timeBonus.
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                    End If
                    Exit Sub

                Case DelayedAction.ChooseTarget
                    ' The echo comes first, so even the skip token is echoed before it cancels.
                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2042)), LookupRowName(CInt(source)), CStr(ToBoxedInt(2380)), CStr(command), CStr(ToBoxedInt(2710))}), False, -1, 100, 200)
                    ' The skip token cancels target selection and empties the buffer, without
                    ' using up the turn.
                    If CompareTextValues(ToLowerText(command), ToBoxedInt(2036), False) = 0 Then
                        _entryBuffer = ""
                        RunTurn(DelayedAction.MainMenu)
                        Exit Sub
                    End If
                    _entryBuffer = ConcatTwo(_entryBuffer, command)
                    ' The target is given as two characters. The buffer is cleared before
                    ' validation.
                    If GetTextLength(_entryBuffer) <> 2 Then
                        Exit Sub
                    End If
                    Dim entered As Object = _entryBuffer
                    _entryBuffer = ""
                    ' DecodeTwoDigits turns the two collected characters into the number matched
                    ' below.
                    number = DecodeTwoDigits(entered)
                    ' Values 0-3 select red, blue, green or yellow with False, and 4-7 select the
                    ' same colours with True. Any other value means no target.
                    Select Case number
                        Case 0
                            ' If GetPlayerIndex itself returns -1, the choice is rejected below in
                            ' the same way as an out-of-range value.
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Red, False)
                        Case 1
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Blue, False)
                        Case 2
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Green, False)
                        Case 3
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Yellow, False)
                        Case 4
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Red, True)
                        Case 5
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Blue, True)
                        Case 6
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Green, True)
                        Case 7
                            _targetPlayerIndex = GetPlayerIndex(ActiveSession, GameSession.Colors.Yellow, True)
                        Case Else
                            _targetPlayerIndex = -1
                    End Select
                    ' Neither rejection uses up the turn. _targetPlayerIndex keeps the rejected
                    ' value until the next choice is made.
                    If _targetPlayerIndex = -1 Then
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2746)), pause, CStr(ToBoxedInt(2812)), GetPhrase(1), CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                        RunTurn(DelayedAction.MainMenu)
                    ElseIf CType(ActiveSession, GameSession).Players(CType(ActiveSession, GameSession).WhosTurn).Color = CType(ActiveSession, GameSession).Players(_targetPlayerIndex).Color Then
                        ' For example, when the current player is red, choices 0 and 4 both name a
                        ' red slot, so they are rejected here because the colours match.
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2746)), pause, CStr(ToBoxedInt(2812)), GetPhrase(1), CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                        RunTurn(DelayedAction.MainMenu)
                    Else
                        ' The chosen slot stays in _targetPlayerIndex for the challenge and steal
                        ' steps that follow.
                        RunTurn(DelayedAction.ChallengeSetup)
                    End If
                    Exit Sub

                Case DelayedAction.ChallengeSetup
                    ' Any input is accepted in this phase. It is stored as the response that the
                    ' challenge is later matched against, and the phase moves on at once.
                    SendMessageWithRetry(ConcatThree(ToBoxedInt(2042), LookupRowName(CInt(source)), ToBoxedInt(2628)), False, -1, 100, 200)
                    ' Stores the lowercase response that the challenge entry is later checked
                    ' against.
                    _lastResponse = ToLowerText(command)
                    RunTurn(DelayedAction.ChallengeResponse)
                    Exit Sub

                Case DelayedAction.ChallengeResponse
                    ' As in the sequence phase, the character is stored before the echo, and an
                    ' immediate call judges whatever has been collected.
                    _entryBuffer = ConcatTwo(_entryBuffer, command)
                    If Not immediate Then
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(2042)), LookupRowName(CInt(source)), CStr(ToBoxedInt(2380)), CStr(command), CStr(ToBoxedInt(2710))}), False, -1, 100, 200)
                    End If
                    ' Same length rule as the sequence entry: _remainingMoves characters, or
                    ' immediate.
                    If Not (GetTextLength(_entryBuffer) = _remainingMoves Or immediate) Then
                        Exit Sub
                    End If
                    Dim entered As Object = _entryBuffer
                    ' Clearing the buffer before judging means that every outcome below leaves the
                    ' next entry starting empty.
                    _entryBuffer = ""
                    ' When the entered text contains the stored response, the challenge ends with
                    ' no steal. The turn still advances and the bonus is still added.
                    If FindTextIndex(ToLowerText(entered), ToLowerText(_lastResponse), CompareMethod.Binary) > 0 Then
                        ' For example, a stored response ab and an entered text XABz lower to ab
                        ' and xabz. xabz contains ab at position 2, so the defence holds.
                        SendMessageWithRetry(ToStringValue(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatenateValues(ConcatTwo(ToBoxedInt(4940), SplitText(TrimText(GetPlayerName(CType(ActiveSession, GameSession)(-1))), ToBoxedInt(478), -1, CompareMethod.Binary)(0)), SelectValue(FindTextIndex(CType(ActiveSession, GameSession)(-1), ToBoxedInt(3728), CompareMethod.Binary) > 0, ConcatThree(ToBoxedInt(528), pause, ToBoxedInt(382)), "")), ToBoxedInt(528)), pause), ToBoxedInt(4988)), pause)), False, -1, 100, 200)
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        _timeBonus += 10
                        Exit Sub
                    End If
                    ' From here the defence has failed. What happens next depends on whether the
                    ' target slot is a probe.
                    SendMessageWithRetry(ToBoxedInt(4500), False, -1, 100, 200)
                    ' Same pairing as in room entry: a stolen item goes to the even slot of the
                    ' current pair, e.g. WhosTurn 5 gives opponent 4.
                    opponent = CType(ActiveSession, GameSession).WhosTurn
                    ' For example, WhosTurn 2 gives 3 Mod 2 = 1, so slot 2 stays the receiving
                    ' slot.
                    If (CType(ActiveSession, GameSession).WhosTurn + 1) Mod 2 = 0 Then
                        opponent -= 1
                    End If
                    ' When the target slot is a probe, the failed defence clears ProbeFound on the
                    ' slot just below it, and nothing is stolen.
                    If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).IsProbe Then
                        ' None of the probe slot's items are taken on this path. Only ProbeFound
                        ' on the slot below it changes.
                        CType(ActiveSession, GameSession).Players(_targetPlayerIndex - 1).ProbeFound = False
                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(TrimText(GetPlayerName(CType(ActiveSession, GameSession)(_targetPlayerIndex))), ToBoxedInt(478), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3742)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                        AdvanceTurn(ActiveSession)
                        RunTurn(DelayedAction.MainMenu)
                        _timeBonus += 10
                        Exit Sub
                    End If
                    ' Falling out of the Select here, without Exit Sub, is what runs the steal
                    ' loop below.
                    stolen = False
                    ' destroyItem is set False once per challenge, before the loop. Inside the
                    ' loop it can only go from False to True.
                    destroyItem = False

                Case Else
                    Exit Sub
            End Select

            ' Steal loop, reached only by leaving the phase switch without Exit Sub, and run only
            ' after a failed challenge defence, which leaves stolen False. Each pass
            ' re-seeds and may set destroyItem. Once set, destroyItem is never cleared inside the
            ' loop, so every later draw in the same turn destroys instead of transferring.
            Do While Not stolen
                RandomizeSeed()
                If CreateRandomInt_Small(0, 2) = 1 Then
                    destroyItem = True
                End If
                ' Draws 0-5 pick an item kind. A draw only ends the loop when the target holds
                ' that kind, and, for a transfer, when the opponent does not already hold it. Draw
                ' 6 always ends the loop.
                stealRoll = CreateRandomInt_Small(0, 7)
                Select Case stealRoll
                    Case 0
                        ' A transfer needs the opponent to lack the card. A destroy ignores what
                        ' the opponent holds, because nothing is added to the opponent.
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasRedCard Then
                            ' An item is taken only when the target holds it. A destroy clears it
                            ' on the target alone. A transfer clears it on the target and sets it
                            ' on the receiving slot.
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasRedCard Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasRedCard = False
                                    ' A destroy message names the target, using the part of
                                    ' GetPlayerTurnSML(_targetPlayerIndex) before the 5056 text. A
                                    ' transfer message names the current player through
                                    ' GetPlayerTurnSML(-1).
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4606)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasRedCard = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasRedCard = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(3818)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    Case 1
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasYellowCard Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasYellowCard Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasYellowCard = False
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4732)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasYellowCard = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasYellowCard = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(3886)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    Case 2
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasBlueCard Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasBlueCard Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasBlueCard = False
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4784)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasBlueCard = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasBlueCard = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(3948)), pause, CStr(ToBoxedInt(4652)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    Case 3
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasNegatron Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasNegatron Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasNegatron = False
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4832)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasNegatron = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasNegatron = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(4832)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    Case 4
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasDecoder Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDecoder Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDecoder = False
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4868)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDecoder = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasDecoder = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(4868)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    Case 5
                        If destroyItem Or Not CType(ActiveSession, GameSession).Players(opponent).HasDisruptor Then
                            If CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDisruptor Then
                                stolen = True
                                If destroyItem Then
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDisruptor = False
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), SplitText(CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), ToBoxedInt(5056), -1, CompareMethod.Binary)(0), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(4902)), pause, CStr(ToBoxedInt(4694)), pause}), False, -1, 100, 200)
                                Else
                                    CType(ActiveSession, GameSession).Players(_targetPlayerIndex).HasDisruptor = False
                                    CType(ActiveSession, GameSession).Players(opponent).HasDisruptor = True
                                    SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(-1), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(5020)), pause, CStr(ToBoxedInt(4902)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                End If
                            End If
                        End If
                    ' Draw 6 steals nothing. It ends the loop with a jump announcement for the
                    ' target, so the loop ends even when the target holds none of the six items.
                    Case 6
                        ' The opening text of the jump is sent once, before the sector is drawn.
                        ' stolen is set at once, so the outer loop ends after this pass.
                        SendMessageWithRetry(ToBoxedInt(3664), False, -1, 100, 200)
                        stolen = True
                        jumpAnnounced = False
                        ' Repeats until it draws a sector that is not shut down, so at least one
                        ' of the four sectors must be open for this to finish.
                        Do While Not jumpAnnounced
                            jumpRoll = CreateRandomInt_Small(0, 4)
                            Select Case jumpRoll
                                Case 0
                                    If Not CType(ActiveSession, GameSession).RedSectorShutdown Then
                                        ' Unlike the penalty jump in the sequence phase, this
                                        ' message names the target slot through
                                        ' GetPlayerTurnSML(_targetPlayerIndex).
                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3818)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        jumpAnnounced = True
                                    End If
                                Case 1
                                    If Not CType(ActiveSession, GameSession).YellowSectorShutdown Then
                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3886)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        jumpAnnounced = True
                                    End If
                                Case 2
                                    If Not CType(ActiveSession, GameSession).GreenSectorShutdown Then
                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3918)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        jumpAnnounced = True
                                    End If
                                Case 3
                                    If Not CType(ActiveSession, GameSession).BlueSectorShutdown Then
                                        SendMessageWithRetry(ConcatArray(New String() {CStr(ToBoxedInt(3704)), CType(ActiveSession, GameSession).GetPlayerTurnSML(_targetPlayerIndex), CStr(ToBoxedInt(528)), pause, CStr(ToBoxedInt(3772)), pause, CStr(ToBoxedInt(3948)), pause, CStr(ToBoxedInt(3844)), pause, CStr(ToBoxedInt(1522))}), False, -1, 100, 200)
                                        jumpAnnounced = True
                                    End If
                            End Select
                        Loop
                End Select
            Loop
            ' Every steal outcome, and a room entry that gives nothing, ends the turn and adds the
            ' same bonus of 10 as the other challenge outcomes.
            AdvanceTurn(ActiveSession)
            ' As on the other paths, NextTurn runs before the menu is re-armed, and the bonus is
            ' added last.
            RunTurn(DelayedAction.MainMenu)
            _timeBonus += 10
        End Sub

#Region "Start"
        ''' <summary>
        ''' The TCP port the server listens on. The client connects to the same port.
        ''' </summary>
        Public Const ServerPort As Integer = 17130

        ''' <summary>
        ''' This object is used only as a lock. The timer handler, each connection's message
        ''' handling, and the adding and removing of sockets all take it. Monitor locks are
        ''' re-entrant, so a thread that holds it can take it again.
        ''' </summary>
        Private ReadOnly _gate As New Object
        ''' <summary>
        ''' AutoReset is False, so the Elapsed handler fires once, 1000 ms after each Start. Another
        ''' tick needs another StartTimer call.
        ''' </summary>
        Private ReadOnly _timer As New System.Timers.Timer(1000) With {.AutoReset = False}
        ''' <summary>
        ''' Sockets are added and removed under _gate. SendMessageWithRetry walks a copy made by
        ''' ToArray, so a removal during a send does not disturb its loop.
        ''' </summary>
        Private ReadOnly _clients As New List(Of Winsock_Orcas.Winsock)
        ''' <summary>
        ''' Each skip count grows by one per skip and closes its entry at 2. _failedAttempts counts
        ''' skips at mode selection. _timeBonus grows by 4 or 10 when certain turns end.
        ''' </summary>
        Private _firstEntrySkips, _secondEntrySkips, _thirdEntrySkips, _fourthEntrySkips, _failedAttempts, _shutdownCheckCount, _timeBonus As Integer
        ''' <summary>
        ''' Holds the lowercase challenge response set in ChallengeSetup. The reset command clears
        ''' it.
        ''' </summary>
        Private _lastResponse As Object
        Private _timeMessage As String = ""
        Private _probeMessage As String = ""
        Private _sectorMessage As String = ""

        ''' <summary>
        ''' Starts the server. The argument /slacktime gives each game five more minutes. Every
        ''' connection gets an id from 1 upward, and everything it sends goes to
        ''' HandleClientMessage. The timer and the connections take turns through one lock.
        ''' </summary>
        Public Sub Main(ByVal args As String())
            ' IPAddress.Any makes the listener accept connections on every local interface.
            Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, ServerPort)
            Dim nextId As Integer = 0
            ' Array.IndexOf uses an exact, case-sensitive match, so only that exact spelling of
            ' the switch counts.
            _slacktime = Array.IndexOf(args, "/slacktime") >= 0
            ' The client row list starts with one row for id 0, built from an empty name, the 1308
            ' text and the id.
            _clientRows = New String() {ConcatThree("", ToBoxedInt(1308), 0)}
            ' The handler takes _gate, so a timer tick never runs while a client message is being
            ' handled.
            AddHandler _timer.Elapsed, Sub(sender, e)
                                           SyncLock _gate
                                               ProcessGameTurn(sender, e)
                                           End SyncLock
                                       End Sub
            ' ReadStoredValue returns _timer, so this starts the single timer before any client
            ' can connect.
            StartTimer(ReadStoredValue())
            listener.Start()
            WriteConsoleLine("Listening on port " & ServerPort)
            ' The accept loop never ends, so Main never returns. AcceptTcpClient blocks until the
            ' next connection arrives.
            Do
                Dim client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                ' nextId is changed only on this thread, so it needs no lock. Each connection's id
                ' is fixed before its reader thread starts.
                nextId += 1
                Dim id As Integer = nextId
                Dim reader As New System.Threading.Thread(Sub() ServeClient(client, id))
                ' Background threads do not keep the process alive, so ending the process does not
                ' wait for readers blocked in Read.
                reader.IsBackground = True
                reader.Start()
            Loop
        End Sub

        Private Sub ServeClient(ByVal client As System.Net.Sockets.TcpClient, ByVal id As Integer)
            Dim socket As New Winsock_Orcas.Winsock(client)
            ' Each read takes at most 4096 bytes.
            Dim buffer(4095) As Byte
            Dim count As Integer
            ' The socket is listed before its first read, so it receives broadcasts even before it
            ' sends anything.
            SyncLock _gate
                _clients.Add(socket)
            End SyncLock
            Try
                ' Read blocks until data arrives. It returns 0 when the peer closes the connection
                ' in an orderly way, and that ends the loop.
                count = client.GetStream().Read(buffer, 0, buffer.Length)
                Do While count > 0
                    SyncLock _gate
                        Try
                            ' Each read is decoded and handed over as one message. TCP keeps no
                            ' message boundaries, so one read may hold part of a message or
                            ' several messages. ASCII decoding turns any byte above 127 into a
                            ' question mark.
                            HandleClientMessage(GetAsciiEncoding().GetString(buffer, 0, count), id, socket)
                        Catch ex As Exception
                            ' The exception is logged and the read loop continues, so one failing
                            ' message does not close the connection.
                            WriteConsole(ConcatFourStrings(GetExceptionMessage(ex), ToBoxedInt(1522), GetExceptionStackTrace(ex), ToBoxedInt(1522)))
                        End Try
                    End SyncLock
                    count = client.GetStream().Read(buffer, 0, buffer.Length)
                Loop
            Catch ex As Exception
                ' The peer went away, or the quit command closed the connection.
            End Try
            ' Whichever way the read loop ends, CloseWinsock removes the socket under _gate and
            ' then closes it.
            CloseWinsock(socket)
        End Sub

        ''' <summary>
        ''' Sets the player row of a client, adding it when the client has none yet.
        ''' </summary>
        Private Sub SetClientRow(ByVal id As Integer, ByVal name As Object)
            ' The method works on a local reference and stores it back at the end. When a row is
            ' added, ReDim Preserve makes a new array, so _clientRows is replaced rather than
            ' changed in place.
            Dim rows As String() = _clientRows
            Dim index As Integer = Array.IndexOf(rows, LookupRowName(id))
            If index = 0 And id <> 0 Then
                ' For example, with 3 rows, index becomes 3 and ReDim Preserve grows the array to
                ' 4 rows, keeping the existing three.
                index = rows.Length
                ReDim Preserve rows(index)
            End If
            ' Each row is the name, then the 1308 text, then the id, the same layout as the first
            ' row that Main creates.
            rows(index) = ConcatThree(name, ToBoxedInt(1308), id)
            _clientRows = rows
        End Sub

        ''' <summary>
        ''' Sends the text to every connected client. A client whose connection has gone is
        ''' skipped; its own reader drops it.
        ''' </summary>
        Private Sub SendMessageWithRetry(ByVal text As Object, ByVal clear As Boolean, ByVal target As Long, ByVal minimumDelay As Integer, ByVal maximumDelay As Integer)
            ' Every listed client receives the same text, encoded as ASCII.
            For Each socket As Winsock_Orcas.Winsock In _clients.ToArray()
                Try
                    ' A failed send is swallowed for that socket alone, so the remaining clients
                    ' still receive the text.
                    SendData(socket, EncodeText(GetAsciiEncoding(), text))
                Catch ex As Exception
                End Try
            Next
        End Sub

        Private Sub SendData(ByVal socket As Winsock_Orcas.Winsock, ByVal data As Object)
            socket.Send(data)
        End Sub

        Private Sub CloseWinsock(ByVal socket As Winsock_Orcas.Winsock)
            SyncLock _gate
                ' Removing the socket first keeps later broadcasts from reaching it while it is
                ' being closed.
                _clients.Remove(socket)
            End SyncLock
            socket.Close()
        End Sub

        ''' <summary>
        ''' Returns the shared timer, so StartTimer and StopTimer both act on that one instance.
        ''' </summary>
        Private Function ReadStoredValue() As System.Timers.Timer
            Return _timer
        End Function

        Private Sub StopTimer(ByVal timer As System.Timers.Timer)
            timer.Stop()
        End Sub

        Private Sub StartTimer(ByVal timer As System.Timers.Timer)
            timer.Start()
        End Sub

        ''' <summary>
        ''' The pause spliced between phrases, drawn anew on every call.
        ''' </summary>
        Private Function GetTurnDelay() As Integer
            ' ProcessTurn uses this value as the pause between spoken phrases.
            Return CreateRandomInt_Small(100, 200)
        End Function

        ' The relay server for client ids above 100000 and the texts below are not in the
        ' project, so there is no relay and each text is empty.
        Private Function ReadStoredText() As Winsock_Orcas.Winsock
            Return Nothing
        End Function

        Private Function GetSessionReference() As String
            Return ""
        End Function

        Private Function GetSharedSession() As String
            Return ""
        End Function

        Private Function GetPhrase(ByVal index As Integer) As String
            Return ""
        End Function

        Private Function GetStatusPrefix(ByVal index As Integer) As String
            Return ""
        End Function

        Private Function GetLineSuffix(ByVal index As Integer) As String
            Return ""
        End Function

        Private Function GetExtraField(ByVal index As Integer) As String
            Return ""
        End Function
#End Region

#Region "Session calls"
        ''' <summary>
        ''' Each wrapper in this region casts the session Object to GameSession. A value of another
        ''' type throws InvalidCastException, and Nothing leads to a NullReferenceException when the
        ''' member is called.
        ''' </summary>
        Private Function InvokeGameStatus(ByVal session As Object) As String
            Return CType(session, GameSession).GameStatus()
        End Function

        Private Function InvokeGetRoomCode(ByVal session As Object) As String
            Return CType(session, GameSession).GetRoomCode()
        End Function

        Private Function InvokeCountAvailableRooms(ByVal session As Object, ByVal roomColor As GameSession.Colors, ByVal playerColor As GameSession.Colors) As Integer
            Return CType(session, GameSession).CountAvailableRooms(roomColor, playerColor)
        End Function

        Private Sub InvokeVirusJump(ByVal session As Object)
            CType(session, GameSession).VirusJump()
        End Sub

        Private Function InvokeGetPlayersRandomOrder(ByVal session As Object) As GameSession.PlayerData()
            Return CType(session, GameSession).GetPlayersRandomOrder()
        End Function

        Private Function GetVirusCode(ByVal session As Object) As String
            Return CType(session, GameSession).VirusCode
        End Function

        Private Function GetRoomIndex(ByVal session As Object, ByVal roomNumber As String) As Integer
            Return CType(session, GameSession).GetRoomIndex(roomNumber)
        End Function

        Private Function GetRoom(ByVal session As Object, ByVal roomNumber As String, ByVal playerColor As GameSession.Colors) As GameSession.Rooms
            Return CType(session, GameSession).GetRoom(roomNumber, playerColor)
        End Function

        ''' <summary>
        ''' This makes the same session call as GetRoom above, but chooses the room by index through
        ''' the Integer overload.
        ''' </summary>
        Private Function GetRoomByIndex(ByVal session As Object, ByVal roomIndex As Integer, ByVal playerColor As GameSession.Colors) As GameSession.Rooms
            Return CType(session, GameSession).GetRoom(roomIndex, playerColor)
        End Function

        Private Function GetPlayerIndex(ByVal session As Object, ByVal playerColor As GameSession.Colors, ByVal isProbe As Boolean) As Integer
            Return CType(session, GameSession).GetPlayerIndex(playerColor, isProbe)
        End Function

        ''' <summary>
        ''' Every turn pass in ProcessTurn goes through this wrapper to NextTurn.
        ''' </summary>
        Private Sub AdvanceTurn(ByVal session As Object)
            CType(session, GameSession).NextTurn()
        End Sub
#End Region

#Region "Runtime calls"
        ''' <summary>
        ''' Returns the text that GetLocalizedString gives for the id, not the number itself. Every
        ''' comparison against it in ProcessTurn is therefore a text comparison.
        ''' </summary>
        Private Function ToBoxedInt(ByVal id As Integer) As Object
            Return GetLocalizedString(id)
        End Function

        ''' <summary>
        ''' CompareString returns 0 for equal text, a value below 0 when left sorts first, and a
        ''' value above 0 otherwise. With textCompare False the comparison is binary, so case
        ''' matters, and Nothing compares equal to an empty string.
        ''' </summary>
        Private Function CompareTextValues(ByVal left As Object, ByVal right As Object, ByVal textCompare As Boolean) As Integer
            Return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(CStr(left), CStr(right), textCompare)
        End Function

        ''' <summary>
        ''' String.Concat treats Nothing arguments as empty strings.
        ''' </summary>
        Private Function ConcatTwo(ByVal first As Object, ByVal second As Object) As String
            Return String.Concat(first, second)
        End Function

        Private Function ConcatThree(ByVal first As Object, ByVal second As Object, ByVal third As Object) As String
            Return String.Concat(first, second, third)
        End Function

        Private Function ConcatFourStrings(ByVal first As Object, ByVal second As Object, ByVal third As Object, ByVal fourth As Object) As String
            Return String.Concat(CStr(first), CStr(second), CStr(third), CStr(fourth))
        End Function

        Private Function ConcatArray(ByVal values As String()) As String
            Return String.Concat(values)
        End Function

        ''' <summary>
        ''' The late-bound &amp; on two Objects joins their text and returns the result as an
        ''' Object.
        ''' </summary>
        Private Function ConcatenateValues(ByVal first As Object, ByVal second As Object) As Object
            Return first & second
        End Function

        Private Function ToStringValue(ByVal value As Object) As String
            Return CStr(value)
        End Function

        ''' <summary>
        ''' CInt rounds halves to the even number, so 2.5 gives 2 and 3.5 gives 4.
        ''' </summary>
        Private Function ToIntValue(ByVal value As Object) As Integer
            Return CInt(value)
        End Function

        ''' <summary>
        ''' The late-bound + on two boxed Integers gives their Integer sum. For example, 1 and 3
        ''' give 4, the busy number for the second mode choice in ProcessTurn.
        ''' </summary>
        Private Function AddValues(ByVal first As Object, ByVal second As Object) As Object
            Return first + second
        End Function

        ''' <summary>
        ''' IIf is an ordinary function call, so both parts are evaluated before the condition picks
        ''' one.
        ''' </summary>
        Private Function SelectValue(ByVal condition As Boolean, ByVal truePart As Object, ByVal falsePart As Object) As Object
            Return IIf(condition, truePart, falsePart)
        End Function

        ''' <summary>
        ''' Len of Nothing is 0, so a buffer that was never set counts as empty.
        ''' </summary>
        Private Function GetTextLength(ByVal text As Object) As Integer
            Return Len(CStr(text))
        End Function

        Private Function ToLowerText(ByVal text As Object) As String
            Return LCase(CStr(text))
        End Function

        Private Function TrimText(ByVal text As Object) As String
            Return Trim(CStr(text))
        End Function

        ''' <summary>
        ''' A limit of -1 keeps every piece. The callers take element 0, which is the text before
        ''' the first delimiter.
        ''' </summary>
        Private Function SplitText(ByVal text As Object, ByVal delimiter As Object, ByVal limit As Integer, ByVal compare As CompareMethod) As String()
            Return Split(CStr(text), CStr(delimiter), limit, compare)
        End Function

        ''' <summary>
        ''' A start of 1 and a count of -1 replace every match across the whole text.
        ''' </summary>
        Private Function ReplaceText(ByVal text As Object, ByVal find As Object, ByVal replacement As Object, ByVal start As Integer, ByVal count As Integer, ByVal compare As CompareMethod) As String
            Return Replace(CStr(text), CStr(find), CStr(replacement), start, count, compare)
        End Function

        ''' <summary>
        ''' String.Replace compares ordinally and replaces every match. It throws ArgumentException
        ''' when find is empty.
        ''' </summary>
        Private Function ReplaceAllText(ByVal text As Object, ByVal find As Object, ByVal replacement As Object) As String
            Return CStr(text).Replace(CStr(find), CStr(replacement))
        End Function

        ''' <summary>
        ''' InStr returns the 1-based position of the first match and 0 when there is none, which is
        ''' why callers test for a result above 0.
        ''' </summary>
        Private Function FindTextIndex(ByVal text As Object, ByVal find As Object, ByVal compare As CompareMethod) As Integer
            Return InStr(CStr(text), CStr(find), compare)
        End Function

        ''' <summary>
        ''' Left returns the whole text when length is greater than the text's length.
        ''' </summary>
        Private Function GetLeftText(ByVal text As Object, ByVal length As Integer) As String
            Return Left(CStr(text), length)
        End Function

        Private Function GetRightText(ByVal text As Object, ByVal length As Integer) As String
            Return Right(CStr(text), length)
        End Function

        Private Function GetMidText(ByVal text As Object, ByVal start As Integer, ByVal length As Integer) As String
            Return Mid(CStr(text), start, length)
        End Function

        ''' <summary>
        ''' UBound takes a 1-based rank.
        ''' </summary>
        Private Function GetArrayUpperBound(ByVal values As Array, ByVal rank As Integer) As Integer
            Return UBound(values, rank)
        End Function

        ''' <summary>
        ''' CLng rounds halves to even, in the same way as CInt.
        ''' </summary>
        Private Function ParseLong(ByVal value As Object) As Long
            Return CLng(value)
        End Function

        Private Function ParseInteger(ByVal value As Object) As Integer
            Return CInt(value)
        End Function

        Private Function ParseDouble(ByVal value As Object) As Double
            Return CDbl(value)
        End Function

        ''' <summary>
        ''' Math.Round with no mode rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        ''' </summary>
        Private Function RoundValue(ByVal value As Double) As Double
            Return Math.Round(value)
        End Function

        ''' <summary>
        ''' Floor rounds toward negative infinity, so -1.5 gives -2.
        ''' </summary>
        Private Function FloorValue(ByVal value As Double) As Double
            Return Math.Floor(value)
        End Function

        ''' <summary>
        ''' Rnd returns a value from 0 up to, but not including, 1.
        ''' </summary>
        Private Function NextRandomValue() As Single
            Return Rnd()
        End Function

        ''' <summary>
        ''' Randomize with no argument seeds the generator from the system timer.
        ''' </summary>
        Private Sub RandomizeSeed()
            Randomize()
        End Sub

        Private Function GetExceptionMessage(ByVal ex As Exception) As String
            Return ex.Message
        End Function

        Private Function GetExceptionStackTrace(ByVal ex As Exception) As String
            Return ex.StackTrace
        End Function

        Private Sub WriteConsole(ByVal text As Object)
            Console.Write(text)
        End Sub

        Private Sub WriteConsoleLine(ByVal text As Object)
            Console.WriteLine(text)
        End Sub

        ''' <summary>
        ''' Blocks only the calling thread, for the given number of milliseconds.
        ''' </summary>
        Private Sub SleepThread(ByVal milliseconds As Integer)
            System.Threading.Thread.Sleep(milliseconds)
        End Sub

        ''' <summary>
        ''' End stops the process at once and runs no further Visual Basic code, so nothing after a
        ''' call to this method runs.
        ''' </summary>
        Private Sub EndApplication()
            End
        End Sub

        ''' <summary>
        ''' Encoding.ASCII replaces any character outside 0-127 with a question mark.
        ''' </summary>
        Private Function EncodeText(ByVal encoding As System.Text.Encoding, ByVal text As Object) As Byte()
            Return encoding.GetBytes(CStr(text))
        End Function

        Private Function GetAsciiEncoding() As System.Text.Encoding
            Return System.Text.Encoding.ASCII
        End Function

        Private Function GetPlayerName(ByVal text As Object) As String
            Return CStr(text)
        End Function

        ''' <summary>
        ''' Format with no style string gives the value's default text form.
        ''' </summary>
        Private Function FormatText(ByVal text As Object) As String
            Return Format(text)
        End Function

        Private Function FormatColorName(ByVal text As Object) As String
            Return Format(text)
        End Function
#End Region

    End Module
End Namespace
