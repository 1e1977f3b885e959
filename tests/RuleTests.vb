''' <summary>
''' The rules the jobs rest on: VbHelpers, the player rows, the two-digit target and the parts of
''' GameSession that need no room layout.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub FormatMinutes_RoundsUpToWholeMinutes()
        ' Input is in seconds and is rounded up, so 61 seconds is one second past a whole minute
        ' and becomes 2. That count also takes the Text(776) suffix, which 60 seconds (exactly 1)
        ' does not.
        Assert.Equal("2" & Text(758) & Text(776), FormatMinutes(61))
        Assert.Equal("1" & Text(758), FormatMinutes(60))
        ' Zero seconds gives a single text of its own rather than "0" followed by a unit.
        Assert.Equal(Text(782), FormatMinutes(0))
    End Sub

    <Fact>
    Public Sub FormatDuration_LeavesOutEmptyUnits()
        ' 3700 seconds splits as 3600 + 60 + 40, giving 1, 1 and 40 of the three units joined by
        ' Text(844). Only the count of 40 takes the Text(776) suffix.
        Assert.Equal("1" & Text(852) & Text(844) & "1" & Text(758) & Text(844) & "40" & Text(826) & Text(776), FormatDuration(3700))
        ' 172800 is 2 × 86400 with nothing left over. The three smaller units are zero and
        ' dropped, so no Text(844) separator appears.
        Assert.Equal("2" & Text(866) & Text(776), FormatDuration(172800))
        ' With every unit empty, the whole result is one text instead of an empty string.
        Assert.Equal(Text(804), FormatDuration(0))
    End Sub

    <Fact>
    Public Sub GetUnixTimestamp_IsTheSameInEveryTimeZone()
        ' The old value is kept so the Finally block can put it back for later tests, which run
        ' one at a time in this assembly.
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        ' TimeZoneInfo caches the local zone, so without clearing it the changed TZ would not be
        ' seen and the test would prove nothing.
        TimeZoneInfo.ClearCachedData()
        Try
            ' Allows ±2 seconds for the clock to tick between the two calls. A result built from
            ' Tokyo local time would be about nine hours off.
            Assert.InRange(GetUnixTimestamp() - DateTimeOffset.UtcNow.ToUnixTimeSeconds(), -2, 2)
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            ' Cleared again so the restored zone is the one other tests see.
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub RemoveAtAndTrimFront_ShrinkTheArray()
        Dim items As Integer() = {1, 2, 3, 4, 5}
        ' The same variable is checked afterwards, so RemoveAt hands back a shorter array through
        ' it. Removing index 1 drops the value 2.
        RemoveAt(items, 1)
        Assert.Equal(New Integer() {1, 3, 4, 5}, items)
        ' Dropping the first two of {1, 3, 4, 5} leaves {4, 5}.
        TrimFront(items, 2)
        Assert.Equal(New Integer() {4, 5}, items)
        Dim one As Integer() = {7}
        ' Removing the only element must leave an empty array; Assert.Empty would throw on
        ' Nothing.
        RemoveAt(one, 0)
        Assert.Empty(one)
    End Sub

    <Fact>
    Public Sub CreateRandomInt_Small_ReturnsBothBounds()
        Dim seen As New HashSet(Of Integer)
        For draw As Integer = 1 To 200
            ' The larger bound is passed first, and both 2 and 3 must turn up within 200 draws.
            seen.Add(CreateRandomInt_Small(3, 2))
        Next
        Assert.Equal(New Integer() {2, 3}, seen.OrderBy(Function(value) value).ToArray())
        ' Equal bounds at Integer.MaxValue must return that value without overflowing on the way.
        Assert.Equal(Integer.MaxValue, CreateRandomInt_Small(Integer.MaxValue, Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub ReplaceBetween_KeepsTheTextBeforeTheTag()
        ' The text after the closing tag, here "me" & Text(884) & a line break, also ends the
        ' first line. The stand-in's tags are wider than the code counts, so only the text
        ' before the tag is checked.
        Dim first As String = Text(878) & "theme" & Text(884) & "dark" & Text(890) & "theme" & Text(884) & vbLf
        Dim name As String = Text(878) & "playername" & Text(884) & "Alice" & Text(890) & "playername" & Text(884) & vbLf
        ' Only the playername entry is targeted; the theme entry on the first line must come
        ' through unchanged.
        Dim result As String = ReplaceBetween(first & name, "playername", "Bob")
        Assert.StartsWith(first, result)
        Assert.Contains("Bob", result)
    End Sub

    <Fact>
    Public Sub LookupRowName_FallsBackToRowZero()
        ' Starts from the single row-zero list that ResetServer also sets up.
        SetPrivate(Nothing, "_clientRows", New String() {Text(1308) & "0"})
        CallProtocol("SetClientRow", 5, "Alice")
        CallProtocol("SetClientRow", 5, "Bob")
        ' A row is stored as the name, then Text(1308), then the id.
        Assert.Equal("Bob" & Text(1308) & "5", CallProtocol("LookupRowName", 5))
        ' Id 9 has no row, so the row-zero entry comes back.
        Assert.Equal(Text(1308) & "0", CallProtocol("LookupRowName", 9))
        Assert.Equal(2, CType(GetPrivate(Nothing, "_clientRows"), String()).Length)
    End Sub

    <Fact>
    Public Sub DecodeTwoDigits_ReadsFirstDigitTimesThree()
        ' "21" reads as 2 × 3 + 1 = 7.
        Assert.Equal(7, CallProtocol("DecodeTwoDigits", "21"))
        Assert.Equal(0, CallProtocol("DecodeTwoDigits", "00"))
    End Sub

    <Fact>
    Public Sub GetRoomIndex_ReadsBaseThree()
        Dim session As GameSession = HandMadeSession(GameSession.Colors.Red)
        ' "212" reads as 2 × 9 + 1 × 3 + 2 = 23, the last index of the 24-room layouts that
        ' HandMadeSession builds.
        Assert.Equal(23, session.GetRoomIndex("212"))
        Assert.Equal(0, session.GetRoomIndex("000"))
        ' "012" reads as 0 + 1 × 3 + 2 = 5.
        Assert.Equal(5, session.GetRoomIndex("012"))
    End Sub

    <Fact>
    Public Sub NextTurn_SkipsProbesUntilFoundAndWraps()
        ' Two colours give four slots: 0 red agent, 1 red probe, 2 green agent, 3 green probe.
        Dim session As GameSession = HandMadeSession(GameSession.Colors.Red, GameSession.Colors.Green)
        session.WhosTurn = 2
        ' From slot 2, slot 3 is an unfound probe and is skipped, so the turn wraps to 0.
        session.NextTurn()
        Assert.Equal(0, session.WhosTurn)
        session.Players(0).ProbeFound = True
        ' Once slot 1's probe is found, it gets its own turn.
        session.NextTurn()
        Assert.Equal(1, session.WhosTurn)
        session.NextTurn()
        Assert.Equal(2, session.WhosTurn)
    End Sub

    <Fact>
    Public Sub GetPlayerIndex_HidesUnfoundProbesAndAbsentColours()
        Dim session As GameSession = HandMadeSession(GameSession.Colors.Red, GameSession.Colors.Green)
        ' The green agent is slot 2.
        Assert.Equal(2, session.GetPlayerIndex(GameSession.Colors.Green, False))
        ' The green probe in slot 3 is not yet found, so asking for it gives -1.
        Assert.Equal(-1, session.GetPlayerIndex(GameSession.Colors.Green, True))
        Assert.Equal(-1, session.GetPlayerIndex(GameSession.Colors.Blue, False))
        session.Players(2).ProbeFound = True
        ' After finding, the green probe resolves to slot 3.
        Assert.Equal(3, session.GetPlayerIndex(GameSession.Colors.Green, True))
    End Sub
End Class
