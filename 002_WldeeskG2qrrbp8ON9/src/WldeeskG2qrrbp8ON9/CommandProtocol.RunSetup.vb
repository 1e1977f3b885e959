' Builds a game session from the four stored entries, skipping any entry whose text is not exactly
' two characters long. The timer is stopped first and restarted only after a session is created.
' If no entry qualifies, the phase returns to mode selection with a status message. Otherwise the
' session gets the shared difficulty and slack settings, its remaining time is announced and saved
' in _level, and the main menu turn runs.
Namespace WldeeskG2qrrbp8ON9
    Partial Module CommandProtocol
        ''' <summary>
        ''' _difficulty goes to the session constructor; _level holds the minutes remaining when the
        ''' session was created.
        ''' </summary>
        Dim _difficulty, _level As Integer
        Dim _slacktime As Boolean

        Public Sub RunSetup()
            Dim entries() As String
            StopTimer(ReadStoredValue())
            RandomizeSeed()
            ' Each accepted entry fills the last slot, then the array grows by one, so an empty
            ' slot is always left at the end.
            ReDim entries(0)
            entries(0) = ""
            If GetTextLength(_firstEntry) = 2 Then
                entries(UBound(entries)) = ToBoxedInt(24) & _firstEntry
                ReDim Preserve entries(UBound(entries) + 1)
            End If
            If GetTextLength(_secondEntry) = 2 Then
                entries(UBound(entries)) = ToBoxedInt(34) & _secondEntry
                ReDim Preserve entries(UBound(entries) + 1)
            End If
            If GetTextLength(_thirdEntry) = 2 Then
                entries(UBound(entries)) = ToBoxedInt(44) & _thirdEntry
                ReDim Preserve entries(UBound(entries) + 1)
            End If
            If GetTextLength(_fourthEntry) = 2 Then
                entries(UBound(entries)) = ToBoxedInt(54) & _fourthEntry
                ReDim Preserve entries(UBound(entries) + 1)
            End If
            ' Drops that empty end slot. For example, two accepted entries give UBound 2, which is
            ' trimmed to 1.
            If UBound(entries) <> 0 Then
                ReDim Preserve entries(UBound(entries) - 1)
            End If
            If UBound(entries) = 0 And entries(0) = "" Then
                _currentPhase = DelayedAction.SelectMode
                SendMessageWithRetry(GetStatusPrefix(1) & ToBoxedInt(6034), False, -1L, 100, 200)
                SendMessageWithRetry(ToBoxedInt(6178), False, -1L, 100, 200)
                Return
            End If
            ActiveSession = New OVEMU_Server.GameSession(entries, _difficulty, _slacktime)
            SendMessageWithRetry(DirectCast(ToBoxedInt(6222), String) & GetSessionReference() & DirectCast(ToBoxedInt(6256), String) & GetStatusText(TrimText(Split(FormatMinutes(CType(ActiveSession, OVEMU_Server.GameSession).GameEndTime - GetUnixTimestamp()), ToBoxedInt(478))(0))) & DirectCast(ToBoxedInt(6284), String), False, -1L, 100, 200)
            ' Parses the text before the first separator in the formatted remaining time, the same
            ' value announced above.
            _level = CInt(ParseLong(TrimText(Split(FormatMinutes(CType(ActiveSession, OVEMU_Server.GameSession).GameEndTime - GetUnixTimestamp()), ToBoxedInt(478))(0))))
            SendMessageWithRetry(GetStatusPrefix(0) & ToBoxedInt(1522), False, -1L, 100, 200)
            SleepThread(250)
            RunTurn(DelayedAction.MainMenu)
            StartTimer(ReadStoredValue())
        End Sub
    End Module
End Namespace
