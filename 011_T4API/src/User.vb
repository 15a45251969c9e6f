Imports T4.Messages


''' <summary>
''' Login state for one user. Master users log in through GetLoginMaster. Other users log in
''' through InitialiseConnectionData on each connect.
''' </summary>
Public Class User

  '*****************************************************************************
  'Login object
  '
  'Change:
  '12/12/2008 - Created
  '*****************************************************************************

#Region " Variables "
  Private moHost As Host
  Private msUsername As String
  ''' <summary>
  ''' The passwords are kept so that every reconnect can log in again with the same credentials.
  ''' </summary>
  Private msPassword As String
  Private msNewPassword As String
  Private msUserID As String
  Private msRoles As String
  ''' <summary>
  ''' Stays True until the first successful login response. It decides whether user settings are
  ''' requested and when LoginSuccess is raised.
  ''' </summary>
  Private mbFirstLogin As Boolean = True
  ''' <summary>
  ''' luUnknownError here means no login has been attempted yet. ResetLoginAttempt sets it back to
  ''' this value.
  ''' </summary>
  Private menLoginResult As LoginResult = LoginResult.luUnknownError
  Private moUserSettings As New Xml.XmlDocument
  Private mbMaster As Boolean = False
  Private moAccountList As AccountList
  Private msServerName As String = ""
  Private mbPwdComplexity As Boolean
  Private miPwdExpireDays As Integer
  Private miPwdHistoryDays As Integer
  Private mdPwdExpiresAt As DateTime
#End Region

#Region " Events "
  Public Event LoginSuccess(ByVal poUser As User)
  Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)
  Public Event PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult)
#End Region

#Region " Properties "
  Public ReadOnly Property Username() As String
    Get
      Return msUsername
    End Get
  End Property
  Public ReadOnly Property UserID() As String
    Get
      Return msUserID
    End Get
  End Property
  ''' <summary>
  ''' msRoles is pipe-bounded, so the result has empty first and last entries. For example "|A|B|"
  ''' gives "", "A", "B", "". Before login, Split returns one empty string.
  ''' </summary>
  Public ReadOnly Property Roles() As String()
    Get
      'Convert to an array
      Return Split(msRoles, "|")
    End Get
  End Property
  Public Overloads Function IsInRole(ByVal psRole As String) As Boolean
    Dim lbHasRole As Boolean = False

    'We can only test existing roles if the user is logged on
    If msUserID <> "" Then

      lbHasRole = IsInRole(msRoles, psRole)

    End If

    Return lbHasRole

  End Function
  Friend Shared Overloads Function IsInRole(ByVal psRoles As String, ByVal psRole As String) As Boolean
    Dim lbHasRole As Boolean = False

    'The role name must be exactly what the user has been assigned from the SQL core. 
    'The role is bounded by pipes so that "Role1" is not inadvertantly found in "Role10"
    lbHasRole = (InStr(psRoles, "|" & Trim(psRole) & "|", Microsoft.VisualBasic.CompareMethod.Text) > 0)

    Return lbHasRole

  End Function
  Public ReadOnly Property LoginResult() As LoginResult
    Get
      Return menLoginResult
    End Get
  End Property
  Public Property UserSettings() As Xml.XmlDocument
    Get
      Return moUserSettings
    End Get
    Set(ByVal value As Xml.XmlDocument)
      moUserSettings = value
    End Set
  End Property
  Public ReadOnly Property Master() As Boolean
    Get
      Return mbMaster
    End Get
  End Property
  Public ReadOnly Property Accounts() As AccountList
    Get
      Return moAccountList
    End Get
  End Property
Public ReadOnly Property ServerName() As String
Get
	Return (msServerName)
End Get
End Property
  Public ReadOnly Property PwdComplexity() As Boolean
    Get
      Return mbPwdComplexity
    End Get
  End Property
  Public ReadOnly Property PwdExpireDays() As Integer
    Get
      Return miPwdExpireDays
    End Get
  End Property
  Public ReadOnly Property PwdHistoryDays() As Integer
    Get
      Return miPwdHistoryDays
    End Get
  End Property
  Public ReadOnly Property PwdExpiresAt() As DateTime
    Get
      Return mdPwdExpiresAt
    End Get
  End Property
#End Region

#Region " Create / Destroy "
  ''' <summary>
  ''' The account list keeps a reference back to this user.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String, ByVal pbMaster As Boolean)

    'Setup references
    moHost = poHost
    'Store details for the login
    msUsername = psUsername
    msPassword = psPassword
    msNewPassword = psNewPassword
    mbMaster = pbMaster

    'Create the account list object
    moAccountList = New AccountList(moHost, Me)

  End Sub
#End Region

#Region " Messaging "
  'Obtain a MsgLogin for a login to the master interface
  Friend Function GetLoginMaster() As MsgLogin

    Dim loMsg As MsgLogin

    'Setup the login msg
    loMsg = moHost.GenerateLoginMessage()
    loMsg.Username = msUsername
    loMsg.Password = msPassword

    'Only change the password if a new password file has been passed in
    'And its different to the last used password 
    If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
      loMsg.NewPassword = msNewPassword
    Else
      loMsg.NewPassword = ""
    End If

    'First login for the additional interface has to be a master login
    'In order to convey the AboutT4 information
    loMsg.FirstLogin = mbFirstLogin
    loMsg.AdditionalUser = False
    loMsg.APISystem = APISystem.apiMaster

    GetLoginMaster = loMsg

  End Function

  'Connection to the T4 system has been made or re-established so
  'start login process.
  Friend Sub InitialiseConnectionData()

    ' Master users send nothing here; their login message comes from GetLoginMaster. The send
    ' result is ignored.
    If Not mbMaster Then

      If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("User::InitialiseConnectionData Logging in [{0}]", msUsername), Tracing.Category.Component)

      Dim loMsg As MsgLogin

      'Setup the login msg
      loMsg = moHost.GenerateLoginMessage()
      loMsg.Username = msUsername
      loMsg.Password = msPassword

      'Only change the password if a new password file has been passed in
      'And its different to the last used password 
      If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
        loMsg.NewPassword = msNewPassword
      Else
        loMsg.NewPassword = ""
      End If

      loMsg.FirstLogin = mbFirstLogin
      'Flag that this is additional user on an additional interface
      loMsg.AdditionalUser = True

      moHost.SendMessage(loMsg, False)

    End If

  End Sub

  Friend Sub DeInitialiseConnectionData()

    If Not mbMaster Then

    End If

  End Sub

  'Reset the login attempt prior to finding a new server to login to
  Friend Sub ResetLoginAttempt(ByVal psPassword As String, ByVal psNewPassword As String)

    'This gets called when a Master user moves to a different server
    'due to a Disconnect and subsequent redirect.  AllowUserLogin 
    'raises an event.  If it is listened for by any object, we don't
    'want the user to receive another event from the previous server.
    'Reset the login result to indicate that this login hasn't been attempted yet
    '(Ie don't raise AllowUserLogin event again)

    msPassword = psPassword
    ' mbFirstLogin is not reset here. After a redirect, success raises LoginSuccess at once and
    ' does not request settings again.
    msNewPassword = psNewPassword

    menLoginResult = LoginResult.luUnknownError

  End Sub

  'Process the response to a login attempt
  Friend Sub ProcessLoginResponse(ByVal poMessage As MsgLoginResponse)

    'Get the response data 
    msUserID = poMessage.UserID
    msRoles = poMessage.Roles
    menLoginResult = CType(poMessage.Result, LoginResult)
    msServerName = poMessage.ServerName
    mbPwdComplexity = poMessage.PwdComplexity
    miPwdExpireDays = poMessage.PwdExpireDays
    miPwdHistoryDays = poMessage.PwdHistoryDays
    mdPwdExpiresAt = poMessage.PwdExpiresAt

    'If login succeeded
    If poMessage.Result = LoginResult.luSuccess _
    AndAlso msUserID <> "" Then

      If goSwitchTrace.TraceInfo Then Trace.WriteLine("User::ProcessLoginResponse Login Succeeded for " & msUsername, Tracing.Category.Component)

      'Update the password to be the last used password
      If msNewPassword <> "" Then
        msPassword = msNewPassword
        msNewPassword = ""
      End If

      'If this isn't the first login then we don't request user settings 
      'it is assumed that we already have them from the first login.  
      'Raise the event indicating that we are logged in
      If Not mbFirstLogin Then
        'Event procedure should send a request for user settings!
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("User::ProcessLoginResponse raising LoginSuccess", Tracing.Category.Component)
        RaiseEvent LoginSuccess(Me)

      Else

        moHost.Brand.SetBrandName(poMessage.BrandName)

        'Request our saved user settings
        Dim loSetMsg As New MsgUserSettings
        loSetMsg.UserID = msUserID
        ' An empty Settings asks the server to send the saved settings.
        loSetMsg.Settings = ""     'This is the signal to the backend to send us our settings
        moHost.SendMessage(loSetMsg, False)

        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("User::ProcessLoginResponse Success, waiting for settings", Tracing.Category.Component)

      End If
      ' Cleared on both branches, so only one login ever takes the settings path.
      mbFirstLogin = False

      'Get the list of other users that availabe to login to the API
      Dim loList As New MsgAccountList
      loList.UserID = msUserID
      moHost.SendMessage(loList, False)

    Else

      'Otherwise, login has failed so raise the failure event
      If goSwitchTrace.TraceError Then Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & menLoginResult.ToString & "] for " & msUsername, Tracing.Category.Component)

      'Cause the connection to the backend system to close
      If mbMaster Then
        moHost.Disconnect()
      End If

      If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("User::ProcessLoginResponse raising LoginFailure", Tracing.Category.Component)
      RaiseEvent LoginFailure(Me, poMessage.Result)

    End If

  End Sub


  'Process the response to a change password attempt
  Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Messages.MsgChangePasswordResponse)

    'Do we need to keep password for resubscription?
    If poMessage.Result = LoginResult.luSuccess Then

      If goSwitchTrace.TraceInfo Then Trace.WriteLine("User::ProcessChangePasswordResponse Change password Succeeded for " & msUsername, Tracing.Category.Component)
      If msNewPassword <> "" Then
        msPassword = msNewPassword
        msNewPassword = ""
      End If

    End If

    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("User::ProcessChangePasswordResponse raising PasswordChangeResponse", Tracing.Category.Component)
    RaiseEvent PasswordChangeResponse(Me, poMessage.Result)

  End Sub

  'Process the setttings message
  Friend Sub ProcessUserSettings(ByVal poMessage As MsgUserSettings)

    'Do we have any settings?
    If poMessage.Settings <> "" Then
      'Load the settings into our object
      Try
        moUserSettings.LoadXml(poMessage.Settings)
      Catch ex As Exception
        If goSwitchTrace.TraceError Then Trace.WriteLine("User::ProcessUserSettings Error parsing xml: " & ex.ToString & vbNewLine & poMessage.Settings, Tracing.Category.Error)
      End Try
    End If

    'We are now (finally!) logged on so raise the live event.
    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("User::ProcessUserSettings raising LoginSuccess", Tracing.Category.Component)
    RaiseEvent LoginSuccess(Me)

  End Sub

  'Process the account list sent by the backend
  Friend Sub ProcessAccountList(ByVal poMessage As Messages.MsgAccountList)
    moAccountList.Message(poMessage)
  End Sub

  'Process the account list sent by the backend
  Friend Sub ProcessAccountList2(ByVal poMessage As Messages.MsgAccountList2)
    moAccountList.Message(poMessage)
  End Sub

  'Process an account list complete message
  Friend Sub ProcessAccountListComplete(ByVal poMessage As Messages.MsgAccountListComplete)
    moAccountList.Message(poMessage)
    ' A master user also forwards completion to the host's account list.
    If mbMaster Then
      moHost.Accounts.Message(poMessage)
    End If
  End Sub

#End Region

#Region " Public Methods "
  'Save the user settings
  Public Function SaveUserSettings() As Boolean

    Dim lbOK As Boolean

    ' InnerXml of 1,000,000 characters or more is not sent, and False is returned.
    If moUserSettings.InnerXml.Length < 1000000 Then

      'Create a message to save the users settings
      Dim loMsg As New MsgUserSettings
      loMsg.UserID = msUserID
      loMsg.Settings = moUserSettings.InnerXml

      'Send the message
      lbOK = moHost.SendMessage(loMsg, True)

    Else

      lbOK = False

    End If

    Return lbOK

  End Function
  'Send a request to the backend to change our password
  Public Function ChangePassword(ByVal psOldPassword As String, ByVal psNewPassword As String) As String
    ' Returns "" when the request was sent, not when the password was changed. The outcome
    ' arrives through PasswordChangeResponse.
    If Me.LoginResult = LoginResult.luSuccess Then
      'If loginResult is success, then the user is logged in. Check passwords complexity if switched on
      'Return a string containing level of complexity of password when it does not meet requirement
      Dim lsComplexity As String = Me.CheckPasswordComplexity(Me.Username, psNewPassword)
      If lsComplexity = "" Then
        'If complexity required is met, send message to password via MsgChangePassword
        msNewPassword = psNewPassword
        Dim loMsg As New MsgChangePassword
        loMsg.UserID = Me.UserID
        loMsg.Password = psOldPassword
        loMsg.NewPassword = psNewPassword
        If moHost.SendMessage(loMsg, False) = True Then
          Return ""
        Else
          Return "Not connected"
        End If
      Else
        'If complexity required is not met
        Return lsComplexity
      End If
    Else
      Return "User not logged in"
    End If
  End Function
  'Check if new password meets complexity requirement
  Public Function CheckPasswordComplexity(ByVal psUsername As String, ByVal psNewPassword As String) As String
    ' An empty string means the password meets the requirement; ChangePassword relies on this.
    Return Password.CheckComplexity(psNewPassword, psUsername, Me.PwdComplexity)
  End Function
  'Returns a document for users to take note of that describes the set of criteria for password
  Public Function GetPasswordComplexityDescription() As Xml.XmlDocument
    Return Password.ComplexityDescription(Me.PwdComplexity, Me.PwdExpireDays, Me.PwdHistoryDays)
  End Function
  'Same, but return a displayable string
  Public Function GetPasswordComplexityDescriptionDisplay() As String
    Return Password.ComplexityDescriptionDisplay(Me.PwdComplexity, Me.PwdExpireDays, Me.PwdHistoryDays)
  End Function

#End Region


End Class
