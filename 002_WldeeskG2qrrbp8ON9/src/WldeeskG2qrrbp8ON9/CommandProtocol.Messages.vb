' Routes each incoming client message according to that client's stored row in _clientRows, which
' LookupRowName finds by the numeric id in the row's second field. A client whose row id is zero
' may only send text framed by marker tokens. The stripped text becomes its row, and the
' InvokeGameStatus result for ActiveSession is sent back. Other clients either extend pending
' accumulated text, capped at 25 characters, or have the message passed to ProcessTurn, unless it
' matches the token that closes the connection. Replies use the given Winsock when one is passed;
' otherwise only ids above 100000 are answered, through ReadStoredText with a framed message.
Namespace WldeeskG2qrrbp8ON9
Partial Module CommandProtocol
#Region "Messages"


    ''' <summary>
    ''' Untyped array of delimited row strings read by LookupRowName and by the handler. Each row is
    ''' split on the token from ToBoxedInt(1308): field 1 is the client id, and field 0 is the text
    ''' that continued input is appended to.
    ''' </summary>
    Dim _clientRows

    ''' <summary>
    ''' With socket left as Nothing, replies go out only for ids above 100000, so other ids passed
    ''' without a socket receive no reply.
    ''' </summary>
    Private Sub HandleClientMessage(ByVal message As Object, ByVal clientId As Object, Optional ByRef socket As Winsock_Orcas.Winsock = Nothing)
        Dim cleaned As String
        Dim rawText As String
        Dim chatText As String
        ' This zero-id branch also catches an unknown client whenever row 0, the fallback of
        ' LookupRowName, has a zero id.
        If ParseLong(SplitText(LookupRowName(ParseInteger(clientId)), ToBoxedInt(1308), -1, CompareMethod.Binary)(1)) = 0 Then
            If CompareTextValues(GetLeftText(ToLowerText(message), 1), ToBoxedInt(9052), False) = 0 Then
                ' A lone marker character stores just the ToBoxedInt(9070) token, putting the row
                ' into the pending state tested in the other branch.
                If GetTextLength(message) <= 1 Then
                    SetClientRow(ParseInteger(clientId), ToBoxedInt(9070))
                    Exit Sub
                End If
                ' Without the closing two-character token, the text stays pending: the
                ' ToBoxedInt(9070) token is prefixed to the message minus its first character, so
                ' a 5-character message keeps its last 4.
                If CompareTextValues(GetRightText(message, 2), ToBoxedInt(1522), False) <> 0 Then
                    rawText = message
                    SetClientRow(ParseInteger(clientId), ConcatTwo(ToBoxedInt(9070), GetRightText(rawText, GetTextLength(rawText) - 1)))
                    Exit Sub
                End If
                ' The closing token is removed everywhere, then each listed token. The same five
                ' removals recur below, so completed rows do not carry them.
                cleaned = ReplaceAllText(message, ToBoxedInt(1522), "")
                cleaned = ReplaceText(cleaned, ToBoxedInt(9058), "", 1, -1, CompareMethod.Binary)
                cleaned = ReplaceText(cleaned, ToBoxedInt(1516), "", 1, -1, CompareMethod.Binary)
                cleaned = ReplaceText(cleaned, ToBoxedInt(9064), "", 1, -1, CompareMethod.Binary)
                cleaned = ReplaceText(cleaned, ToBoxedInt(9070), "", 1, -1, CompareMethod.Binary)
                cleaned = ReplaceText(cleaned, ToBoxedInt(9076), "", 1, -1, CompareMethod.Binary)
                ' Dropping one character removes the leading character that matched
                ' ToBoxedInt(9052), provided no replacement removed it first.
                SetClientRow(ParseInteger(clientId), GetRightText(cleaned, GetTextLength(cleaned) - 1))
                ' Ids of 100000 and below get one console suffix and larger ids the other. The
                ' same split chooses the reply route below.
                If ParseLong(clientId) <= 100000 Then
                    WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9120)))
                Else
                    WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9082)))
                End If
                ' Without an active session the row is still updated, but nothing is sent.
                If ActiveSession Is Nothing Then
                    Exit Sub
                End If
                If socket IsNot Nothing Then
                    SendData(socket, EncodeText(GetAsciiEncoding(), ConcatTwo(InvokeGameStatus(ActiveSession), ToBoxedInt(1522))))
                ElseIf ParseLong(clientId) > 100000 Then
                    SendData(ReadStoredText(), ConcatArray(New String() {ToBoxedInt(9176), clientId, ToBoxedInt(9204), InvokeGameStatus(ActiveSession), ToBoxedInt(9236)}))
                End If
            Else
                If socket IsNot Nothing Then
                    SendData(socket, EncodeText(GetAsciiEncoding(), ToBoxedInt(9282)))
                ElseIf ParseLong(clientId) > 100000 Then
                    SendData(ReadStoredText(), ConcatThree(ToBoxedInt(9176), clientId, ToBoxedInt(9322)))
                End If
            End If
        Else
            ' A row starting with the pending marker means earlier input is still being collected,
            ' so the new message is appended to field 0.
            If CompareTextValues(GetLeftText(LookupRowName(ParseInteger(clientId)), 1), ToBoxedInt(9070), False) = 0 Then
                chatText = SplitText(LookupRowName(ParseInteger(clientId)), ToBoxedInt(1308), -1, CompareMethod.Binary)(0)
                chatText = ConcatTwo(chatText, message)
                ' Length is checked before stripping, but the cut happens after it. For example,
                ' 30 accumulated characters with 2 removed by the replacements leave 28, and the
                ' first 25 are stored.
                If GetTextLength(chatText) > 25 Then
                    chatText = ReplaceText(chatText, ToBoxedInt(9058), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(1516), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9064), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9070), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9076), "", 1, -1, CompareMethod.Binary)
                    SetClientRow(ParseInteger(clientId), GetLeftText(chatText, 25))
                    If ParseLong(clientId) <= 100000 Then
                        WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9120)))
                    Else
                        WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9082)))
                    End If
                ElseIf FindTextIndex(chatText, ToBoxedInt(1522), CompareMethod.Binary) > 0 Then
                    chatText = GetLeftText(chatText, FindTextIndex(chatText, ToBoxedInt(1522), CompareMethod.Binary) - 1)
                    chatText = ReplaceText(chatText, ToBoxedInt(9058), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(1516), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9064), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9070), "", 1, -1, CompareMethod.Binary)
                    chatText = ReplaceText(chatText, ToBoxedInt(9076), "", 1, -1, CompareMethod.Binary)
                    SetClientRow(ParseInteger(clientId), chatText)
                    If ParseLong(clientId) <= 100000 Then
                        WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9120)))
                    Else
                        WriteConsoleLine(ConcatTwo(LookupRowName(ParseInteger(clientId)), ToBoxedInt(9082)))
                    End If
                Else
                    ' Neither the limit nor the closing token was reached, so the longer text is
                    ' stored and more input is awaited.
                    SetClientRow(ParseInteger(clientId), chatText)
                End If
                ' The reply is sent only once the stored row no longer starts with the pending
                ' marker.
                If CompareTextValues(GetLeftText(LookupRowName(ParseInteger(clientId)), 1), ToBoxedInt(9070), False) = 0 Then
                    Exit Sub
                End If
                If ActiveSession Is Nothing Then
                    Exit Sub
                End If
                If socket IsNot Nothing Then
                    SendData(socket, EncodeText(GetAsciiEncoding(), ConcatTwo(InvokeGameStatus(ActiveSession), ToBoxedInt(1522))))
                ElseIf ParseLong(clientId) > 100000 Then
                    SendData(ReadStoredText(), ConcatArray(New String() {ToBoxedInt(9176), clientId, ToBoxedInt(9204), InvokeGameStatus(ActiveSession), ToBoxedInt(9236)}))
                End If
            ElseIf CompareTextValues(ToLowerText(message), ToBoxedInt(1602), False) <> 0 Then
                ProcessTurn(message, ParseLong(clientId), False)
            ElseIf socket IsNot Nothing Then
                ' The reply is sent before the socket is closed.
                SendData(socket, ToBoxedInt(9428))
                CloseWinsock(socket)
            ElseIf ParseLong(clientId) > 100000 Then
                SendData(ReadStoredText(), ConcatThree(ToBoxedInt(9176), clientId, ToBoxedInt(9466)))
            End If
        End If
    End Sub

    Private Function LookupRowName(ByVal id As Integer) As String
        Dim rowText As String
        Dim upperBound As Integer
        Dim found As Boolean = False
        ' Scans dimension 1 from index 0 and returns the first row whose field 1 equals id. Every
        ' row must contain the separator, because field 1 is read from each row scanned.
        upperBound = GetArrayUpperBound(_clientRows, 1)
        For index As Integer = 0 To upperBound
            If ParseLong(SplitText(_clientRows(index), ToBoxedInt(1308), -1, CompareMethod.Binary)(1)) = id Then
                rowText = _clientRows(index)
                found = True
                Exit For
            End If
        Next
        ' An unmatched id falls back to row 0 rather than Nothing, so callers always receive a row
        ' string.
        If Not found Then
            rowText = _clientRows(0)
        End If
        Return rowText
    End Function
    Private Function DecodeTwoDigits(ByVal text) As Integer
        ' Reads the first two characters as digits and weights the first by 3: "12" gives 1*3 + 2
        ' = 5, and "21" gives 7.
        Return CInt(CLng(RoundValue(ParseDouble(GetMidText(text, 1, 1)) * 3.0)) + ParseLong(GetMidText(text, 2, 1)))
    End Function
#End Region

End Module
End Namespace
