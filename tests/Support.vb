<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the server module's private members and joins test clients to it the way Sub Main
''' does.
''' </summary>
Module Support
    Private Const Everything As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    Function Text(ByVal id As Integer) As String
        Return BoxingHelper.ResourceLookupHelper.GetString(id)
    End Function

    Function CallProtocol(ByVal name As String, ParamArray args As Object()) As Object
        Return GetType(CommandProtocol).GetMethod(name, Everything).Invoke(Nothing, args)
    End Function

    Function GetPrivate(ByVal owner As Object, ByVal name As String) As Object
        Dim type As Type = If(owner Is Nothing, GetType(CommandProtocol), owner.GetType())
        Return type.GetField(name, Everything).GetValue(owner)
    End Function

    Sub SetPrivate(ByVal owner As Object, ByVal name As String, ByVal value As Object)
        Dim type As Type = If(owner Is Nothing, GetType(CommandProtocol), owner.GetType())
        type.GetField(name, Everything).SetValue(owner, value)
    End Sub

    Function Phase() As DelayedAction
        Return GetPrivate(Nothing, "_currentPhase")
    End Function

    ''' <summary>
    ''' Resets the game as a player's reset command does, with the player list Sub Main starts.
    ''' </summary>
    Sub ResetServer()
        SetPrivate(Nothing, "_clientRows", New String() {Text(1308) & "0"})
        CommandProtocol.ProcessTurn(Text(1530))
    End Sub

    ''' <summary>
    ''' Connects a test client over loopback and serves its end with the module's own reader,
    ''' under the given client id.
    ''' </summary>
    Function JoinClient(ByVal id As Integer) As TcpClient
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim client As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim served As TcpClient = listener.AcceptTcpClient()
        listener.Stop()
        Dim clients As List(Of Winsock_Orcas.Winsock) = GetPrivate(Nothing, "_clients")
        Dim before As Integer = clients.Count
        Dim reader As New Threading.Thread(Sub() CallProtocol("ServeClient", served, id))
        reader.IsBackground = True
        reader.Start()
        Do While clients.Count = before
            Threading.Thread.Sleep(10)
        Loop
        client.ReceiveTimeout = 5000
        Return client
    End Function

    Sub Send(ByVal client As TcpClient, ByVal message As String)
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads until the expected text has arrived; a read that times out fails the test.
    ''' </summary>
    Function ReadUntil(ByVal client As TcpClient, ByVal expected As String) As String
        Dim received As String = ""
        Dim buffer(4095) As Byte
        Dim count As Integer
        Do Until received.Contains(expected)
            count = client.GetStream().Read(buffer, 0, buffer.Length)
            If count = 0 Then Exit Do
            received &= System.Text.Encoding.ASCII.GetString(buffer, 0, count)
        Loop
        Return received
    End Function

    ''' <summary>
    ''' A session with agent and probe slots for the given colours and blank room layouts. The
    ''' constructor cannot run with the stand-in string table, since the room numbers are hidden.
    ''' </summary>
    Function HandMadeSession(ParamArray colors As GameSession.Colors()) As GameSession
        Dim session As GameSession = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(GameSession))
        session.Players = New GameSession.PlayerData(colors.Length * 2 - 1) {}
        For index As Integer = 0 To colors.Length - 1
            session.Players(index * 2).Color = colors(index)
            session.Players(index * 2 + 1).Color = colors(index)
            session.Players(index * 2 + 1).IsProbe = True
        Next
        For Each layout As String In {"RoomsRed", "RoomsYellow", "RoomsGreen", "RoomsBlue", "RoomsCombined"}
            SetPrivate(session, layout, New GameSession.Rooms(23) {})
        Next
        SetPrivate(session, "YellowCards", New String() {"ab", "cd", "ef", "gh"})
        session.GameStartTime = GetUnixTimestamp()
        session.GameEndTime = GetUnixTimestamp() + 3650
        Return session
    End Function

    ''' <summary>
    ''' Puts a hand-made session on the main menu with the first agent to play.
    ''' </summary>
    Function StartPlaying(ParamArray colors As GameSession.Colors()) As GameSession
        Dim session As GameSession = HandMadeSession(colors)
        ResetServer()
        CommandProtocol.ActiveSession = session
        CommandProtocol.RunTurn(DelayedAction.MainMenu)
        Return session
    End Function
End Module
