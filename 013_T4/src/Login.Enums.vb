''' <summary>
''' Integer codes for signing in: LoginResult gives the outcome of one login attempt and LoginState
''' gives the current connection condition. LoginResult lists its distinct values first, then extra
''' names that reuse them, so several names compare equal.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=true)>
Public Enum LoginResult As Integer
    Unknown = -1
    Success
    Failed
    ApplicationNotValid
    FirmNotAllowed
    UserNotAllowed
    IncorrectVersion
    LoggedInElsewhere
    Logout
    UnexpectedDisconnect
    Unauthorized
    UnexpectedError
    RoleNotSupported
    APIMessageBacklog
    ServerMessageBacklog
    PasswordExpired
    ''' <summary>
    ''' PasswordExpired is 14, so 15 is unused; the values from here are 16, 17 and 18.
    ''' </summary>
    PasswordChangeFailed = 16
    PasswordAlreadyUsed
    LockedOut
    ''' <summary>
    ''' Aliases add no new values: luUnknownError is -1, while ResultOK and InvalidUser are 0 and 1.
    ''' Enum.ToString on a shared value may return either name, so compare values, not strings.
    ''' </summary>
    luUnknownError = Unknown
    luSuccess = Success
    ResultOK = Success
    InvalidUser = Failed
    Failure = Failed
    ConnectionProblem = UnexpectedDisconnect
    NotConnected = UnexpectedDisconnect
    NoResponseFromServer = APIMessageBacklog
    NewVersionRequired = IncorrectVersion
    Client_Out_Of_Date_No_Login = IncorrectVersion
    ResultPasswordExpired = PasswordExpired
    Current_Password_Expired = PasswordExpired
    ResultPasswordChangeFailed = PasswordChangeFailed
    SetPassword_Failed_Complexity_Check = PasswordChangeFailed
    ResultPasswordReused = PasswordAlreadyUsed
    SetPassword_Already_Used = PasswordAlreadyUsed
    User_LockOut = LockedOut
End Enum

''' <summary>
''' Unlike LoginResult, Unknown here is 0, so an unset LoginState reads as Unknown, while an unset
''' LoginResult reads as Success.
''' </summary>
Public Enum LoginState As Integer
    Unknown
    OutOfActiveTime
    Starting
    Stopping
    LoggedInOK
    LoginFailed
    Stopped
    SomeLoggedInOK
    LoggedInOKPrimary
    LoggedInOKBackup
    DriverFailure
    DelayingStart
    NoActiveTimes
End Enum
