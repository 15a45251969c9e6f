' Runs a modal login dialog that collects firm, username and password, builds a T4.Api.Host from
' them, and hands that Host back to the caller of Display once the dialog ends. Login creates the
' Host and starts a progress timer that acts as a connection timeout. The Host then raises
' success, failure and notification events, which are moved onto the UI thread with BeginInvoke
' whenever the window handle exists. A success either offers a password change, when expiry is
' near, or goes to ProcessLogin, which waits for the account list and can subscribe every account
' while a second timer watches progress. A failure switches between the login and change-password
' panels, and the last firm, username and culture are kept per server type under the current
' user's registry hive.
#Region "Imports"

Imports Microsoft.Win32
Imports T4.Common
Imports System.Globalization
#End Region

''' <summary>
''' This class provides a basic login dialog for a T4 Client Application.
''' </summary>
''' <remarks></remarks>
Friend Class frmLogin

    ''' <summary>
    ''' Decides which panel Login reads. Login uses txtPassword. ChangePassword uses the
    ''' current-password box and the two new-password boxes, and builds the Host with both the old
    ''' and the new password.
    ''' </summary>
    Enum LoginMode
        Login = 0
        ChangePassword = 1
    End Enum

    ''' <summary>
    ''' The Host created by Login. Its events drive the dialog, and Display returns it. It is
    ''' disposed when a connection attempt fails or times out, or when the form closes before
    ''' ProcessLogin has run.
    ''' </summary>
    Private WithEvents moHost As T4.Api.Host
    ''' <summary>
    ''' Assigned from moHost.Accounts in ProcessLogin. Because it is declared WithEvents, the
    ''' account-list handlers below only fire after that assignment.
    ''' </summary>
    Private WithEvents moAccounts As T4.Api.AccountList
    Private msAppName As String
    Private msAppLicense As String
    Private menServer As APIServerType
    ''' <summary>
    ''' Lets the Paint handler set the initial focus once, on the first paint only.
    ''' </summary>
    Private mbFirstPaint As Boolean = True
    ''' <summary>
    ''' Makes sure only the first failure report for an attempt resets the form and shows a message.
    ''' Login clears it before building a new Host, and ConnectFailed, LoginFailed and the Login
    ''' error path set it.
    ''' </summary>
    Private mbFailed As Boolean = False
    ''' <summary>
    ''' Chosen by the caller of Display. When true, every account is subscribed after login and the
    ''' dialog waits for their data. When false, it hides as soon as the account list is complete.
    ''' </summary>
    Private mblnSubscribeToAccounts As Boolean
    ''' <summary>
    ''' Counts AccountComplete events. tmrAccountLoad compares it with miLastAccountsLoadedCount to
    ''' see whether loading is still moving, and miAccountLoadPass counts the ticks with no
    ''' progress.
    ''' </summary>
    Private miAccountsLoadedCount As Integer
    Private miLastAccountsLoadedCount As Integer
    Private miAccountLoadPass As Integer
    Private meLoginMode As LoginMode = LoginMode.Login
    ''' <summary>
    ''' Set by ProcessLogin. Once it is true, closing the form keeps the Host alive so Display can
    ''' return it.
    ''' </summary>
    Private mblnProcessLogin As Boolean = False
    ''' <summary>
    ''' The UI culture in effect when the constructor ran. It is captured before InitDialog can
    ''' switch the thread culture.
    ''' </summary>
    Private moInitCultureInfo As CultureInfo

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' ApplyCulture runs here while cboCultureName is still empty, so it only translates the
        ' control texts under the current thread culture and does not change it.
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' translate the form controls based on the CultureInfo.CurrentUICulture
        ApplyCulture()

        ' Both credential panels get fixed heights in code, overriding whatever the layout gave
        ' them.
        pnlLogin.Height = 136
        pnlChangePass.Height = 124

        ' Failures here are only written to the trace when goSwitchTrace.TraceError is on. The
        ' same pattern is used by every Catch in this form that logs.
        Try
            moInitCultureInfo = CultureInfo.CurrentUICulture


        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::New Error: " & ex.ToString, "Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only important notifications that carry neither an exchange ID nor a market ID are shown.
    ''' All other notifications are ignored by this dialog.
    ''' </summary>
    Private Sub moHost_Notification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String) Handles moHost.Notification
        'Handle any notification from the Host.

        If pbImportant AndAlso String.IsNullOrEmpty(psExchangeID) _
        AndAlso String.IsNullOrEmpty(psMarketID) Then
            ' BeginInvoke queues the call onto the thread that owns the form, which the controls
            ' require. Without a window handle BeginInvoke cannot be used, so the call runs
            ' directly. The other Host and account handlers follow the same pattern.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New OnNotificationDelegate(AddressOf OnNotification), psText)
            Else
                OnNotification(psText)
            End If
        End If
    End Sub

    Private Delegate Sub OnNotificationDelegate(ByVal psText As String)

    Private Sub OnNotification(ByVal psText As String)
        'Display any important notification.

        Me.TopMost = False

        ' TopMost is cleared while the system-modal box is open so the form does not sit above it,
        ' and is restored once the box is dismissed.
        MsgBox(psText, MsgBoxStyle.Exclamation + MsgBoxStyle.SystemModal, ResourceManager.GetResourceString("Notification"))
        Me.TopMost = True

    End Sub

    ''' <summary>
    ''' Called by a calling application to display the login dialog to the user.
    ''' </summary>
    ''' <param name="psAppName">A string containing the name of the calling application.</param>
    ''' <remarks></remarks>
    Public Function Display(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal pblnSubscribeToAccounts As Boolean) As T4.Api.Host
        ' The arguments are stored in fields before InitDialog runs, because InitDialog reads
        ' menServer to pick the registry key and to decide whether to show the server picker.
        msAppName = psAppName
        msAppLicense = psAppLicense
        menServer = penServer
        mblnSubscribeToAccounts = pblnSubscribeToAccounts

        'Initialize the dialog.
        InitDialog(psAppName)

        'Display the dialog to the user.
        Me.ShowDialog()

        'When the dialog is closed, the calling application can retrieve
        'the Host instance which is used to access all data and services.
        If moHost Is Nothing Then
            Return Nothing
        Else
            ' The Host is returned through the function name and the field is then cleared. This
            ' way a later FormClosing cannot dispose, through this field, the instance the caller
            ' now holds.
            Display = moHost
        End If

        moHost = Nothing
    End Function

    Private Sub InitDialog(ByVal psAppName As String)
        'Initialize the form and all 'settings'.

        Me.Text = ResourceManager.GetResourceString("Login")
        fraPrompt.Text = ResourceManager.GetResourceString("Please enter your username and password")

        ' Only the GF2 server type offers a choice. The picker lists LIVE, SIM, TEST and MIRROR
        ' with LIVE preselected at index 0, and Login maps the chosen name back onto menServer.
        ' For any other type the picker stays hidden and menServer is used as given.
        If menServer = APIServerType.GF2 Then
            cboServer.Items.Add(APIServerType.LIVE.ToString)

            cboServer.Items.Add(APIServerType.SIM.ToString)
            cboServer.Items.Add(APIServerType.TEST.ToString)
            cboServer.Items.Add(APIServerType.MIRROR.ToString)
            cboServer.SelectedIndex = 0
        Else
            pnlServer.Visible = False
        End If

        pnlLogin.Visible = True
        ' The dialog always opens in plain login mode, with the change-password panel hidden.
        meLoginMode = LoginMode.Login
        pnlChangePass.Visible = False

        ' honor the last entred firm name
        txtFirm.Text = Trim(GetLastFirm())
        ' Both values are read from the registry key for menServer. With GF2, none of the registry
        ' Select cases match, so the read throws inside the helper and both fields start empty.
        txtUsername.Text = Trim(GetLastUsername)

        ' supported cultures to cboLanguages
        Try
            ' With Sorted set, index 0, which cmdCultureName_Click selects, is the first item in
            ' sort order rather than the first supported culture. For that reason the lookup below
            ' matches items by culture name, not by position.
            cboCultureName.Sorted = True
            cboCultureName.Items.AddRange(ResourceManager.SupportedCultures.CloneArray.ToArray)


            ' check for lst user
            Dim lstrLastCultureName As String
            Dim loCurrentCulture As CultureInfo
            lstrLastCultureName = GetLastCultureName()
            loCurrentCulture = System.Globalization.CultureInfo.CurrentUICulture
            ' The saved culture is only applied when its name differs from the current UI culture.
            ' Selecting the matching item fires SelectedIndexChanged, which calls ApplyCulture to
            ' switch the thread culture and retranslate the form. Showing the combo also disables
            ' cmdCultureName through VisibleChanged. A saved name that matches no item leaves
            ' everything unchanged.
            If loCurrentCulture.Name <> lstrLastCultureName Then
                ' finding the correct cultureinfo
                For Each loItem As CultureItem In cboCultureName.Items
                    If lstrLastCultureName = loItem.CultureInfo.Name Then
                        cboCultureName.SelectedItem = loItem
                        cboCultureName.Visible = True
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::InitDialog Culture Error: " & ex.ToString, "Error")
            End If
        End Try

        ' The password box is cleared on every display, while the firm and username fields are
        ' prefilled.
        txtPassword.Text = ""

    End Sub
    ''' <summary>
    ''' Until ProcessLogin has run, closing the form stops the connection timer and disposes any
    ''' Host, so Display then returns Nothing. After ProcessLogin the Host is kept for the caller.
    ''' </summary>
    Private Sub frmLogin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        'If we are not currently / successfully processing a login,
        'and exiting the dialog closes it, then destroy the Host instance.
        If Not mblnProcessLogin Then
            tmrTimer.Stop()
            Cursor = Cursors.Default
            If Not moHost Is Nothing Then
                moHost.Dispose()
                moHost = Nothing
            End If
        End If
    End Sub

    Private Sub frmLogin_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Focus goes to the first empty field, in the order firm, username, password. When both
        ' firm and username are prefilled from the registry, the user lands on the password box.
        ' This is deferred to the first Paint, when the controls are on screen.
        If mbFirstPaint Then
            mbFirstPaint = False
            If txtFirm.Text <> "" Then
                If txtUsername.Text <> "" Then
                    txtPassword.Focus()
                Else
                    txtUsername.Focus()
                End If
            Else
                txtFirm.Focus()
            End If
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        'Start login process.

        Login()
    End Sub

    ''' <summary>
    ''' Hiding the modal form ends the ShowDialog call in Display.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        'Cancel login.

        Me.Hide()
    End Sub

    ''' <summary>
    ''' Skip is only made visible by LoginSuccess, when the password expires within a week. It keeps
    ''' the current password and continues exactly as a normal success would.
    ''' </summary>
    Private Sub cmdSkip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSkip.Click

        ProcessLogin()

    End Sub

    ''' <summary>
    ''' Enter in any of the three password boxes submits the form in whichever mode is active, so
    ''' one handler serves both the login panel and the change-password panel.
    ''' </summary>
    Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress, txtNewPass2.KeyPress, txtNewPass.KeyPress
        'Allow submit on enter key.
        If e.KeyChar = Chr(Keys.Enter) Then
            Login()
        End If
    End Sub

    Private Sub moHost_LoginFailure(ByVal penReason As LoginResult) Handles moHost.LoginFailure
        'Handles specific login failures in the UI thread.

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New LoginFailureDelegate(AddressOf LoginFailure), penReason)
        Else
            LoginFailure(penReason)
        End If

    End Sub

    Private Delegate Sub LoginFailureDelegate(ByVal penReason As LoginResult)

    Private Sub LoginFailure(ByVal penReason As LoginResult)

        Dim lsStartupPath As String

        ' An out-of-date client gets no retry: the timer stops, a message explains the problem and
        ' the dialog is hidden instead of re-enabling the input. Every other reason is handled by
        ' LoginFailed.
        Select Case penReason
            Case LoginResult.Client_Out_Of_Date_No_Login
                'Client is too outdated to allow login.

                tmrTimer.Stop()
                Me.Cursor = Cursors.Default
                lsStartupPath = Environment.CommandLine
                MsgBox(ResourceManager.GetResourceString("Login failed due to an incorrect version of the software, please install the latest version"), MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal + MsgBoxStyle.MsgBoxSetForeground, ResourceManager.GetResourceString("Incorrect Version"))
                Me.Hide()
            Case Else
                LoginFailed(penReason)

        End Select

    End Sub

    Private Sub moHost_LoginSuccess() Handles moHost.LoginSuccess
        'Handles the login success of the Host Object.

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf LoginSuccess))
        Else
            LoginSuccess()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after a successful login. It saves the firm, username and chosen
    ''' culture for the current server type, then either prompts for a password change or continues
    ''' to ProcessLogin.
    ''' </summary>
    Private Sub LoginSuccess()
        'Handles the login success of the Host Object.

        tmrTimer.Stop()

        Try
            ' The saved username and firm come from the Host, not from the text boxes. Registry
            ' errors are swallowed inside the Save helpers, and anything else raised here is only
            ' traced.
            SaveUsername(moHost.Username)
            SaveFirm(moHost.Firm)
            If cboCultureName.SelectedItem IsNot Nothing Then
                Dim ltmItem As CultureItem
                ltmItem = cboCultureName.SelectedItem
                SaveLastCultureName(ltmItem.CultureInfo.Name)
            End If


        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::LoginSuccess Error: " & ex.ToString, "Error")
            End If
        End Try

        'Set cursor back to default.
        Me.Cursor = Cursors.Default

        ' get password days remaining
        Dim lngPasswordDaysRemaining As Integer
        ' A partial day counts as a whole one. An expiry 2 days and 5 hours away gives
        ' TimeSpan.Days = 2, plus 1 = 3. An expiry 3 hours in the past gives 0 + 1 = 1.
        lngPasswordDaysRemaining = (moHost.Users.Item(moHost.Username).PwdExpiresAt - Now()).Days + 1

        ' When the mode is already ChangePassword, the login that just succeeded also set a new
        ' password, so the change is confirmed before the expiry check runs.
        If meLoginMode = LoginMode.ChangePassword Then
            MsgBox(ResourceManager.GetResourceString("Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString("Password Changed"))
        End If


        'Check password expiration.
        If (moHost.Users.Item(moHost.Username).PwdExpiresAt.Ticks > 0) AndAlso (lngPasswordDaysRemaining <= 7) Then

            ' password expires soon, prompt the user change change password now

            Dim lsPrompt As String
            Dim lsTitle As String
            Dim lctlFocus As Control
            lsTitle = ResourceManager.GetResourceString("Change Password")
            lsPrompt = ResourceManager.GetResourceString("Your current password will expire in") & String.Format(" {0} ", lngPasswordDaysRemaining) & ResourceManager.GetResourceString("days") & "."

            ' Prepares a voluntary change: all three boxes are cleared, and the mode is set so the
            ' next OK builds a Host with both the old and the new password.
            txtOldPass.Text = ""
            txtNewPass.Text = ""
            txtNewPass2.Text = ""
            fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")
            pnlLogin.Visible = False
            pnlChangePass.Visible = True
            meLoginMode = LoginMode.ChangePassword
            cmdSkip.Visible = True
            lctlFocus = txtOldPass

            ' The z-order and visibility changes match the shared tail of LoginFailed: the
            ' progress frame is hidden, the prompt frame is shown and OK is re-enabled.
            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()
            cmdSkip.BringToFront()
            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True
            pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            'Display prompt.
            If lsPrompt <> "" Then
                Me.TopMost = False
                MsgBox(lsPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, lsTitle)
                Me.TopMost = True
            End If


            If lctlFocus IsNot Nothing Then
                lctlFocus.Select()
            End If

        Else

            ' No expiry warning is needed, so account loading starts at once.
            ProcessLogin()

        End If  'Check password expiration.

    End Sub

    ''' <summary>
    ''' Marks the login as accepted, so FormClosing keeps the Host, and hooks up the Host's account
    ''' list. If that list is already complete, accounts are subscribed or the dialog hides now.
    ''' Otherwise the dialog shows a loading label and waits for AccountListComplete. Nothing
    ''' happens when no Host exists.
    ''' </summary>
    Private Sub ProcessLogin()

        mblnProcessLogin = True

        'Get notified of any account added to the Host.
        If Not moHost Is Nothing Then
            moAccounts = moHost.Accounts

            If moAccounts.Complete Then
                'Account list is already complete.
                If mblnSubscribeToAccounts Then
                    Me.SubscribeAccounts()
                Else
                    Me.Hide()
                End If
            Else
                'Show account data load.
                lblProgress.Text = ResourceManager.GetResourceString("Loading Accounts") & "..."
                ' The progress bar restarts at zero. tmrTimer was already stopped by LoginSuccess,
                ' so the bar no longer counts toward the connection timeout.
                prgProgress.Value = 0
                Me.Cursor = Cursors.WaitCursor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the form after tmrTimer gives up on the connection. Unlike LoginFailed, it leaves the
    ''' mode and the panels as they were and puts the focus on the username.
    ''' </summary>
    Private Sub ConnectFailed(ByVal psPrompt As String)
        'If a connection fails, this procedure is run to reset the form
        'and re-display the login controls.

        tmrTimer.Stop()

        'Set cursor back to default.
        Me.Cursor = Cursors.Default

        ' Because of mbFailed, further calls for the same attempt only stop the timer and reset
        ' the cursor, with no second message.
        If Not mbFailed Then
            mbFailed = True

            Me.SuspendLayout()
            pnlPrompt.SuspendLayout()

            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()
            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True
            pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            'Display prompt.
            Me.TopMost = False
            MsgBox(psPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, ResourceManager.GetResourceString("Login Failed"))
            Me.TopMost = True

            txtUsername.Select()
        End If
    End Sub

    ''' <summary>
    ''' Picks the prompt, title, panel and focus for each failure reason, then restores the prompt
    ''' frame and shows one message.
    ''' </summary>
    Private Sub LoginFailed(ByVal penReason As LoginResult)
        'Handle login failures.

        Dim lsPrompt As String
        Dim lsTitle As String
        Dim lctlFocus As Control
        Dim lbInvalidateHost As Boolean = False

        tmrTimer.Stop()

        'Set cursor back to default.
        Me.Cursor = Cursors.Default

        If Not mbFailed Then
            mbFailed = True

            Me.SuspendLayout()
            pnlPrompt.SuspendLayout()

            Select Case penReason
                ' An expired password must be replaced. The change-password panel opens with all
                ' boxes cleared and Skip hidden, and the next OK connects with both the old and
                ' the new password.
                Case LoginResult.Current_Password_Expired

                    lsTitle = ResourceManager.GetResourceString("Password Expired")

                    lsPrompt = ResourceManager.GetResourceString("Your current password has expired") & "."
                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")
                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False
                    lctlFocus = txtOldPass

                ' For a reused password, the current-password box is kept and only the
                ' new-password boxes are cleared, with focus on the first new box.
                Case LoginResult.SetPassword_Already_Used

                    lsTitle = ResourceManager.GetResourceString("Password Change Failed")

                    lsPrompt = ResourceManager.GetResourceString("The new password you have entered has already been used") & "."
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")
                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False
                    lctlFocus = txtNewPass

                ' The Host's complexity check is run again on the username and the rejected
                ' password to explain the refusal. An empty result means the password passed the
                ' local check, so the message points at the current password instead.
                Case LoginResult.SetPassword_Failed_Complexity_Check

                    lsTitle = ResourceManager.GetResourceString("Password Change Failed")

                    lsPrompt = moHost.CheckPasswordComplexity(Trim(txtUsername.Text), Trim(txtNewPass.Text))
                    If lsPrompt = "" Then
                        lsPrompt = ResourceManager.GetResourceString("Be sure you have specified the correct current password") & "."
                    End If

                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")
                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False
                    lctlFocus = txtOldPass

                ' A lockout returns to the login panel with the password cleared, and the message
                ' tells the user to contact an administrator.
                Case LoginResult.User_LockOut

                    lbInvalidateHost = True
                    lsPrompt = ResourceManager.GetResourceString("You have been locked out because of too many failed login attempts. Please contact your administrator to have them reset your user.")
                    lsTitle = ResourceManager.GetResourceString("Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString("Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False
                    txtPassword.Text = ""
                    lctlFocus = txtPassword

                Case Else

                    lbInvalidateHost = True
                    ' The generic message includes the enum name of the failure reason, taken from
                    ' penReason.ToString.
                    lsPrompt = ResourceManager.GetResourceString("Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString("Please check that you have entered the correct username and password.")
                    lsTitle = ResourceManager.GetResourceString("Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString("Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False
                    txtPassword.Text = ""
                    lctlFocus = txtPassword

            End Select

            ' Shared tail for all reasons. The layout suspended above is resumed here, and only
            ' then is the message box shown over the form with TopMost cleared.
            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()
            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True
            pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            'Display prompt.
            If lsPrompt <> "" Then
                Me.TopMost = False

                MsgBox(lsPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, lsTitle)
                Me.TopMost = True
            End If

            If lctlFocus IsNot Nothing Then
                lctlFocus.Select()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Raised when the account list has first finished loading. It is only handled once
    ''' ProcessLogin has assigned moAccounts while the list was still incomplete.
    ''' </summary>
    Private Sub moAccounts_AccountListComplete() Handles moAccounts.AccountListComplete
        'Procedure called when all account data has been initially loaded.

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf AccountListComplete))
        Else
            AccountListComplete()
        End If
    End Sub

    ''' <summary>
    ''' Either starts subscribing every account, which leaves the dialog open until tmrAccountLoad
    ''' finishes, or resets the cursor and hides at once.
    ''' </summary>
    Private Sub AccountListComplete()
        'Procedure called when all account data has been initially loaded.

        If mblnSubscribeToAccounts Then
            'The Host is ready and all account data has been loaded.
            Me.SubscribeAccounts()
        Else
            'Account list data has been loaded.

            Me.Cursor = Cursors.Default
            Me.Hide()
        End If
    End Sub


    Private Sub moAccounts_AccountComplete(ByVal poAccounts As T4.Api.AccountList.UpdateList) Handles moAccounts.AccountComplete

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New AccountCompleteDelegate(AddressOf AccountComplete), poAccounts)
        Else
            AccountComplete(poAccounts)
        End If
    End Sub

    Private Delegate Sub AccountCompleteDelegate(ByVal poAccounts As T4.Api.AccountList.UpdateList)

    ''' <summary>
    ''' Completed accounts are only counted while subscribing. The bar value is clamped to Maximum,
    ''' which SubscribeAccounts set to the account count. With 4 accounts, a fifth event shows "5 of
    ''' 4" in the label but leaves the bar at 4.
    ''' </summary>
    Private Sub AccountComplete(ByVal poAccounts As AccountList.UpdateList)

        Try
            If mblnSubscribeToAccounts Then
                If Not moAccounts Is Nothing Then
                    miAccountsLoadedCount += 1
                    prgProgress.Value = Math.Min(miAccountsLoadedCount, prgProgress.Maximum)
                    lblProgress.Text = String.Format(String.Concat(ResourceManager.GetResourceString("Loading Account Data"), "... {0} of {1}"), miAccountsLoadedCount, moAccounts.Count)
                    lblProgress.Refresh()
                End If
            End If

        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::AccountComplete Error: " & ex.ToString, "Error")
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Writes LastUser under the current user's key for menServer, opening the key writable and
    ''' creating it when it is missing. A server type outside the four cases leaves moReg as
    ''' Nothing, so SetValue throws, the empty Catch absorbs it, and nothing is stored.
    ''' </summary>
    Private Sub SaveUsername(ByVal psUsername As String)
        'Save settings for next time the user logs in.

        Try
            Dim moReg As RegistryKey
            Dim moRegKey As RegistryKey

            moRegKey = Microsoft.Win32.Registry.CurrentUser
            moReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    moReg = moRegKey.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SIM
                    moReg = moRegKey.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.TEST
                    moReg = moRegKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.MIRROR
                    moReg = moRegKey.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            If moReg Is Nothing Then
                Select Case menServer
                    Case APIServerType.LIVE
                        moReg = moRegKey.CreateSubKey(gcsRegLiveKeyPath)
                    Case APIServerType.SIM
                        moReg = moRegKey.CreateSubKey(gcsRegSimKeyPath)
                    Case APIServerType.TEST
                        moReg = moRegKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.MIRROR
                        moReg = moRegKey.CreateSubKey(gcsRegMirrorKeyPath)
                End Select
            End If

            moReg.SetValue("LastUser", psUsername)
            moReg.Close()

        Catch ex As Exception
            'Just ignore problems.
        End Try
    End Sub

    ''' <summary>
    ''' Reads LastUser read-only from the same per-server key. A missing key or an unlisted server
    ''' type leaves loReg as Nothing, so GetValue throws and the Catch returns an empty string.
    ''' </summary>
    Private Function GetLastUsername() As String
        Dim lsTmp As String = ""
        Dim loReg As Microsoft.Win32.RegistryKey
        Dim loRegKey As Microsoft.Win32.RegistryKey

        Try
            loRegKey = Microsoft.Win32.Registry.CurrentUser
            loReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    loReg = loRegKey.OpenSubKey(gcsRegLiveKeyPath)
                Case APIServerType.SIM
                    loReg = loRegKey.OpenSubKey(gcsRegSimKeyPath)
                Case APIServerType.TEST
                    loReg = loRegKey.OpenSubKey(gcsRegTestKeyPath)
                Case APIServerType.MIRROR
                    loReg = loRegKey.OpenSubKey(gcsRegMirrorKeyPath)
            End Select

            lsTmp = loReg.GetValue("LastUser", "")
            loReg.Close()

        Catch ex As Exception
            lsTmp = ""
        End Try

        Return lsTmp

    End Function

    ''' <summary>
    ''' Uses the same open-or-create pattern as SaveUsername and stores the culture name under
    ''' LastCultureName. It is called from LoginSuccess only when a culture item is selected.
    ''' </summary>
    Private Sub SaveLastCultureName(ByVal psLanguage As String)
        'Save settings for next time the user logs in.

        Try
            Dim moReg As RegistryKey
            Dim moRegKey As RegistryKey

            moRegKey = Microsoft.Win32.Registry.CurrentUser
            moReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    moReg = moRegKey.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SIM
                    moReg = moRegKey.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.TEST
                    moReg = moRegKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.MIRROR
                    moReg = moRegKey.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            If moReg Is Nothing Then
                Select Case menServer
                    Case APIServerType.LIVE
                        moReg = moRegKey.CreateSubKey(gcsRegLiveKeyPath)
                    Case APIServerType.SIM
                        moReg = moRegKey.CreateSubKey(gcsRegSimKeyPath)
                    Case APIServerType.TEST
                        moReg = moRegKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.MIRROR
                        moReg = moRegKey.CreateSubKey(gcsRegMirrorKeyPath)
                End Select
            End If

            moReg.SetValue("LastCultureName", psLanguage)
            moReg.Close()

        Catch ex As Exception
            'Just ignore problems.
        End Try
    End Sub

    ''' <summary>
    ''' Works like GetLastUsername but trims the value. InitDialog compares the result with the
    ''' current UI culture name.
    ''' </summary>
    Private Function GetLastCultureName() As String
        Dim lsTmp As String = ""
        Dim loReg As Microsoft.Win32.RegistryKey
        Dim loRegKey As Microsoft.Win32.RegistryKey

        Try
            loRegKey = Microsoft.Win32.Registry.CurrentUser
            loReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    loReg = loRegKey.OpenSubKey(gcsRegLiveKeyPath)
                Case APIServerType.SIM
                    loReg = loRegKey.OpenSubKey(gcsRegSimKeyPath)
                Case APIServerType.TEST
                    loReg = loRegKey.OpenSubKey(gcsRegTestKeyPath)
                Case APIServerType.MIRROR
                    loReg = loRegKey.OpenSubKey(gcsRegMirrorKeyPath)
            End Select

            lsTmp = Trim(loReg.GetValue("LastCultureName", ""))
            loReg.Close()

        Catch ex As Exception
            lsTmp = ""
        End Try

        Return lsTmp

    End Function

    ''' <summary>
    ''' Uses the same read pattern for LastFirm, and InitDialog trims the result. Any read failure
    ''' gives an empty firm, so the first Paint puts the focus on the firm box.
    ''' </summary>
    Private Function GetLastFirm() As String
        Dim lsTmp As String = ""
        Dim loReg As Microsoft.Win32.RegistryKey
        Dim loRegKey As Microsoft.Win32.RegistryKey

        Try
            loRegKey = Microsoft.Win32.Registry.CurrentUser
            loReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    loReg = loRegKey.OpenSubKey(gcsRegLiveKeyPath)
                Case APIServerType.SIM
                    loReg = loRegKey.OpenSubKey(gcsRegSimKeyPath)
                Case APIServerType.TEST
                    loReg = loRegKey.OpenSubKey(gcsRegTestKeyPath)
                Case APIServerType.MIRROR
                    loReg = loRegKey.OpenSubKey(gcsRegMirrorKeyPath)
            End Select

            lsTmp = loReg.GetValue("LastFirm", "")
            loReg.Close()

        Catch ex As Exception
            lsTmp = ""
        End Try

        Return lsTmp

    End Function

    ''' <summary>
    ''' Uses the same open-or-create pattern as SaveUsername for LastFirm, with the value taken from
    ''' moHost.Firm in LoginSuccess.
    ''' </summary>
    Private Sub SaveFirm(ByVal psFirm As String)
        'Save settings for next time the user logs in.

        Try
            Dim moReg As RegistryKey
            Dim moRegKey As RegistryKey

            moRegKey = Microsoft.Win32.Registry.CurrentUser
            moReg = Nothing

            Select Case menServer
                Case APIServerType.LIVE
                    moReg = moRegKey.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SIM
                    moReg = moRegKey.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.TEST
                    moReg = moRegKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.MIRROR
                    moReg = moRegKey.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            If moReg Is Nothing Then
                Select Case menServer
                    Case APIServerType.LIVE
                        moReg = moRegKey.CreateSubKey(gcsRegLiveKeyPath)
                    Case APIServerType.SIM
                        moReg = moRegKey.CreateSubKey(gcsRegSimKeyPath)
                    Case APIServerType.TEST
                        moReg = moRegKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.MIRROR
                        moReg = moRegKey.CreateSubKey(gcsRegMirrorKeyPath)
                End Select
            End If

            moReg.SetValue("LastFirm", psFirm)
            moReg.Close()

        Catch ex As Exception
            'Just ignore problems.
        End Try
    End Sub

    ''' <summary>
    ''' Connection timeout. Each tick moves the bar up by one until it reaches Maximum, and then the
    ''' pending Host is disposed and a failure is shown. Since Login starts the bar at 0, the wait
    ''' lasts about Maximum times the timer interval, both taken from the controls' settings.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick

        If prgProgress.Value = prgProgress.Maximum Then
            'Connection failed.
            tmrTimer.Stop()
            tmrTimer.Enabled = False

            'Destroy Host storage.
            If Not moHost Is Nothing Then
                ' Setting the WithEvents field to Nothing also detaches its handlers, so a late
                ' event from the disposed Host is not handled here.
                moHost.Dispose()
                moHost = Nothing
            End If

            ConnectFailed("Connection Failed")
        Else
            prgProgress.Value += 1
        End If

    End Sub

    ''' <summary>
    ''' Watchdog for account loading, ticking every 250 ms as set in SubscribeAccounts. It stops
    ''' itself first so a tick cannot overlap a slow pass, then restarts unless loading has
    ''' finished.
    ''' </summary>
    Private Sub tmrAccountLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAccountLoad.Tick
        Dim blnComplete As Boolean

        Try
            'Stop the timer.
            tmrAccountLoad.Stop()


            ' check to see if accounts are loading
            If Not moAccounts Is Nothing Then
                ' miAccountLoadPass counts consecutive ticks with no new AccountComplete event.
                ' Any progress resets it to zero and records the new count.
                If miLastAccountsLoadedCount = miAccountsLoadedCount Then
                    miAccountLoadPass += 1
                Else
                    miAccountLoadPass = 0
                    miLastAccountsLoadedCount = miAccountsLoadedCount
                End If

                ' check for complete or timeout
                If miAccountLoadPass >= (15000 / tmrAccountLoad.Interval) OrElse miAccountsLoadedCount = moAccounts.Count Then
                    ' process is stuck or are complete, terminate the process
                    blnComplete = True
                End If

                ' Loading is finished when every account has reported, or after 15000 / 250 = 60
                ' idle ticks, which is about 15 seconds without progress. With zero accounts the
                ' counts already match on the first tick, so the dialog hides after about 250 ms.
                If blnComplete Then
                    ' it is time to hide the form
                    tmrAccountLoad.Enabled = False
                    Me.Cursor = Cursors.Default

                    Me.Hide()
                Else
                    ' reset the timer and start again
                    tmrAccountLoad.Start()
                End If
            End If

        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("tmrAccountLoad_Tick Error: " & ex.ToString, "Error")
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Checks the input in order: firm, username, then the passwords for the current mode. It stops
    ''' at the first gap with a message and focus on that field. A new Host is only built, replacing
    ''' any earlier one, when blnLogin ends up true.
    ''' </summary>
    Private Sub Login()


        'Allow login process.
        Dim blnLogin As Boolean = False
        Dim lsNewPassword As String
        Dim lsComplexityDesc As String
        Dim lsPassword As String

        ' When the server picker is shown, as it is for GF2, the selected name is mapped back onto
        ' menServer before the Host is built. This also decides which registry key LoginSuccess
        ' writes to. A selection matching none of the names leaves menServer unchanged.
        If pnlServer.Visible Then
            Dim oSelected As String
            oSelected = CStr(cboServer.SelectedItem)
            If oSelected = APIServerType.LIVE.ToString Then
                menServer = APIServerType.LIVE
            ElseIf oSelected = APIServerType.SIM.ToString Then
                menServer = APIServerType.SIM
            ElseIf oSelected = APIServerType.TEST.ToString Then
                menServer = APIServerType.TEST
            ElseIf oSelected = APIServerType.MIRROR.ToString Then
                menServer = APIServerType.MIRROR
            End If


        End If


        If Trim(txtFirm.Text) <> "" Then
            If Trim(txtUsername.Text) <> "" Then

                lsPassword = ""
                lsNewPassword = ""

                ' Every text field is trimmed, so leading or trailing spaces in a password are
                ' never sent.
                If meLoginMode = LoginMode.Login Then
                    lsPassword = Trim(txtPassword.Text)
                    If lsPassword <> "" Then
                        blnLogin = True
                    Else
                        'Prompt for password.
                        MsgBox(ResourceManager.GetResourceString("Please enter your password"), MsgBoxStyle.Exclamation, Me.Text)
                        txtPassword.Select()
                    End If

                ElseIf meLoginMode = LoginMode.ChangePassword Then

                    lsPassword = Trim(txtOldPass.Text)
                    If lsPassword <> "" Then
                        ' The checks run in order: the two new entries must match, the new
                        ' password must differ from the current one, and it must pass the Host's
                        ' complexity check. Each failure clears both new boxes and focuses the
                        ' first one.
                        If Trim(txtNewPass.Text) <> Trim(txtNewPass2.Text) Then
                            'Password check not the same.
                            MsgBox(ResourceManager.GetResourceString("Your new passwords don't match") & ".  " & ResourceManager.GetResourceString("Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Password Change Failed"))
                            txtNewPass.Text = ""
                            txtNewPass2.Text = ""
                            txtNewPass.Select()
                        ElseIf Trim(txtNewPass.Text) = Trim(txtOldPass.Text) Then
                            ' new password cannot be the same as the existing password. 
                            MsgBox(ResourceManager.GetResourceString("Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString("Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Password Change Failed"))
                            txtNewPass.Text = ""
                            txtNewPass2.Text = ""
                            txtNewPass.Select()
                        Else
                            'Password change confirmed.

                            ' do password complexity check
                            lsComplexityDesc = ""
                            lsNewPassword = Trim(txtNewPass.Text)

                            ' The local complexity check needs a Host, which exists only when an
                            ' earlier attempt left one. Without a Host the check is skipped and
                            ' the new password goes straight to the server. A non-empty result
                            ' means rejection, and the Host's requirements text is shown.
                            If moHost IsNot Nothing Then
                                lsComplexityDesc = moHost.CheckPasswordComplexity(Trim(txtUsername.Text), lsNewPassword)
                            End If

                            If lsComplexityDesc = "" Then

                                blnLogin = True

                            Else

                                Dim lsPasswordDescriptionText As String
                                lsPasswordDescriptionText = moHost.GetPasswordComplexityDescriptionDisplay
                                If lsPasswordDescriptionText <> "" Then
                                    'Display the login prompt.
                                    MsgBox(lsPasswordDescriptionText, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Password Complexity Requirements"))
                                End If

                                txtNewPass.Text = ""
                                txtNewPass2.Text = ""
                                txtNewPass.Select()

                            End If

                        End If
                    Else
                        'Invalid old password.
                        MsgBox(ResourceManager.GetResourceString("Please enter your password"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Password Change Failed"))
                        txtOldPass.Select()
                    End If
                End If

                ' Switches to the progress view and starts tmrTimer before the Host is
                ' constructed, so the timeout is already running while the connection is made.
                ' mbFailed is cleared so the next failure report is shown.
                If blnLogin Then

                    Try
                        Me.Cursor = Cursors.AppStarting
                        lblProgress.Text = ResourceManager.GetResourceString("Connecting") & "..."
                        prgProgress.Value = 0
                        cmdOK.Enabled = False
                        fraPrompt.Visible = False
                        fraProgress.Visible = True
                        Me.Refresh()
                        mbFailed = False
                        tmrTimer.Start()

                        'Attempt to login.
                        'Destroy Host instance if it has already been created.
                        If Not moHost Is Nothing Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If

                        ' In change-password mode both passwords are passed, so one connection
                        ' authenticates with the current password and also sets the new one.
                        If meLoginMode = LoginMode.Login Then
                            moHost = New Host(menServer, msAppName, msAppLicense, Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword)
                        Else
                            ' login with the current password and set the new password
                            moHost = New Host(menServer, msAppName, msAppLicense, Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword, lsNewPassword)
                        End If

                    Catch ex As System.Exception
                        ' An exception from the constructor ends the attempt at once: the timer
                        ' stops, the Host is disposed, and a message is chosen by matching the
                        ' exception text. For unrecognised errors the full exception text is
                        ' shown.
                        tmrTimer.Stop()
                        tmrTimer.Enabled = False

                        'Destroy Host storage.
                        If Not moHost Is Nothing Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If

                        ' This branch matches only when ex.Message equals the translated resource
                        ' text plus a period, exactly as written.
                        If ex.Message = ResourceManager.GetResourceString("Error getting server config details") & "." Then
                            MsgBox(ResourceManager.GetResourceString("Firm") & " '" & Trim(txtFirm.Text) & "' or username does not exist or is currently unavailable.  Please try again.", MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Connection Failed") & ".")
                        ElseIf ex.Message.Contains("T4 is currently down for maintenance") Then
                            MsgBox(ResourceManager.GetResourceString(ex.Message), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Connection Failed") & ".")
                        Else
                            MsgBox(ResourceManager.GetResourceString("Error while connecting") & ": " & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Connection Failed"))
                        End If
                        ' Restores the input view, with focus on the firm box and its text
                        ' selected, and re-enables OK for another attempt.
                        Me.Cursor = Cursors.Default
                        mbFailed = True
                        txtFirm.Focus()
                        txtFirm.SelectAll()
                        cmdOK.Enabled = True
                        fraPrompt.Visible = True
                        fraProgress.Visible = False
                        Me.Refresh()
                        Exit Sub
                    End Try
                End If
            Else

                MsgBox(ResourceManager.GetResourceString("Please enter a username"), MsgBoxStyle.Exclamation, Me.Text)
                txtUsername.Select()

            End If
        Else

            MsgBox(ResourceManager.GetResourceString("Please enter a firm"), MsgBoxStyle.Exclamation, Me.Text)
            txtFirm.Select()

        End If
    End Sub

    ''' <summary>
    ''' Relies on moAccounts and moHost, which ProcessLogin sets. The bar's Maximum becomes the
    ''' account count that AccountComplete counts toward. tmrAccountLoad is started before the
    ''' subscribe loop, so the watchdog runs even if subscribing throws.
    ''' </summary>
    Private Sub SubscribeAccounts()
        'Subscribe to all accounts.

        With tmrAccountLoad
            .Interval = 250
            .Enabled = True
        End With

        With prgProgress
            .Minimum = 0
            .Maximum = moAccounts.Count
            .Value = 0
        End With

        lblProgress.Text = String.Concat(ResourceManager.GetResourceString("Loading Account Data"), "...")
        lblProgress.Refresh()

        Try
            Dim oAccount As Account

            tmrAccountLoad.Start()

            ' Every account is subscribed while the Host's lock is held. Finally releases the lock
            ' with the same label whether the loop completes or throws.
            moHost.EnterLock("frmLogin::SubscribeAccounts")

            For Each oAccount In moAccounts
                'Subscribe to all accounts.
                oAccount.Subscribe()
            Next

        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::SubscribeAccounts Error: " & ex.ToString, "Error")
            End If
        Finally
            moHost.ExitLock("frmLogin::SubscribeAccounts")
        End Try
    End Sub

    ' translate screen text
    Protected Sub InitializeScreenText()
        ' Every caption is read through ResourceManager, so the text follows the thread culture
        ' set by ApplyCulture. The labels use the FWLabel format and the progress text uses
        ' FWEllipsis.
        Try
            cmdOK.Text = ResourceManager.GetResourceString("OK")
            cmdCancel.Text = ResourceManager.GetResourceString("Cancel")
            lblNewPassword.Text = ResourceManager.GetResourceString("New Password", ResourceStringFormatType.FWLabel)
            lblConfirmPassword.Text = ResourceManager.GetResourceString("Confirm Password", ResourceStringFormatType.FWLabel)
            lblCurrentPassword.Text = ResourceManager.GetResourceString("Current Password", ResourceStringFormatType.FWLabel)
            lblUserName.Text = ResourceManager.GetResourceString("User Name", ResourceStringFormatType.FWLabel)
            lblPassword.Text = ResourceManager.GetResourceString("Password", ResourceStringFormatType.FWLabel)
            lblFirm.Text = ResourceManager.GetResourceString("Firm", ResourceStringFormatType.FWLabel)
            lblSystem.Text = ResourceManager.GetResourceString("System", ResourceStringFormatType.FWLabel)
            fraProgress.Text = ResourceManager.GetResourceString("Progress", ResourceStringFormatType.FWLabel)
            lblProgress.Text = ResourceManager.GetResourceString("Connecting", ResourceStringFormatType.FWEllipsis)
            Me.Text = ResourceManager.GetResourceString("Login")
            fraPrompt.Text = ResourceManager.GetResourceString("Please enter your username and password")
        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("InitializeScreenText Error: " & ex.ToString, "Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The requirements text comes from the Host. With no Host yet, the call throws and is only
    ''' traced, so nothing is shown.
    ''' </summary>
    Private Sub llComplexity_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked
        'display password complexity requirements.

        Try
            Dim lsPasswordDescriptionText As String
            lsPasswordDescriptionText = moHost.GetPasswordComplexityDescriptionDisplay
            If lsPasswordDescriptionText <> "" Then
                'Display the login prompt.
                MsgBox(lsPasswordDescriptionText, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString("Password Complexity Requirements"))
            End If

        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::llComplexity_LinkClicked Error: " & ex.ToString, "Error")
            End If
        End Try


    End Sub


    ''' <summary>
    ''' Any selection change, whether made by the user or by InitDialog restoring the saved culture,
    ''' reapplies the culture and retranslates the form.
    ''' </summary>
    Private Sub cboLanguages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCultureName.SelectedIndexChanged
        Try
            ApplyCulture()


        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("cboLanguages_SelectedIndexChanged Error: " & ex.ToString, "Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets both the UI culture and the formatting culture of the current thread to the selected
    ''' item, so later number and date formatting on this thread follows it as well. With no
    ''' selection, only the texts are refreshed.
    ''' </summary>
    Private Sub ApplyCulture()
        ' updates the thread culture and dispatches to InitializeScreenText for text translation
        Try
            If cboCultureName.SelectedItem IsNot Nothing Then
                Dim ltmItem As CultureItem

                ltmItem = cboCultureName.SelectedItem

                System.Threading.Thread.CurrentThread.CurrentUICulture = ltmItem.CultureInfo
                System.Threading.Thread.CurrentThread.CurrentCulture = ltmItem.CultureInfo
            End If


            InitializeScreenText()
        Catch ex As Exception
            If goSwitchTrace.TraceError = True Then
                Trace.WriteLine("frmLogin::ApplyCulture Error: " & ex.ToString, "Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The culture button is enabled only while the combo is hidden. Nothing here hides the combo
    ''' again, so once it is shown the button stays disabled.
    ''' </summary>
    Private Sub cboCultureName_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboCultureName.VisibleChanged
        cmdCultureName.Enabled = Not cboCultureName.Visible
    End Sub

    ''' <summary>
    ''' Shows the language combo with its first sorted item selected. When that changes the
    ''' selection, SelectedIndexChanged applies the culture at once.
    ''' </summary>
    Private Sub cmdCultureName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCultureName.Click
        cboCultureName.SelectedIndex = 0
        cboCultureName.Visible = True

    End Sub

    ''' <summary>
    ''' Focus is passed on to OK, so the culture button never keeps keyboard focus.
    ''' </summary>
    Private Sub cmdCultureName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCultureName.GotFocus
        cmdOK.Focus()
    End Sub


End Class
