''' <summary>
''' Holds the API's User objects and is the point through which server login, password, settings and
''' account-list messages reach them. Users are added by LoginUser or CreateMasterUser and stored
''' under their upper-cased username. A second table keyed by UserID is filled only when a login
''' response names the user, and the other Process methods look users up there. Login success and
''' failure events from each User are raised again here. Callers lock the list through EnterLock and
''' ExitLock, whose lock object depends on the host's locking mode.
''' </summary>
Public Class UserList
    Implements ICollection

    ''' <summary>
    ''' Raised from LoginSuccessHandler, which is attached to every User this list creates.
    ''' </summary>
    Public Event LoginSuccess(ByVal poUser As User)
    Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)

    ''' <summary>
    ''' Keyed by UCase of the username, so "trader" and "TRADER" map to the same entry. It can also
    ''' be read by position.
    ''' </summary>
    Private moHA As New HashArrayList()
    ''' <summary>
    ''' UserID to User map, filled only in ProcessLoginResponse. Until a user's login response
    ''' arrives, messages routed by UserID cannot find that user.
    ''' </summary>
    Private moHashID As New Hashtable
    Private moHost As Host
    ''' <summary>
    ''' Used as the lock only when the host is not in Host locking mode; see SyncRoot.
    ''' </summary>
    Private ReadOnly moSyncRoot As Object = New Object()


    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub


    ''' <summary>
    ''' Takes the list lock only in TreeBeneath mode. The Finally block tests the same condition, so
    ''' the exit pairs with the enter as long as the mode does not change meanwhile.
    ''' </summary>
    Friend Sub InitialiseConnectionData()

        Try
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("UserList::InitialiseConnectionData")
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("UserList::InitialiseConnectionData Requesting User details", "API")

            Dim loUser As User
            For Each loUser In moHA
                loUser.InitialiseConnectionData()
            Next

        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("UserList::InitialiseConnectionData")
        End Try
    End Sub


    ''' <summary>
    ''' Mirrors InitialiseConnectionData, calling DeInitialiseConnectionData on every stored user
    ''' under the same lock rule.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()

        Try
            If (moHost.Locking = Host.LockingMode.TreeBeneath) Then EnterLock("UserList::DeInitialiseConnectionData")

            Dim loUser As User
            For Each loUser In moHA
                loUser.DeInitialiseConnectionData()
            Next

        Finally
            If moHost.Locking = Host.LockingMode.TreeBeneath Then ExitLock("UserList::DeInitialiseConnectionData")
        End Try
    End Sub


    Friend Function CreateMasterUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User
        'Used for master login (sysuser login) via Host.CreateMasterUser only

        Dim loUser As User
        Dim lsUsername As String
        Dim lsNewPassword As String
        Dim lsPassword As String

        ' Left keeps at most 20 characters and returns shorter strings whole. A 25-character name
        ' is therefore stored and looked up by its first 20 characters.
        lsUsername = Left(psUsername, 20)
        lsPassword = Left(psPassword, 20)
        lsNewPassword = Left(psNewPassword, 20)

        ' Looks up by the truncated name, so two names sharing their first 20 characters resolve
        ' to the same User.
        loUser = Me.Item(lsUsername)

        ' An existing user is returned untouched, and the supplied passwords are ignored. Unlike
        ' LoginUser, a new master user is not initialised here.
        If loUser Is Nothing Then
            loUser = New User(moHost, lsUsername, lsPassword, lsNewPassword, True)
            AddHandler loUser.LoginSuccess, AddressOf Me.LoginSuccessHandler
            AddHandler loUser.LoginFailure, AddressOf Me.LoginFailureHandler
            moHA.Add(loUser, UCase(loUser.Username))
        End If
        Return loUser
    End Function

    Public Function LoginUser(ByVal psUsername As String, ByVal psPassword As String) As User
        ' Same as the three-argument overload with an empty new password.
        Return LoginUser(psUsername, psPassword, "")
    End Function

    Public Function LoginUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User

        Dim loUser As User
        Dim lsUsername As String
        Dim lsNewPassword As String
        Dim lsPassword As String

        ' Truncated exactly as in CreateMasterUser, so both paths find the same entry for a given
        ' name.
        lsUsername = Left(psUsername, 20)
        lsPassword = Left(psPassword, 20)
        lsNewPassword = Left(psNewPassword, 20)

        loUser = Me.Item(lsUsername)


        ' A new user is created with False where CreateMasterUser passes True. It is registered
        ' and wired to the event handlers before InitialiseConnectionData starts the login.
        If loUser Is Nothing Then
            loUser = New User(moHost, lsUsername, lsPassword, lsNewPassword, False)
            AddHandler loUser.LoginSuccess, AddressOf Me.LoginSuccessHandler
            AddHandler loUser.LoginFailure, AddressOf Me.LoginFailureHandler
            moHA.Add(loUser, UCase(loUser.Username))
            loUser.InitialiseConnectionData()
        ElseIf loUser.LoginResult Then
            loUser.ResetLoginAttempt(lsPassword, psNewPassword)
            loUser.InitialiseConnectionData()
        End If
        Return loUser
    End Function


    Friend Sub ProcessLoginResponse(ByVal poMessage As Messages.Message)

        Dim loUser As User
        Dim loLoginResponse As Messages.MsgLoginResponse

        ' Implicit narrowing from Message; this relies on the caller routing only login responses
        ' here.
        loLoginResponse = poMessage

        ' Found by username, since the UserID table cannot hold this user before its first login
        ' response.
        loUser = Me.Item(loLoginResponse.UserName)

        If Not loUser Is Nothing Then
            loUser.ProcessLoginResponse(loLoginResponse)
            ' The UserID is read after the User has processed the response. Empty IDs are not
            ' registered. The Contains check stops Hashtable.Add from throwing on a repeat
            ' response, and the first registration is kept.
            If loUser.UserID <> "" Then
                If Not moHashID.Contains(loUser.UserID) Then
                    moHashID.Add(loUser.UserID, loUser)
                End If
            End If
        Else
            ' A response for an unknown username is only traced and otherwise dropped.
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessLoginResponse User object not found for username: [{0}]", loLoginResponse.UserName), "Error")
        End If
    End Sub

    Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Messages.Message)

        ' CType throws InvalidCastException if a message of another type is routed here. The same
        ' holds for the other Process methods.
        Dim loChangePasswordResponse As Messages.MsgChangePasswordResponse = CType(poMessage, Messages.MsgChangePasswordResponse)

        ' Returns Nothing when no login response has yet registered this UserID, and the message
        ' is then only traced.
        Dim loUser As User = GetUserByID(loChangePasswordResponse.UserID)

        If (loUser IsNot Nothing) Then
            loUser.ProcessChangePasswordResponse(loChangePasswordResponse)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessChangePasswordResponse User object not found for UserID: [{0}]", loChangePasswordResponse.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessUserSettings(ByVal poMessage As Messages.Message)

        Dim loUserSettingsResponse As Messages.MsgUserSettings = CType(poMessage, Messages.MsgUserSettings)

        Dim loUser As User = GetUserByID(loUserSettingsResponse.UserID)

        If (loUser IsNot Nothing) Then
            loUser.ProcessUserSettings(loUserSettingsResponse)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessUserSettings User object not found for UserID: [{0}]", loUserSettingsResponse.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessAccountList(ByVal poMessage As Messages.Message)

        Dim loAccountListMessage As Messages.MsgAccountList = CType(poMessage, Messages.MsgAccountList)

        Dim loUser As User = GetUserByID(loAccountListMessage.UserID)

        If (loUser IsNot Nothing) Then
            loUser.ProcessAccountList(loAccountListMessage)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessAccountList User object not found for UserID: [{0}]", loAccountListMessage.UserID), "Error")
        End If
    End Sub

    ''' <summary>
    ''' Same routing as ProcessAccountList, for the MsgAccountList2 message type.
    ''' </summary>
    Friend Sub ProcessAccountList2(ByVal poMessage As Messages.Message)

        Dim loAccountListMessage As Messages.MsgAccountList2 = CType(poMessage, Messages.MsgAccountList2)

        Dim loUser As User = GetUserByID(loAccountListMessage.UserID)

        If (loUser IsNot Nothing) Then
            loUser.ProcessAccountList2(loAccountListMessage)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessAccountList2 User object not found for UserID: [{0}]", loAccountListMessage.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessAccountListComplete(ByVal poMessage As Messages.Message)

        Dim loAccountListCompleteMessage As Messages.MsgAccountListComplete = CType(poMessage, Messages.MsgAccountListComplete)

        Dim loUser As User = GetUserByID(loAccountListCompleteMessage.UserID)

        If (loUser IsNot Nothing) Then
            loUser.ProcessAccountListComplete(loAccountListCompleteMessage)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("UserList::ProcessAccountListComplete User object not found for UserID: [{0}]", loAccountListCompleteMessage.UserID), "Error")
        End If
    End Sub

    ''' <summary>
    ''' Forwards the User's event so callers can subscribe once on the list instead of on each user.
    ''' </summary>
    Private Sub LoginSuccessHandler(ByVal poUser As User)
        RaiseEvent LoginSuccess(poUser)
    End Sub

    Private Sub LoginFailureHandler(ByVal poUser As User, ByVal penReason As LoginResult)
        RaiseEvent LoginFailure(poUser, penReason)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As User
        Get
            ' Positional access into the HashArrayList's ordering.
            Return moHA.Item(index)
        End Get
    End Property


    Default Public ReadOnly Property Item(ByVal UserName As String) As User
        Get
            ' Upper-cased to match the key used when adding, but not truncated. A name over 20
            ' characters passed here will not match its stored entry.
            Return moHA.Item(UCase(UserName))
        End Get
    End Property

    Public Function Contains(ByVal UserName As String) As Boolean
        Return moHA.Contains(UCase(UserName))
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Count = moHA.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moHA.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns a Hashtable built by the HashArrayList rather than a new UserList.
    ''' </summary>
    Public Function Clone() As Hashtable
        Return moHA.CloneHash
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            ' Always False; callers must lock via EnterLock or SyncRoot themselves.
            IsSynchronized = False
        End Get
    End Property

    Public Function GetUserByID(ByVal psUserID As String) As User
        Dim loUser As User
        ' Hashtable.Item returns Nothing for an unknown ID and throws ArgumentNullException if
        ' psUserID is Nothing.
        loUser = moHashID.Item(psUserID)
        Return loUser
    End Function


