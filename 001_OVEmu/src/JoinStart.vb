''' <summary>
''' This form collects a nickname and an address, then either joins a game or hosts one through
''' Form1. On load it fills both fields from Form1's remembered values or defaults, and it localizes
''' its captions through GetLangFor, which looks each key up in the current language's
''' interface.xml. Each button cleans the name, stores the name and address on Form1, calls into
''' Form1 and disposes the form. Disposal writes Form1.ChosenPlayerName into the config file.
''' </summary>
Public Class JoinStart

    Private Sub JoinStart_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' Saves Form1's stored name, not the text box, so closing without a button writes back the
        ' previously stored name.
        Dim Xml = HelperFunctions.ReadFile(Form1.App_Data & "ovemu\ovemu_config.xml")
        Xml = HelperFunctions.ReplaceBetween(Xml, "playername", Form1.ChosenPlayerName)
        Call HelperFunctions.WriteFile(Form1.App_Data & "ovemu\ovemu_config.xml", Xml)
    End Sub

    Private Sub JoinStart_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub JoinStart_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources._1433290669_omega_64

        ' An empty stored address falls back to "localhost", and an empty name falls back to
        ' "Player".
        If Form1.ChosenAddress = "" Then
            txtJoinAddress.Text = "localhost"
        Else
            txtJoinAddress.Text = Form1.ChosenAddress
        End If

        If Form1.ChosenPlayerName = "" Then
            txtPlayerName.Text = "Player"
        Else
            txtPlayerName.Text = Form1.ChosenPlayerName
        End If
        If Form1.AlwaysOnTopToolStripMenuItem2.Checked = True Then Me.TopMost = True

        Me.Text = GetLangFor("JOIN_OR_START_A_GAME", Form1.Language)
        Label1.Text = GetLangFor("CHOOSE_NICKNAME", Form1.Language)
        Label2.Text = GetLangFor("ENTER_ADDRESS", Form1.Language)
        Button1.Text = GetLangFor("CONNECT", Form1.Language)
        Label3.Text = GetLangFor("OR_YOU_CAN_HOST", Form1.Language)
        Button2.Text = GetLangFor("NEW_GAME", Form1.Language)
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' Strips LF, CR, ESC, character 31 and backslash, so "Bob\" followed by a line break
        ' becomes "Bob".
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(10), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(13), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(27), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(31), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, "\", "")

        ' These must be set before JoinStartButton and before Dispose, because the Disposed
        ' handler persists ChosenPlayerName.
        Form1.ChosenPlayerName = txtPlayerName.Text
        Form1.ChosenAddress = txtJoinAddress.Text
        Form1.Text = Form1.FormTitle & " " & GetLangFor("MSG_CONNECTED_TO", Form1.Language) & " " & txtJoinAddress.Text

        Form1.JoinStartButton()
        Me.Dispose()
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Dim AddFiveMinutes As Boolean = False
        ' A "No" answer leaves AddFiveMinutes False, and that value is passed to NewHostedGame.
        If HelperFunctions.MsgBox(GetLangFor("MSG_ADD_FIVE_MINUTES", Form1.Language), vbYesNo, GetLangFor("MSG_ADD_FIVE_MINUTES_TITLE", Form1.Language)) = vbYes Then
            AddFiveMinutes = True
        End If

        ' Hosting always records "localhost" as the chosen address, whatever was typed.
        txtJoinAddress.Text = "localhost"

        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(10), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(13), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(27), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(31), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, "\", "")

        Form1.ChosenPlayerName = txtPlayerName.Text
        Form1.ChosenAddress = txtJoinAddress.Text

        Form1.NewHostedGame(AddFiveMinutes)
        Form1.Text = Form1.FormTitle & "  " & GetLangFor("MSG_YOU_ARE_HOSTING", Form1.Language)
        Me.Dispose()
    End Sub

    Public Function GetLangFor(ByVal LangItem As String, Optional ByVal Language As String = "") As Object
        If Language = "" Then Language = Form1.Language ' default to current game language
        ' The file is read again on every lookup, so the form's six captions mean six reads.
        Dim Xml = HelperFunctions.ReadFile(Form1.App_Path & "LANG\" & Language & "\interface.xml")
        Dim result = HelperFunctions.ExtractBetween(Xml, LangItem)
        ' A missing key returns the key itself, so an absent "CONNECT" entry shows "CONNECT" on
        ' the button.
        If result = "" Then
            result = LangItem ' just so we know what it was missing
        End If
        Return result 'if all else fails, return the langitem itself
    End Function

    Private Sub txtPlayerName_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtPlayerName.TextChanged
        ' Each assignment that changes the text raises this handler again, and that second pass
        ' finds nothing left to strip.
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(10), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(13), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(27), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, Chr(31), "")
        txtPlayerName.Text = Replace(txtPlayerName.Text, "\", "")
        ' Replacing the text resets the caret, so it is moved back to the end to let typing
        ' continue.
        txtPlayerName.Select(txtPlayerName.TextLength, 0)
        txtPlayerName.ScrollToCaret()
    End Sub

    Private Sub txtJoinAddress_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtJoinAddress.KeyDown
        ' Enter in the address box acts as Connect; suppressing the key press keeps the keystroke
        ' from reaching the box.
        If e.KeyCode = Keys.Enter Then
            Button1_Click(Nothing, Nothing)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub
End Class
