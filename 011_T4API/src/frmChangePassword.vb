Imports System.Resources

''' <summary>
''' Modal dialog for changing the signed-in user's password. Display returns True only after the
''' server reports ResultOK.
''' </summary>
Friend Class frmChangePassword
    Inherits System.Windows.Forms.Form

    'Delegate and event declarations...
    Delegate Sub PasswordChangeResponseDelegate(ByVal poUser As T4.API.User, ByVal penResult As LoginResult)
    
    '--------------------------------------------------------------------------------
    'Member variables
    '--------------------------------------------------------------------------------

    Private WithEvents moUser As T4.API.User

    ''' <summary>
    ''' Returned by Display; set only on a ResultOK response.
    ''' </summary>
    Private mblnPasswordChanged As Boolean = False
    ''' <summary>
    ''' Cleared on the first paint so later repaints leave focus where the user moved it.
    ''' </summary>
    Private mbFirstPaint As Boolean = True
    Private moHost As Host
    
    '--------------------------------------------------------------------------------
    'Form methods
    '--------------------------------------------------------------------------------

    '----------------------------------------------------------------------------
    'Purpose :  Initialize the form and screen text for change password
    'Inputs  :  <None>
    '----------------------------------------------------------------------------
    Sub New()
        MyBase.New()
        
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitForm() call.
        initializeScreenText()

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Handle the display of the change password form
    'Inputs  :  poHost - Host object
    '           poUser - User object
    'Notes   :  moUser must be set before referencing the user object
    '----------------------------------------------------------------------------
    Public Function Display(ByVal poHost As Host, ByVal poUser As User) As Boolean

        Try

            moHost = poHost
            ' Assigning the WithEvents field attaches the PasswordChangeResponse handler. It must
            ' be set before the dialog is shown, since ChangePassword and the response handler
            ' both use it.
            moUser = poUser
            InitDialog()

            Me.ShowDialog()

            ' ShowDialog blocks until the form is closed or hidden. The flag is set only by a
            ' ResultOK response. If an exception is caught, the function ends without Return and
            ' yields False.
            Return mblnPasswordChanged

        Catch oEx As Exception

            Trace.WriteLine("frmChangePassword::Display Error: " & oEx.ToString, "Error")

        End Try

    End Function

    '----------------------------------------------------------------------------
    'Purpose :  Initialize the screen text
    'Inputs  :  <None>
    '----------------------------------------------------------------------------
    Private Sub InitDialog()

        ' Runs on every Display call, after the constructor has set the same texts.
        Me.Text = ResourceManager.GetResourceString("Change Password")
        fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Initially select first text box
    'Inputs  :  <Standard>
    'Notes   :  This code needs to happen during a Paint event because by calling
    '           Me.Controls(), Me.ContainsFocus is false until one of the form's
    '           controls receives focus (ie. the first text box) but the Paint
    '           event occurs before the form receives focus.
    '----------------------------------------------------------------------------
    Private Sub frmChangePassword_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        If mbFirstPaint Then
            mbFirstPaint = False
            txtCurrentPass.Select()
        End If

    End Sub

    '--------------------------------------------------------------------------------
    'Events - client generated
    '--------------------------------------------------------------------------------

    '----------------------------------------------------------------------------
    'Purpose :  Process request to change password
    'Inputs  :  sender - object firing event
    '           e      - event arguments
    '----------------------------------------------------------------------------
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ChangePassword()

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Cancel the change password process
    'Inputs  :  sender - object firing event
    '           e      - event arguments
    '----------------------------------------------------------------------------
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' Hiding ends ShowDialog; the flag stays as it was, so Display returns False unless a
        ' change already succeeded.
        Me.Hide()

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Process enter key for change password request in the new
    '           password fields
    'Inputs  :  sender - object firing event
    '           e      - event arguments
    '----------------------------------------------------------------------------
    Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNewPass.KeyPress, txtNewPass2.KeyPress

        ' Enter submits only from the two new-password fields, not from the current-password
        ' field.
        If e.KeyChar = Chr(Keys.Enter) Then
            ChangePassword()
        End If

    End Sub


    '--------------------------------------------------------------------------------
    'Events - server generated
    '--------------------------------------------------------------------------------

    '----------------------------------------------------------------------------
    'Purpose :  Handles password change response from server
    '           Allows user to change password
    'Inputs  :  poUser - user object
    '           penResult - Login result
    'Notes   :  The password must conform to the password adminstration requirements.
    '           Possible values for the password change:
    '           luType = ok
    '                  = user entered wrong version of password policy
    '                  = password has expired
    '                  = password change failed                    
    '----------------------------------------------------------------------------
    Private Sub moUser_PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult) Handles moUser.PasswordChangeResponse

        ' The response can be raised off the UI thread. BeginInvoke needs a window handle, so it
        ' marshals only once the handle exists and otherwise calls the handler directly.
        ' BeginInvoke returns at once, so the raising thread never waits on the message box.
        If Me.IsHandleCreated Then
            Me.BeginInvoke(New PasswordChangeResponseDelegate(AddressOf PasswordChangeResponse), New Object() {poUser, penResult})
        Else
            PasswordChangeResponse(poUser, penResult)
        End If

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Handles password change response from server in GUI thread
    '           Allows user to change password
    'Inputs  :  poUser - user object
    '           penResult - Login result
    'Notes   :  The password must conform to the password adminstration requirements.
    '           Possible values for the password change:
    '           luType = ok
    '                  = user entered wrong version of password policy
    '                  = password has expired
    '                  = password change failed                    
    '----------------------------------------------------------------------------
    Private Sub PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult)

        Dim sPrompt As String = "", sTitle As String = ""
        Dim stcCtl As Control = Nothing

        If penResult = LoginResult.ResultOK Then
            MsgBox(ResourceManager.GetResourceString("Your password has been changed") & ".", CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), ResourceManager.GetResourceString("Password Changed"))
            mblnPasswordChanged = True
            ' Closing ends ShowDialog, so Display returns the flag just set.
            Me.Close()

        Else

            ' Layout is suspended while several fields are cleared together.
            Me.SuspendLayout()
            pnlChangePass.SuspendLayout()

            ' Results not listed here leave sPrompt empty and stcCtl Nothing, so no message is
            ' shown and focus does not move.
            Select Case penResult

                ' All three fields are cleared because the current password itself has to be
                ' entered again.
                Case LoginResult.ResultPasswordExpired

                    sTitle = ResourceManager.GetResourceString("Password Expired")
                    sPrompt = ResourceManager.GetResourceString("Your current password has expired") & "."
                    txtCurrentPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    stcCtl = txtCurrentPass

                ' The current password is kept; only the reused new password is cleared.
                Case LoginResult.ResultPasswordReused

                    sTitle = ResourceManager.GetResourceString("Password Change Failed")
                    sPrompt = ResourceManager.GetResourceString("The new password you have entered has already been used") & "."
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    stcCtl = txtNewPass

                Case LoginResult.ResultPasswordChangeFailed

                    sTitle = ResourceManager.GetResourceString("Password Change Failed")
                    ' Read the new password for the complexity check before it is cleared below.
                    ' If it passes, the failure is put down to a wrong current password.
                    sPrompt = moHost.CheckPasswordComplexity(poUser.Username, Trim(txtNewPass.Text))
                    If sPrompt = "" Then
                        sPrompt = ResourceManager.GetResourceString("Be sure you have specified the correct current password") & "."
                    End If
                    txtCurrentPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    stcCtl = txtCurrentPass

            End Select

            pnlChangePass.ResumeLayout()
            Me.ResumeLayout()

            If sPrompt <> "" Then
                ' TopMost is dropped while the message box is up so it is not kept behind this
                ' topmost dialog, then restored.
                TopMost = False
                MsgBox(sPrompt, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), sTitle)
                TopMost = True
            End If
            If Not (stcCtl Is Nothing) Then
                stcCtl.Select()
            End If

        End If

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Process request to change password, sends request to db server,
    '           new password cannot match any of the previous ones
    'Inputs  :  <None>
    '----------------------------------------------------------------------------
    Private Sub ChangePassword()

	    ' Set only when every local check passes; only then is the request sent.
	    Dim bContinue As Boolean = False
        Dim sNewPassword As String
        Dim sOldPassword As String
        Dim sError As String

        Try

            'Always blank out the new password if the change password fails
            sNewPassword = ""
            ' Leading and trailing spaces are ignored in all three fields. A current password of
            ' only spaces counts as empty.
            sOldPassword = Trim(txtCurrentPass.Text)

            If sOldPassword <> "" Then

                ' The mismatch check runs before the same-as-current check, and both compare
                ' trimmed text.
                If Trim(txtNewPass.Text) <> Trim(txtNewPass2.Text) Then
                    MsgBox(ResourceManager.GetResourceString("Your new passwords don't match") & ".  " & ResourceManager.GetResourceString("Try again."), CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Change Failed"))
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    txtNewPass.Select()
                    
                ElseIf Trim(txtNewPass.Text) = Trim(txtCurrentPass.Text) Then
                    MsgBox(ResourceManager.GetResourceString("Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString("Try again."), CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Change Failed"))
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    txtNewPass.Select()

                Else

                    sNewPassword = Trim(txtNewPass.Text)
                    ' An empty string means the password passes. The specific error text is not
                    ' shown; the general requirements are shown instead. If that description is
                    ' empty, no message appears but the fields are still cleared.
                    sError = moHost.CheckPasswordComplexity(moUser.Username, sNewPassword)

                    If sError = "" Then
                        bContinue = True
                    Else
                        Dim sPasswordComplexify As String
                        sPasswordComplexify = moHost.GetPasswordComplexityDescriptionDisplay
                        If sPasswordComplexify <> "" Then
                            MsgBox(sPasswordComplexify, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Complexity Requirements"))
                        End If
                        txtNewPass.Text = ""
                        txtNewPass2.Text = ""
                        txtNewPass.Select()
                    End If

                End If

            Else

                MsgBox(ResourceManager.GetResourceString("Please enter your password"), CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Change Failed"))
                txtCurrentPass.Select()

            End If

            If bContinue Then

                Dim sTemp As String

                ' A non-empty return is reported at once. Otherwise nothing is shown here and the
                ' outcome comes through PasswordChangeResponse.
                sTemp = moUser.ChangePassword(sOldPassword, sNewPassword)

                If Not sTemp = "" Then
                    MsgBox(ResourceManager.GetResourceString("Password Change Failed") & " (" & sTemp & ")", CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Change Failed"))
                End If

            End If

        Catch oEx As Exception

            ' Errors are only traced; the dialog stays open for another try.
            Trace.WriteLine("frmChangePassword::ChangePassword Error: " & oEx.ToString, "Error")

        End Try

    End Sub

    '----------------------------------------------------------------------------
    'Purpose :  Initialize the screen text
    'Inputs  :  <none>
    '----------------------------------------------------------------------------
    Protected Sub initializeScreenText()

        cmdOK.Text = ResourceManager.GetResourceString("OK")
        cmdCancel.Text = ResourceManager.GetResourceString("Cancel")
        fraPrompt.Text = ResourceManager.GetResourceString("Prompt")
        lblNewPass.Text = ResourceManager.GetResourceString("New Password") & ":"
        lblNewPass2.Text = ResourceManager.GetResourceString("Confirm Password") & ":"
        lblCurrentPass.Text = ResourceManager.GetResourceString("Current Password") & ":"

        Me.Text = ResourceManager.GetResourceString("Login")
        Me.Text = ResourceManager.GetResourceString("Change Password")
        fraPrompt.Text = ResourceManager.GetResourceString("Please enter a new password")

    End Sub


    '----------------------------------------------------------------------------
    'Purpose :  Process click of the password complexity label
    'Inputs  :  sender - object firing event
    '           e      - event arguments
    '----------------------------------------------------------------------------
    Private Sub llComplexity_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked

        Try

            Dim sPrompt As String
            sPrompt = moHost.GetPasswordComplexityDescriptionDisplay
            If sPrompt <> "" Then
                MsgBox(sPrompt, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), ResourceManager.GetResourceString("Password Complexity Requirements"))
            End If

        Catch oEx As Exception

            ' Traced only when the error switch is on, unlike the other handlers, which trace
            ' unconditionally.
            If goSwitchTrace.TraceError Then Trace.WriteLine("frmChangePassword::llComplexity_LinkClicked Error: " & oEx.ToString, "Error")

        End Try

    End Sub

End Class