#Region "Locking"
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            ' In Host mode the list shares the host's lock, so host message routers and list
            ' callers exclude each other. Otherwise the list's own object is used.
            If moHost.Locking = Host.LockingMode.Host Then
                'Host locks for lookup from host message routers (Using Host lock)
                Return moHost.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property

    Private Function TryEnterLock() As Boolean
        Return TryEnterLock("")
    End Function

    ''' <summary>
    ''' Never waits: the traced path passes a zero timeout and the untraced path uses the
    ''' single-argument TryEnter, which also returns at once. The caller must call ExitLock only
    ''' when True is returned.
    ''' </summary>
    Private Function TryEnterLock(ByVal psTag As String) As Boolean
        Dim lbLocked As Boolean

        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("UserList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", _
                                  System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")

            ' Times the attempt; an entry taking more than 1 ms is logged under the Warning
            ' category instead of API.
            Dim loTimer As New PerformanceTimer(True)
            lbLocked = Threading.Monitor.TryEnter(SyncRoot, 0)
            If lbLocked Then
                Trace.WriteLine(String.Format("UserList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", _
                                        System.Threading.Thread.CurrentThread.GetHashCode.ToString, _
                                        System.Threading.Thread.CurrentThread.Name, _
                                        psTag, _
                                        Convert.ToInt32(loTimer.StopMilliseconds)), _
                                            CType(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"), String))
            Else
                Trace.WriteLine(String.Format("UserList::TryEnterLock Thread [{0}, {1}] Tag [{2}] Failed Lock, wait: {3}ms", _
                                        System.Threading.Thread.CurrentThread.GetHashCode.ToString, _
                                        System.Threading.Thread.CurrentThread.Name, _
                                        psTag, _
                                        Convert.ToInt32(loTimer.StopMilliseconds)), "Warning")
            End If
        Else
            lbLocked = Threading.Monitor.TryEnter(SyncRoot)
        End If

        Return lbLocked
    End Function

    Public Sub EnterLock()
        EnterLock("")
    End Sub

    ''' <summary>
    ''' Blocks until SyncRoot is free. Monitor is re-entrant, so the same thread may nest calls, but
    ''' each one needs its own ExitLock.
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("UserList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", _
                                      System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")

            Dim loTimer As New PerformanceTimer(True)
            Threading.Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("UserList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", _
                                    System.Threading.Thread.CurrentThread.GetHashCode.ToString, _
                                    System.Threading.Thread.CurrentThread.Name, _
                                    psTag, _
                                    Convert.ToInt32(loTimer.StopMilliseconds)), _
                                        CType(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"), String))
        Else
            Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Monitor.Exit throws SynchronizationLockException if the current thread does not hold
    ''' SyncRoot. Exits must match enters made in the same locking mode.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)

        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("UserList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", _
                                      System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), "API")
            Dim loTimer As New PerformanceTimer(True)
            Threading.Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("UserList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", _
                                    System.Threading.Thread.CurrentThread.GetHashCode.ToString, _
                                    System.Threading.Thread.CurrentThread.Name, _
                                    psTag, _
                                    Convert.ToInt32(loTimer.StopMilliseconds)), _
                                        CType(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API"), String))
        Else
            Threading.Monitor.Exit(SyncRoot)
        End If

    End Sub
#End Region

End Class
