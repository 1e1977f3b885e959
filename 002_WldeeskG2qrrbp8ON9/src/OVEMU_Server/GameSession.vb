' Holds the state of one game session: the players and their probes, four colour-specific room
' layouts, the virus location, sector shutdowns and whose turn it is. The constructor does all the
' setup. It derives the end time from difficulty, player count and slack time, then builds two
' Players slots per entry and inserts 24 rooms. It then shuffles and marks rooms positive in five
' passes, keeping the first four as the Green, Red, Blue and Yellow layouts. Each pass ends with
' SortRoomsByNumber, so one index names the same room in every layout and the virus sits at that
' index in all four. Callers then drive play through NextTurn, GetRoom, GetRoomCode,
' CountAvailableRooms and VirusJump, and text for names, rooms and messages is fetched by index
' through LookupText.
Imports Helpers

Namespace OVEMU_Server
Public Class GameSession
    ''' <summary>
    ''' One layout per player colour, each in room-number order; GetRoom picks among them by the
    ''' colour asked for, so each colour sees its own set of positive rooms.
    ''' </summary>
    Private RoomsRed() As Rooms
    Private RoomsYellow() As Rooms
    Private RoomsGreen() As Rooms
    Private RoomsBlue() As Rooms
    ''' <summary>
    ''' Working array for InsertRooms and the shuffle passes; after construction it keeps the fifth
    ''' pass, which VirusJump reads only for Sector, a value that follows the room number and so
    ''' matches every layout at the same index.
    ''' </summary>
    Private RoomsCombined() As Rooms
    ''' <summary>
    ''' Filled with four LookupText values and shuffled once by RandomizeSecretCodes; VirusCode
    ''' returns whichever lands first.
    ''' </summary>
    Private YellowCards() As String
    ''' <summary>
    ''' Two slots per entry: the even slot is the player and the following odd slot is its probe,
    ''' with the same Color and SecretCode. NextTurn, GetRoomCode and GetPlayerIndex rely on a probe
    ''' sitting directly after its owner.
    ''' </summary>
    Public Players() As PlayerData
    ''' <summary>
    ''' Index into Players, not a player count; the constructor always leaves it on an even (player)
    ''' slot.
    ''' </summary>
    Public WhosTurn As Integer
    Enum Colors
        Red
        Yellow
        Green
        Blue
    End Enum
    Public GameStartTime As Long
    Public GameEndTime As Long
    ''' <summary>
    ''' Index of the virus room, identical in all four layouts; set by the constructor and moved by
    ''' VirusJump.
    ''' </summary>
    Public VirusRoom As Integer
    Public JumpyVirus As Boolean
    ''' <summary>
    ''' Shutdown flags exclude a sector's rooms from CountAvailableRooms and from VirusJump's choice
    ''' of a new room.
    ''' </summary>
    Public RedSectorShutdown As Boolean
    Public YellowSectorShutdown As Boolean
    Public GreenSectorShutdown As Boolean
    Public BlueSectorShutdown As Boolean
    Public Structure PlayerData
        Dim Color As Colors
        Dim IsProbe As Boolean
        Dim ProbeFound As Boolean
        Dim HasRedCard As Boolean
        Dim HasBlueCard As Boolean
        Dim HasYellowCard As Boolean
        Dim HasDecoder As Boolean
        Dim HasNegatron As Boolean
        Dim HasDisruptor As Boolean
        ''' <summary>
        ''' Taken from the last two characters of the entry; GetRoomCode splits it into its first
        ''' and second character.
        ''' </summary>
        Dim SecretCode As String
        Dim FoundVirus As Boolean
        ''' <summary>
        ''' Used by GetRoomCode as an index into the owner's layout; the constructor starts it at
        ''' 25, outside the 0 to 23 room range.
        ''' </summary>
        Dim LastCheckedRoom As Integer
    End Structure
    Public Structure Rooms
        ''' <summary>
        ''' Set from InsertRooms' third argument; it decides which rooms the positive-marking passes
        ''' count together.
        ''' </summary>
        Dim Color As Colors
        Dim Number As String
        ''' <summary>
        ''' Set from InsertRooms' fourth argument; the shutdown flags are checked against this
        ''' value.
        ''' </summary>
        Dim Sector As Colors
        Dim IsPositive As Boolean
        Dim HasVirus As Boolean
    End Structure

    ''' <summary>
    ''' Difficulty values above 2 are shifted down by three, so 4 behaves like 1. Values that are
    ''' still unmatched, or more than four entries, leave GameEndTime at zero.
    ''' </summary>
    Public Sub New(ByVal PlayerList() As String, ByVal Difficulty As Integer, ByVal Slacktime As Boolean)
        Dim Count As Integer
        Dim CountHowManyInRed As Integer
        Dim CountHowManyInBlue As Integer
        Dim CountHowManyInYellow As Integer
        Dim CountIndex As Integer
        Dim ShuffleCount As Integer
        Dim RoomIndex As Integer
        RoomsCombined = New Rooms(23) {}
        YellowCards = New String() {LookupText(0), LookupText(6), LookupText(12), LookupText(18)}
        JumpyVirus = False
        ' Seeds VB's Rnd generator with the timestamp plus the seconds since midnight.
        Randomize(VbHelpers.GetUnixTimestamp() + Timer)
        GameStartTime = VbHelpers.GetUnixTimestamp()
        If Difficulty > 2 Then Difficulty = Difficulty - 3
        Select Case Difficulty
            Case 0
                ' UBound 0 to 3 means one to four entries. Example: difficulty 1 with three
                ' entries (UBound 2) and Slacktime set gives 60 * (20 + 5) = 1500 seconds after
                ' now.
                Select Case UBound(PlayerList)
                    Case 0
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (20 + IIf(Slacktime = True, 5, 0))))
                    Case 1
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (25 + IIf(Slacktime = True, 5, 0))))
                    Case 2
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (30 + IIf(Slacktime = True, 5, 0))))
                    Case 3
                        ' This case ignores Slacktime and is always 35 minutes.
                        GameEndTime = VbHelpers.GetUnixTimestamp() + (35 * 60)
                End Select
            Case 1
                Select Case UBound(PlayerList)
                    Case 0
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (15 + IIf(Slacktime = True, 5, 0))))
                    Case 1
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (15 + IIf(Slacktime = True, 5, 0))))
                    Case 2
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (20 + IIf(Slacktime = True, 5, 0))))
                    Case 3
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (25 + IIf(Slacktime = True, 5, 0))))
                End Select
            Case 2
                Select Case UBound(PlayerList)
                    Case 0
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (10 + IIf(Slacktime = True, 5, 0))))
                    Case 1
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (10 + IIf(Slacktime = True, 5, 0))))
                    Case 2
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (15 + IIf(Slacktime = True, 5, 0))))
                    Case 3
                        GameEndTime = CLng(VbHelpers.GetUnixTimestamp() + (60 * (15 + IIf(Slacktime = True, 5, 0))))
                End Select
        End Select
        RedSectorShutdown = False
        YellowSectorShutdown = False
        GreenSectorShutdown = False
        BlueSectorShutdown = False
        ' Example: three entries give upper bound 3 * 2 - 1 = 5, so six slots, with players at 0,
        ' 2 and 4 and probes at 1, 3 and 5.
        Players = New PlayerData(((PlayerList.Count * 2) - 1)) {}
        CountIndex = 0
        For Count = 0 To UBound(Players) Step 2
            ' Entries are matched on their first three characters in lower case. An entry that
            ' matches none of the four keeps the default Colors.Red, and its odd slot is not
            ' marked as a probe.
            Select Case Left(PlayerList(CountIndex).ToLower, 3)
                Case LookupText(24)
                    Players(Count).Color = Colors.Red
                    Players(Count + 1).Color = Colors.Red
                    Players(Count + 1).IsProbe = True
                Case LookupText(34)
                    Players(Count).Color = Colors.Yellow
                    Players(Count + 1).Color = Colors.Yellow
                    Players(Count + 1).IsProbe = True
                Case LookupText(44)
                    Players(Count).Color = Colors.Green
                    Players(Count + 1).Color = Colors.Green
                    Players(Count + 1).IsProbe = True
                Case LookupText(54)
                    Players(Count).Color = Colors.Blue
                    Players(Count + 1).Color = Colors.Blue
                    Players(Count + 1).IsProbe = True
            End Select
            Players(Count).SecretCode = Right(PlayerList(CountIndex), 2)
            Players(Count + 1).SecretCode = Right(PlayerList(CountIndex), 2)
            Players(Count).LastCheckedRoom = 25
            Players(Count + 1).LastCheckedRoom = 25
            CountIndex = CountIndex + 1
        Next
        ' Argument three becomes Color and argument four becomes Sector, so room 0 is a
        ' green-Color room in the Red sector. Each sector gets six rooms. Red, Yellow and Blue
        ' Color each get four rooms, and Green gets the other twelve.
        InsertRooms(0, LookupText(64), Colors.Green, Colors.Red)
        InsertRooms(1, LookupText(74), Colors.Blue, Colors.Red)
        InsertRooms(2, LookupText(84), Colors.Blue, Colors.Red)
        InsertRooms(3, LookupText(94), Colors.Green, Colors.Red)
        InsertRooms(4, LookupText(104), Colors.Yellow, Colors.Red)
        InsertRooms(5, LookupText(114), Colors.Green, Colors.Red)
        InsertRooms(6, LookupText(124), Colors.Green, Colors.Blue)
        InsertRooms(7, LookupText(134), Colors.Red, Colors.Blue)
        InsertRooms(8, LookupText(144), Colors.Yellow, Colors.Blue)
        InsertRooms(9, LookupText(154), Colors.Green, Colors.Blue)
        InsertRooms(10, LookupText(164), Colors.Red, Colors.Blue)
        InsertRooms(11, LookupText(174), Colors.Green, Colors.Blue)
        InsertRooms(12, LookupText(184), Colors.Green, Colors.Green)
        InsertRooms(13, LookupText(194), Colors.Blue, Colors.Green)
        InsertRooms(14, LookupText(204), Colors.Yellow, Colors.Green)
        InsertRooms(15, LookupText(214), Colors.Green, Colors.Green)
        InsertRooms(16, LookupText(224), Colors.Yellow, Colors.Green)
        InsertRooms(17, LookupText(234), Colors.Green, Colors.Green)
        InsertRooms(18, LookupText(244), Colors.Green, Colors.Yellow)
        InsertRooms(19, LookupText(254), Colors.Red, Colors.Yellow)
        InsertRooms(20, LookupText(264), Colors.Blue, Colors.Yellow)
        InsertRooms(21, LookupText(274), Colors.Green, Colors.Yellow)
        InsertRooms(22, LookupText(284), Colors.Red, Colors.Yellow)
        InsertRooms(23, LookupText(294), Colors.Green, Colors.Yellow)
        CountHowManyInBlue = 0
        CountHowManyInRed = 0
        CountHowManyInYellow = 0
        RoomsBlue = New Rooms(23) {}
        RoomsRed = New Rooms(23) {}
        RoomsGreen = New Rooms(23) {}
        RoomsYellow = New Rooms(23) {}
        ' Five passes each produce a fresh random layout. Passes 0 to 3 are kept, and pass 4 stays
        ' in RoomsCombined.
        For ShuffleCount = 0 To 4
            ShuffleRooms(RoomsCombined)
            For RoomIndex = 0 To 23
                ' Within a pass, the first three rooms of each non-green Color met in shuffled
                ' order are positive and the fourth is negative, so which three depends on the
                ' shuffle.
                Select Case RoomsCombined(RoomIndex).Color
                    Case Colors.Red
                        CountHowManyInRed = CountHowManyInRed + 1
                        If CountHowManyInRed > 3 Then
                            RoomsCombined(RoomIndex).IsPositive = False
                        Else
                            RoomsCombined(RoomIndex).IsPositive = True
                        End If
                    Case Colors.Yellow
                        CountHowManyInYellow = CountHowManyInYellow + 1
                        If CountHowManyInYellow > 3 Then
                            RoomsCombined(RoomIndex).IsPositive = False
                        Else
                            RoomsCombined(RoomIndex).IsPositive = True
                        End If
                    ' The twelve green-Color rooms all start positive. The four Selects after
                    ' SortRoomsByNumber each turn one of them negative per sector.
                    Case Colors.Green
                        RoomsCombined(RoomIndex).IsPositive = True
                    Case Colors.Blue
                        CountHowManyInBlue = CountHowManyInBlue + 1
                        If CountHowManyInBlue > 3 Then
                            RoomsCombined(RoomIndex).IsPositive = False
                        Else
                            RoomsCombined(RoomIndex).IsPositive = True
                        End If
                End Select
            Next
            ' Sorting must come before the four Selects below, which find rooms through
            ' GetRoomIndex of their numbers. It is also what lets one VirusRoom index serve every
            ' layout.
            SortRoomsByNumber(RoomsCombined)
            ' Each Select targets the three green-Color rooms of one sector, in the order Red,
            ' Yellow, Green, Blue.
            Select Case VbHelpers.RandomBetween(0, 3)
                Case 0
                    RoomsCombined(GetRoomIndex(LookupText(64))).IsPositive = False
                Case 1
                    RoomsCombined(GetRoomIndex(LookupText(94))).IsPositive = False
                Case 2
                    RoomsCombined(GetRoomIndex(LookupText(114))).IsPositive = False
            End Select
            Select Case VbHelpers.RandomBetween(0, 3)
                Case 0
                    RoomsCombined(GetRoomIndex(LookupText(244))).IsPositive = False
                Case 1
                    RoomsCombined(GetRoomIndex(LookupText(274))).IsPositive = False
                Case 2
                    RoomsCombined(GetRoomIndex(LookupText(294))).IsPositive = False
            End Select
            Select Case VbHelpers.RandomBetween(0, 3)
                Case 0
                    RoomsCombined(GetRoomIndex(LookupText(184))).IsPositive = False
                Case 1
                    RoomsCombined(GetRoomIndex(LookupText(214))).IsPositive = False
                Case 2
                    RoomsCombined(GetRoomIndex(LookupText(234))).IsPositive = False
            End Select
            Select Case VbHelpers.RandomBetween(0, 3)
                Case 0
                    RoomsCombined(GetRoomIndex(LookupText(124))).IsPositive = False
                Case 1
                    RoomsCombined(GetRoomIndex(LookupText(154))).IsPositive = False
                Case 2
                    RoomsCombined(GetRoomIndex(LookupText(174))).IsPositive = False
            End Select
            ' Rooms is a Structure, so CopyTo copies the values, and later passes that overwrite
            ' RoomsCombined leave the saved layouts unchanged.
            Select Case ShuffleCount
                Case 0
                    RoomsCombined.CopyTo(RoomsGreen, 0)
                Case 1
                    RoomsCombined.CopyTo(RoomsRed, 0)
                Case 2
                    RoomsCombined.CopyTo(RoomsBlue, 0)
                Case 3
                    RoomsCombined.CopyTo(RoomsYellow, 0)
            End Select
            ' The counters are reset so the next pass again marks three rooms of each non-green
            ' Color positive.
            CountHowManyInBlue = 0
            CountHowManyInRed = 0
            CountHowManyInYellow = 0
        Next
        ' The same index is marked in all four layouts. This is only valid because
        ' SortRoomsByNumber keeps every layout in room-number order.
        VirusRoom = VbHelpers.RandomBetween(0, 24)
        ' The virus flag is set only after all layouts are saved, so no later pass can carry or
        ' lose it.
        RoomsYellow(VirusRoom).HasVirus = True
        RoomsBlue(VirusRoom).HasVirus = True
        RoomsGreen(VirusRoom).HasVirus = True
        RoomsRed(VirusRoom).HasVirus = True
        ' Shuffles YellowCards in place, which decides the value VirusCode returns.
        RandomizeSecretCodes(YellowCards)
        WhosTurn = VbHelpers.RandomBetween(0, Players.Count)
        ' An odd index is moved down one so the first turn goes to a player, never a probe; for
        ' example, 5 becomes 4.
        If (WhosTurn + 1) Mod 2 = 0 Then WhosTurn = WhosTurn - 1
    End Sub
    Private Sub InsertRooms(ByVal RoomIndex As Integer, ByVal RoomNumber As String, ByVal SectorColor As Colors, ByVal RoomColor As Colors)
        RoomsCombined(RoomIndex).Color = SectorColor
        RoomsCombined(RoomIndex).Number = RoomNumber
        RoomsCombined(RoomIndex).Sector = RoomColor
    End Sub
    ''' <summary>
    ''' Swaps each position with a randomly chosen one, in place through the ByRef array.
    ''' </summary>
    Private Sub ShuffleRooms(ByRef Rooms() As GameSession.Rooms)
        Dim i As Integer
        Dim RandomIndex As Integer
        Dim Backup
        For i = 0 To Rooms.Length - 1
            RandomIndex = VbHelpers.RandomBetween(0, Rooms.Length)
            Backup = Rooms(i)
            Rooms(i) = Rooms(RandomIndex)
            Rooms(RandomIndex) = Backup
        Next
    End Sub
    ''' <summary>
    ''' Puts every room back at the index GetRoomIndex gives for its Number, so the array returns to
    ''' room-number order after ShuffleRooms. The only effect of shuffling is which rooms got
    ''' IsPositive. This depends on every room number mapping to a distinct index from 0 to 23; two
    ''' numbers that collide would overwrite one another here.
    ''' </summary>
    Private Sub SortRoomsByNumber(ByRef Rooms() As GameSession.Rooms)
        ' Works from a copy because writing into Rooms while reading it would overwrite rooms not
        ' yet moved.
        Dim SortedRooms() As GameSession.Rooms = New GameSession.Rooms(23) {}
        Dim NewRoom As Integer
        Rooms.CopyTo(SortedRooms, 0)
        For NewRoom = 0 To 23
            Rooms(GetRoomIndex(SortedRooms(NewRoom).Number)) = SortedRooms(NewRoom)
        Next
    End Sub
    ''' <summary>
    ''' Same swap-each-position shuffle as ShuffleRooms, applied to strings.
    ''' </summary>
    Private Sub RandomizeSecretCodes(ByRef Lines() As String)
        Dim i As Integer
        Dim RandomIndex As Integer
        Dim Backup
        For i = 0 To Lines.Length - 1
            RandomIndex = VbHelpers.RandomBetween(0, Lines.Length)
            Backup = Lines(i)
            Lines(i) = Lines(RandomIndex)
            Lines(RandomIndex) = Backup
        Next
    End Sub
    Public Function GetRoomIndex(ByVal Roomnumber As String) As Integer
        ' Reads the three characters as base-3 digits: first times 9, plus second times 3, plus
        ' third. For example, "210" gives 18 + 3 + 0 = 21. Digits 0 to 2 give 0 to 26, and a
        ' non-digit character makes the conversion throw.
        Return CInt(CLng(CDbl(Mid(Roomnumber, 1, 1)) * 9) + CLng(CDbl(Mid(Roomnumber, 2, 1)) * 3) + CLng(Mid(Roomnumber, 3, 1)))
    End Function
    ''' <summary>
    ''' Default property: -1 means the player whose turn it is, and any other value is used directly
    ''' as a Players index. A probe slot gets an extra LookupText suffix.
    ''' </summary>
    Default Public ReadOnly Property GetPlayerTurn(IndexOverride As Integer) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then PlayerIndex = WhosTurn Else PlayerIndex = IndexOverride
            Select Case Players(PlayerIndex).Color
                Case Colors.Yellow
                    Return LookupText(356) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(314), "")
                Case Colors.Red
                    Return LookupText(304) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(314), "")
                Case Colors.Green
                    Return LookupText(330) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(314), "")
                Case Colors.Blue
                    Return LookupText(344) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(314), "")
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Same selection as the default property, with a different set of LookupText entries for each
    ''' colour and for the probe suffix.
    ''' </summary>
    Public ReadOnly Property GetPlayerTurnSML(Optional IndexOverride As Integer = -1) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then PlayerIndex = WhosTurn Else PlayerIndex = IndexOverride
            Select Case Players(PlayerIndex).Color
                Case Colors.Red : Return LookupText(372) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(382), "")
                Case Colors.Yellow : Return LookupText(436) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(382), "")
                Case Colors.Green : Return LookupText(410) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(382), "")
                Case Colors.Blue : Return LookupText(424) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(382), "")
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Shares the colour texts with GetPlayerTurnSML but uses a different probe suffix.
    ''' </summary>
    Public ReadOnly Property GetPlayerTurnSML_BSAT(Optional IndexOverride As Integer = -1) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then PlayerIndex = WhosTurn Else PlayerIndex = IndexOverride
            Select Case Players(PlayerIndex).Color
                Case Colors.Yellow : Return LookupText(436) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(452), "")
                Case Colors.Red : Return LookupText(372) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(452), "")
                Case Colors.Green : Return LookupText(410) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(452), "")
                Case Colors.Blue : Return LookupText(424) & IIf(Players(PlayerIndex).IsProbe = True, LookupText(452), "")
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Returns the first slot matching both colour and probe flag, or -1 if none matches. A probe
    ''' slot also gives -1 until the player slot just before it has ProbeFound set.
    ''' </summary>
    Public ReadOnly Property GetPlayerIndex(ByVal PlayerColor As Colors, ByVal IsProbe As Boolean) As Integer
        Get
            Dim MaxPlayers As Integer
            MaxPlayers = UBound(Players)
            Dim CountAll As Integer
            For CountAll = 0 To MaxPlayers
                If Players(CountAll).Color = PlayerColor And Players(CountAll).IsProbe = IsProbe Then
                    If Players(CountAll).IsProbe = True Then
                        If IsProbe = True And Players(CountAll - 1).ProbeFound = False Then Return -1
                    End If
                    Return CountAll
                End If
            Next
            Return -1
        End Get
    End Property
    Public ReadOnly Property GetRoom(ByVal Roomnumber As String, ByVal PlayerColor As Colors) As Rooms
        Get
            ' Converts the number to an index, so both overloads read the same position in the
            ' chosen colour's layout.
            Return GetRoom(GetRoomIndex(Roomnumber), PlayerColor)
        End Get
    End Property
    Public ReadOnly Property GetRoom(ByVal RoomIndex As Integer, ByVal PlayerColor As Colors) As Rooms
        Get
            ' Each colour reads its own layout; the positive rooms differ between colours while
            ' the virus index is shared.
            Select Case PlayerColor
                Case Colors.Red
                    Return RoomsRed(RoomIndex)
                Case Colors.Yellow
                    Return RoomsYellow(RoomIndex)
                Case Colors.Green
                    Return RoomsGreen(RoomIndex)
                Case Colors.Blue
                    Return RoomsBlue(RoomIndex)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Advances one slot and wraps past the last slot to 0. A probe whose owner has not set
    ''' ProbeFound is skipped by one more step. Example with four slots: from 2, slot 3 is a probe,
    ''' so if Players(2).ProbeFound is False the turn wraps to 0.
    ''' </summary>
    Public Sub NextTurn()
        WhosTurn = WhosTurn + 1
        If WhosTurn > UBound(Players) Then WhosTurn = 0
        If Players(WhosTurn).IsProbe = True Then
            If Players(WhosTurn - 1).ProbeFound = False Then
                WhosTurn = WhosTurn + 1
                If WhosTurn > UBound(Players) Then WhosTurn = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' A probe acts for its owner. If the owner's last checked room holds the virus, this records
    ''' FoundVirus and returns the owner's own code. Otherwise it returns a random digit pair that
    ''' never equals that code.
    ''' </summary>
    Public Function GetRoomCode() As String
        Dim OwnPlayer As PlayerData
        Dim RoomCode As String
        Dim RandomNumber As Integer
        If Players(WhosTurn).IsProbe = True Then
            ' PlayerData is a Structure, so OwnPlayer is a copy; FoundVirus is therefore written
            ' back into the Players array by index below.
            OwnPlayer = Players(WhosTurn - 1)
        Else
            OwnPlayer = Players(WhosTurn)
        End If
        If GetRoom(OwnPlayer.LastCheckedRoom, OwnPlayer.Color).HasVirus = True Then
            If Players(WhosTurn).IsProbe = True Then
                Players(WhosTurn - 1).FoundVirus = True
            Else
                Players(WhosTurn).FoundVirus = True
            End If
            Return Mid(OwnPlayer.SecretCode, 1, 1) & LookupText(478) & Mid(OwnPlayer.SecretCode, 2, 1)
        End If
        RoomCode = Mid(OwnPlayer.SecretCode, 1, 1) & LookupText(478) & Mid(OwnPlayer.SecretCode, 2, 1)
        ' Redraws until the pair differs from the secret code, so a room without the virus can
        ' never show the code that marks the virus room.
        Do While RoomCode = Mid(OwnPlayer.SecretCode, 1, 1) & LookupText(478) & Mid(OwnPlayer.SecretCode, 2, 1)
            RandomNumber = VbHelpers.RandomBetween(0, 3)
            RoomCode = RandomNumber.ToString.Trim & LookupText(478) & VbHelpers.RandomBetween(0, 3).ToString.Trim
        Loop
        Return RoomCode
    End Function
    ''' <summary>
    ''' Builds one record per player slot, skipping probes. Each record is a colour text followed by
    ''' seven flags, each added as LookupText(6) when true or LookupText(0) when false, in the order
    ''' ProbeFound, red, yellow and blue card, Negatron, Decoder, Disruptor, then a separator. The
    ''' string ends with the end time and the current timestamp.
    ''' </summary>
    Public Function GameStatus() As String
        Dim ReturnString As String
        Dim PlayerIndex As Integer
        ReturnString = LookupText(484)
        For PlayerIndex = 0 To UBound(Players) Step 2
            Select Case Players(PlayerIndex).Color
                Case Colors.Red
                    ReturnString = ReturnString & LookupText(18)
                Case Colors.Yellow
                    ReturnString = ReturnString & LookupText(504)
                Case Colors.Green
                    ReturnString = ReturnString & LookupText(510)
                Case Colors.Blue
                    ReturnString = ReturnString & LookupText(516)
            End Select
            If Players(PlayerIndex).ProbeFound = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasRedCard = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasYellowCard = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasBlueCard = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasNegatron = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasDecoder = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            If Players(PlayerIndex).HasDisruptor = True Then
                ReturnString = ReturnString & LookupText(6)
            Else
                ReturnString = ReturnString & LookupText(0)
            End If
            ReturnString = ReturnString & LookupText(478)
        Next
        ReturnString = ReturnString & LookupText(522) & GameEndTime.ToString & LookupText(528) & VbHelpers.GetUnixTimestamp()
        Return ReturnString
    End Function
    ''' <summary>
    ''' Counts rooms in PlayerColor's layout whose Color is RoomColor, whose Sector is not shut
    ''' down, and which are positive. At the start, with no shutdowns, RoomColor Red gives 3,
    ''' because only three of the four red-Color rooms were marked positive.
    ''' </summary>
    Public Function CountAvailableRooms(ByVal RoomColor As Colors, ByVal PlayerColor As Colors) As Integer
        Dim AmountOfAvailableRooms As Integer
        Dim RoomIndex As Integer
        Dim Color As Colors
        AmountOfAvailableRooms = 0
        For RoomIndex = 0 To 23
            If GetRoom(RoomIndex, PlayerColor).Color = RoomColor Then
                Color = GetRoom(RoomIndex, PlayerColor).Sector
                Select Case Color
                    Case Colors.Red
                        If RedSectorShutdown = False And GetRoom(RoomIndex, PlayerColor).IsPositive = True Then AmountOfAvailableRooms = AmountOfAvailableRooms + 1
                    Case Colors.Yellow
                        If YellowSectorShutdown = False And GetRoom(RoomIndex, PlayerColor).IsPositive = True Then AmountOfAvailableRooms = AmountOfAvailableRooms + 1
                    Case Colors.Green
                        If GreenSectorShutdown = False And GetRoom(RoomIndex, PlayerColor).IsPositive = True Then AmountOfAvailableRooms = AmountOfAvailableRooms + 1
                    Case Colors.Blue
                        If BlueSectorShutdown = False And GetRoom(RoomIndex, PlayerColor).IsPositive = True Then AmountOfAvailableRooms = AmountOfAvailableRooms + 1
                End Select
            End If
        Next
        Return AmountOfAvailableRooms
    End Function
    ''' <summary>
    ''' Checks only player slots, stepping by two; probes share their owner's colour anyway.
    ''' </summary>
    Public Function IsPlayerIn(ByVal PlayerColor As Colors) As Boolean
        Dim MaxPlayers As Integer
        MaxPlayers = UBound(Players)
        Dim CountAll As Integer
        For CountAll = 0 To MaxPlayers Step 2
            If Players(CountAll).Color = PlayerColor Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Maps a lower-cased colour name to the Colors overload; any other text throws, with the text
    ''' appended to the message.
    ''' </summary>
    Public Function GetAPlayer(ByVal PlayerColor As String) As PlayerData
        Select Case PlayerColor.ToLower
            Case LookupText(24)
                Return GetAPlayer(GameSession.Colors.Red)
            Case LookupText(534)
                Return GetAPlayer(GameSession.Colors.Yellow)
            Case LookupText(550)
                Return GetAPlayer(GameSession.Colors.Green)
            Case LookupText(564)
                Return GetAPlayer(GameSession.Colors.Blue)
        End Select
        Throw New Exception(LookupText(576) & PlayerColor)
    End Function
    ''' <summary>
    ''' Returns a copy of the first player slot of that colour, so changes to the result do not
    ''' reach Players. A colour not in the game throws.
    ''' </summary>
    Public Function GetAPlayer(ByVal PlayerColor As Colors) As PlayerData
        Dim MaxPlayers As Integer
        MaxPlayers = UBound(Players)
        Dim CountAll As Integer
        For CountAll = 0 To MaxPlayers Step 2
            If Players(CountAll).Color = PlayerColor Then Return Players(CountAll)
        Next
        Throw New Exception(LookupText(658) & PlayerColor.ToString)
    End Function
    ''' <summary>
    ''' Copies every slot, probes included, and shuffles only the copy, so Players and the turn
    ''' order stay as they were.
    ''' </summary>
    Public Function GetPlayersRandomOrder() As PlayerData()
        GetPlayersRandomOrder = New PlayerData(UBound(Players)) {}
        Players.CopyTo(GetPlayersRandomOrder, 0)
        Jumble(GetPlayersRandomOrder)
        Return GetPlayersRandomOrder
    End Function
    Private Sub Jumble(ByRef Players() As PlayerData)
        Dim i As Integer
        Dim RandomIndex As Integer
        Dim Backup
        For i = 0 To Players.Length - 1
            RandomIndex = VbHelpers.RandomBetween(0, Players.Length)
            Backup = Players(i)
            Players(i) = Players(RandomIndex)
            Players(RandomIndex) = Backup
        Next
    End Sub
    ''' <summary>
    ''' Fixed for the whole session, because YellowCards is shuffled only in the constructor.
    ''' </summary>
    Public ReadOnly Property VirusCode() As String
        Get
            Return YellowCards(0)
        End Get
    End Property
    ''' <summary>
    ''' Draws random indices until one differs from the current virus room and lies in a sector that
    ''' is not shut down; the loop only ends once such an index is drawn. Sector is read from
    ''' RoomsCombined, which holds the same room at each index as the four layouts. The flag is then
    ''' cleared at the old index and set at the new one in all four layouts, keeping a single shared
    ''' virus index.
    ''' </summary>
    Public Sub VirusJump()
        Dim RoomIndex As Integer
        Dim VirusBanished As Boolean
        Dim VirusIndex As Integer
        VirusIndex = VirusRoom
        RoomIndex = 0
        VirusBanished = False
        Do Until VirusBanished = True
            RoomIndex = VbHelpers.RandomBetween(0, 24)
            If RoomIndex <> VirusIndex Then
                If RoomsCombined(RoomIndex).Sector = Colors.Red And RedSectorShutdown = False Then VirusBanished = True
                If RoomsCombined(RoomIndex).Sector = Colors.Yellow And YellowSectorShutdown = False Then VirusBanished = True
                If RoomsCombined(RoomIndex).Sector = Colors.Green And GreenSectorShutdown = False Then VirusBanished = True
                If RoomsCombined(RoomIndex).Sector = Colors.Blue And BlueSectorShutdown = False Then VirusBanished = True
            End If
        Loop
        VirusRoom = RoomIndex
        RoomsRed(VirusIndex).HasVirus = False
        RoomsYellow(VirusIndex).HasVirus = False
        RoomsGreen(VirusIndex).HasVirus = False
        RoomsBlue(VirusIndex).HasVirus = False
        RoomsRed(VirusRoom).HasVirus = True
        RoomsYellow(VirusRoom).HasVirus = True
        RoomsGreen(VirusRoom).HasVirus = True
        RoomsBlue(VirusRoom).HasVirus = True
    End Sub
    ''' <summary>
    ''' Every text used for matching, room numbers and output comes from this shared resource lookup
    ''' by numeric index.
    ''' </summary>
    Friend Shared Function LookupText(ByVal index As Integer) As String
        Return BoxingHelper.ResourceLookupHelper.GetString(index)
    End Function
End Class
End Namespace
