Namespace WldeeskG2qrrbp8ON9
    ''' <summary>
    ''' The phases that RunTurn sets and ProcessTurn dispatches on.
    ''' </summary>
    Public Enum DelayedAction
        None = 0
        SelectMode = 1
        FirstEntry = 2
        SecondEntry = 3
        ThirdEntry = 4
        FourthEntry = 5
        MainMenu = 6
        EnterRoom = 7
        EnterSequence = 8
        ChooseTarget = 9
        EnterVirusCode = 10
        ChallengeSetup = 11
        ChallengeResponse = 12
        Finished = 13
    End Enum
End Namespace
