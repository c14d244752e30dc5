Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.ComponentModel

''' <summary>
''' Shows a licence dialog that works on a Licensing instance, which the caller must hand over
''' through setLic before the window is used, since every handler reads Lic. setLic turns the
''' current licence state into the exit button caption and fills the receipt and key boxes.
''' cmdAuth_Click_1 writes the typed receipt back, asks the server for a key with a 5-second
''' timeout, falls back to a manually typed key, then re-runs the check, saves and reports the
''' resulting state. Closing the window or pressing the exit button ends the whole application
''' unless the state is TrialRunning or Purchased.
''' </summary>
Public Class LicenceWindow
    Private Lic As Licensing
    Private to_focus As TextBox = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub setLic(ByRef lic As Licensing)
        Me.Lic = lic
        If lic.LicState = LicenseState.TrialRunning Then
            cmdExit.Content = "Continue Trial"
        ElseIf lic.LicState = LicenseState.TrialExpired Then
            cmdExit.Content = "Exit"
        ElseIf lic.LicState = LicenseState.Purchased Then
            ' A purchased licence needs no dialog, so the window closes at once; the Closing
            ' handler then lets the program carry on because the state is Purchased.
            Me.Close()
        ElseIf lic.LicState = LicenseState.Refund Or lic.LicState = LicenseState.Refund Then
            cmdExit.Content = "Exit"
        ElseIf lic.LicState = LicenseState.None Or lic.LicState = LicenseState.HASH_CHECHK_FAILED Then
            cmdExit.Content = "Exit"
        End If
        txtReceipt.Text = lic.receipt
        ' The key box is filled only when the stored key passed the hash check and yielded a
        ' state; for None or HASH_CHECHK_FAILED the box keeps its designer content.
        If Not (lic.LicState = LicenseState.None Or lic.LicState = LicenseState.HASH_CHECHK_FAILED) Then
            txtAuth.Text = lic.auth_string
        End If
    End Sub

    Private Sub LicenceWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' The empty Then branch lets the window close normally; for every other state End stops
        ' the process, so closing from the title bar has the same effect as the exit button.
        If Lic.LicState = LicenseState.TrialRunning Or Lic.LicState = LicenseState.Purchased Then
        Else
            End
        End If
    End Sub

    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdExit.Click
        If Lic.LicState = LicenseState.TrialRunning Or Lic.LicState = LicenseState.Purchased Then
            Me.Close()
        Else
            End
        End If
    End Sub

    Private Sub cmdAuth_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdAuth.Click
        ' The receipt is trimmed and lowercased before the server call, which matches the
        ' lowercased receipt that LicenseCheck feeds into its digest.
        Lic.receipt = txtReceipt.Text.Trim().ToLower
        Lic.auth_string = Lic.retrieveLicDat(5000)
        ' A key from the server wins over the typed one, and the typed one is used only when the
        ' server returned nothing; with neither, the method returns without touching the state or
        ' storage.
        If Lic.auth_string.Length = 0 AndAlso txtAuth.Text.Trim().Length = 0 Then
            MsgBox("Could not connect to the licensing server! Please provide the authorization key manually!", MsgBoxStyle.Exclamation)
            Return
        End If
        If txtAuth.Text.Length > 0 AndAlso Lic.auth_string.Length = 0 Then
            Lic.auth_string = txtAuth.Text.Trim()
        End If
        Lic.LicenseCheck()
        ' The pair is saved whatever the check decided, so a rejected key is persisted too.
        Lic.saveLicDat()
        Select Case Lic.LicState
            Case LicenseState.None, LicenseState.HASH_CHECHK_FAILED
                MsgBox("Could not find receipt or authorization key!", MsgBoxStyle.Exclamation)
            Case LicenseState.Purchased
                MsgBox("Authoriation successful!", MsgBoxStyle.Information)
                Me.Close()
            Case LicenseState.TrialRunning
                ' auth_message is the text after the separator in the decoded key, shown here as
                ' the hour count.
                MsgBox("Authoriation successful! You can use the trial for " + Lic.auth_message + " hours!", MsgBoxStyle.Information)
                Me.Close()
            Case LicenseState.TrialExpired
                MsgBox("Trial Expired!", MsgBoxStyle.Information)
            Case LicenseState.Refund
                MsgBox("You are not allowed to use this software, since you have been refunded!", MsgBoxStyle.Information)
        End Select
    End Sub

    Private Sub txtAuth_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles txtAuth.GotKeyboardFocus
        txtAuth.SelectAll()
    End Sub
    Private Sub txtreceipt_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles txtReceipt.GotKeyboardFocus
        txtReceipt.SelectAll()
    End Sub
    Private Sub Hyperlink_RequestNavigate( _
             ByVal sender As Object, _
             ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' Link handling is passed to the owning MainWindow, so Owner must be set to one before a
        ' link is clicked.
        Dim main_win As MainWindow = CType(Me.Owner, MainWindow)
        main_win.handle_link_out(sender, e)
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
