''' <summary>
''' Modal dialog that lets the user pick one or several accounts from the host's account list and
''' hands the choice back to the caller. DisplaySingle or DisplayMultiple loads the list and
''' preselects the caller's defaults. It then blocks in ShowDialog until OK, Cancel, a double-click
''' or closing the window hides the form, and mbOK decides what is returned; without OK the caller's
''' defaults come back unchanged. While the dialog is open, AccountList events refill the list or
''' replace updated accounts, queued onto the UI thread with BeginInvoke once the window handle
''' exists.
''' </summary>
Friend Class frmAccountPicker

    ''' <summary>
    ''' Set True only by OK or a double-click and reset to False before each ShowDialog; it decides
    ''' whether the list's selection or the caller's default is returned.
    ''' </summary>
    Private mbOK As Boolean
    Private moHost As Host

    Private WithEvents moAccounts As AccountList

    ''' <summary>
    ''' Signature used to queue AccountDetails onto the UI thread, with the update list passed as
    ''' its single argument.
    ''' </summary>
    Private Delegate Sub AccountDetailsDelegate(ByVal poAccounts As AccountList.UpdateList)

    ' constructor

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call
        ' to initialize Screen text
        initializeScreenText()
    End Sub

    '--------------------------------------------------------------------------------
    '   Event Handlers.
    '--------------------------------------------------------------------------------
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        mbOK = False
        Me.Hide()

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        mbOK = True
        Me.Hide()

    End Sub

    ''' <summary>
    ''' A double-click acts like OK and accepts whatever is selected at that moment.
    ''' </summary>
    Private Sub lstAccount_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAccount.DoubleClick
        mbOK = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from moAccounts and drops any current selection; it also runs each time
    ''' the account list reports completion, so defaults chosen earlier can be lost then.
    ''' </summary>
    Private Sub DisplayAccounts()
        Dim loAccount As Account

        lstAccount.Items.Clear()
        For Each loAccount In moAccounts
            lstAccount.Items.Add(loAccount)
        Next loAccount

    End Sub

    Private Sub SelectAccount(ByRef poAccount As Account)

        If poAccount IsNot Nothing Then
            Try
                lstAccount.SelectedItem = poAccount
            Catch
                ' ignore any exceptions resulting from invalid selections
            End Try
        End If

    End Sub

    ''' <summary>
    ''' IndexOf gives -1 for an account that is not in the list, and SetSelected then throws; the
    ''' empty Catch skips that default and keeps marking the rest.
    ''' </summary>
    Private Sub SelectAccounts(ByRef poAccounts As ArrayList)

        Dim miIndex As Integer
        Dim loAccount As Account

        If poAccounts IsNot Nothing Then
            For miIndex = 0 To poAccounts.Count - 1
                loAccount = DirectCast(poAccounts.Item(miIndex), Account)
                If loAccount IsNot Nothing Then
                    Try
                        lstAccount.SetSelected(lstAccount.Items.IndexOf(loAccount), True)
                    Catch
                        ' ignore any exceptions resulting from invalid selections
                    End Try
                End If
            Next miIndex
        End If

    End Sub

    ''' <summary>
    ''' Returns the selected account on OK, which is Nothing if no row is selected, or poDefault on
    ''' Cancel or when the window is closed. Close runs only after the selection has been read.
    ''' </summary>
    Friend Function DisplaySingle(ByRef poHost As Host, ByRef poDefault As Account) As Account

        Text = ResourceManager.GetResourceString("Account Picker")
        lblPrompt.Text = ResourceManager.GetResourceString("Please select an Account", ResourceStringFormatType.Command1)
        lstAccount.SelectionMode = SelectionMode.One

        moHost = poHost
        moAccounts = poHost.Accounts

        DisplayAccounts()
        SelectAccount(poDefault)

        mbOK = False
        TopMost = True
        ShowDialog()
        If mbOK Then
            DisplaySingle = DirectCast(lstAccount.SelectedItem, Account)
        Else
            DisplaySingle = poDefault
        End If
        Close()

    End Function

    ''' <summary>
    ''' Same flow as DisplaySingle but with extended multi-select; on OK the SelectedItems are
    ''' copied into a new ArrayList before Close, otherwise the caller's list is handed back as it
    ''' was.
    ''' </summary>
    Public Function DisplayMultiple(ByRef poHost As Host, ByRef poDefault As ArrayList) As ArrayList


        Dim loSelectedAccounts As ArrayList
        Dim loAccount As Account

        Text = ResourceManager.GetResourceString("Account Picker")
        lblPrompt.Text = ResourceManager.GetResourceString("Please select Accounts", ResourceStringFormatType.Command1)
        lstAccount.SelectionMode = SelectionMode.MultiExtended

        moHost = poHost
        moAccounts = poHost.Accounts

        DisplayAccounts()
        SelectAccounts(poDefault)

        mbOK = False
        TopMost = True
        ShowDialog()
        If mbOK Then
            loSelectedAccounts = New ArrayList
            For Each loAccount In lstAccount.SelectedItems
                loSelectedAccounts.Add(loAccount)
            Next loAccount
            DisplayMultiple = loSelectedAccounts
        Else
            DisplayMultiple = poDefault
        End If
        Close()

    End Function

    '--------------------------------------------------------------------------------
    '   Event Handlers.
    '--------------------------------------------------------------------------------
    Private Sub moAccounts_AccountListComplete(ByVal poAccounts As AccountList) Handles moAccounts.AccountListComplete

        ' BeginInvoke needs a window handle, so before the form has one the list is filled
        ' directly on the calling thread.
        If IsHandleCreated Then
            BeginInvoke(New Windows.Forms.MethodInvoker(AddressOf DisplayAccounts))
        Else
            DisplayAccounts()
        End If

    End Sub
    Private Sub moAccounts_AccountDetails(ByVal poAccounts As AccountList.UpdateList) Handles moAccounts.AccountDetails

        If IsHandleCreated Then
            BeginInvoke(New AccountDetailsDelegate(AddressOf AccountDetails), New Object() {poAccounts})
        Else
            AccountDetails((poAccounts))
        End If

    End Sub

    ''' <summary>
    ''' Each updated account is removed and added again so the list shows its refreshed text, and it
    ''' is reselected if it was selected; a re-added account moves to the index Items.Add returns.
    ''' Accounts not yet listed are simply added.
    ''' </summary>
    Private Sub AccountDetails(ByVal poAccounts As AccountList.UpdateList)

        Dim loAccount As Account
        Dim lbSelected As Boolean

        Try
            For Each loAccount In poAccounts
                lbSelected = False
                If lstAccount.Items.Contains(loAccount) Then
                    lbSelected = lstAccount.SelectedItems.Contains(loAccount)
                    lstAccount.Items.Remove(loAccount)
                End If
                If lbSelected Then
                    lstAccount.SetSelected(lstAccount.Items.Add(loAccount), True)
                Else
                    lstAccount.Items.Add(loAccount)
                End If
            Next
        Catch ex As Exception
            ' Catching exception that rises up when user logs out of the trading app when account detail
            ' message arrives from the server and is processed asynchronously. The expection says that
            ' lstAccount.Items cannot be modified when it is being accesed. I could not reproduce the issue,
            ' hopefully this will handle it.
        End Try

    End Sub

    Protected Sub initializeScreenText()
        cmdOK.Text = ResourceManager.GetResourceString("OK")
        cmdCancel.Text = ResourceManager.GetResourceString("Cancel")
    End Sub

End Class
