' Shows a modal picker that lets the user choose one contract, one market, or a list of markets
' from a tree of exchanges, contracts, strategy groups and markets. Each Display function sets the
' mode and defaults, builds the tree and blocks in ShowDialog; the OK, Cancel and double-click
' handlers set mbOK and hide the form, and the function then reads the result from the tree or the
' selected-items list. The tree fills lazily and possibly off the UI thread: exchange, contract
' and market lists either are complete already or raise completion events, which are marshalled
' back with BeginInvoke. Contract nodes get a placeholder child in the markets view, so their
' markets are loaded only when the node is expanded. A timer and a checkbox rebuild the tree
' whenever the search text or the description option changes.
Imports System.Runtime.InteropServices

Friend Class frmContractPicker
	Inherits System.Windows.Forms.Form

#Region "Windows API calls and structures"

	''' <summary>
	''' Overlays one 32-bit integer with two 16-bit halves so a message parameter can be packed from
	''' separate words; with LoWord at offset 0 on a little-endian machine, LoWord = 1 and HiWord =
	''' 120 give LongValue = 120 * 65536 + 1 = 7864321.
	''' </summary>
	<StructLayout(LayoutKind.Explicit)> _
	Private Structure DWord
		<FieldOffset(0)> Public LongValue As Integer
		<FieldOffset(0)> Public LoWord As Short
		<FieldOffset(2)> Public HiWord As Short
	End Structure

    ''' <summary>
    ''' Sends a message synchronously to a window handle; used only to pass the search box's wheel
    ''' input on to the tree view.
    ''' </summary>
    Private Declare Ansi Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As _
      Integer, ByVal wParam As Integer, _
    ByVal lParam As Integer) As Long

#End Region

#Region "Private - enum DisplayModeType"

    ''' <summary>
    ''' Chooses which radio buttons are shown, how wide the tree is, what the Display function
    ''' returns and how double-clicks behave.
    ''' </summary>
    Private Enum DisplayModeType As Integer
        Contract = 0
        MarketList = 1
        Market = 2
	End Enum

#End Region

#Region "Private Member Variables"

    ''' <summary>
    ''' Set by OK, Cancel and accepting double-clicks, and read once ShowDialog returns; True means
    ''' the user accepted.
    ''' </summary>
    Private mbOK As Boolean
    Private meDisplayMode As DisplayModeType = DisplayModeType.Contract
    ''' <summary>
    ''' Supplies the exchange list through MarketData; it must be set before InitExchanges runs,
    ''' which each Display function ensures.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Declared WithEvents so the exchange list's completion event reaches
    ''' moExchanges_ExchangeListComplete.
    ''' </summary>
    Private WithEvents moExchanges As ExchangeList
    ''' <summary>
    ''' Contract node whose markets are being loaded; while it is not Nothing, BeforeExpand refuses
    ''' to expand any other contract, so one market load runs at a time.
    ''' </summary>
    Private moExpandingNode As TreeNode
    ''' <summary>
    ''' Each default is cleared once its node has been highlighted, so later rebuilds of the tree do
    ''' not select it again.
    ''' </summary>
    Private moDefaultContract As Contract
    Private moDefaultMarket As Market
    ''' <summary>
    ''' Filter for which exchanges are shown; a value of -1 cast to ContractType acts as a wildcard
    ''' that lets every exchange through.
    ''' </summary>
    Private moContractTypes As New List(Of ContractType)

    ''' <summary>
    ''' Fore colours mark the tree level: contracts, markets, strategy groups and option expiry
    ''' groups.
    ''' </summary>
    Private moContractColor As Color = Color.Blue
    Private moMarketColor As Color = Color.Green
    Private moStrategyColor As Color = Color.DarkRed
    Private moExpiryColor As Color = Color.DarkOrange

    Private mbAddActiveMarket As Boolean = False

    ''' <summary>
    ''' Search text used by the last timer-driven rebuild; the timer compares against it so it
    ''' rebuilds only when the text changes.
    ''' </summary>
    Private msLastSearch As String = ""

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Runs after InitializeComponent, because the captions it sets belong to controls that are
        ' created there.
        initializeScreenText()

    End Sub

#End Region

#Region "Public Actions"

    ''' <summary>
    ''' Single-market mode: returns the market on the selected node if the user clicks OK, or
    ''' poDefault if the user cancels or clicks OK with nothing selected. If the selected node's Tag
    ''' is not a Market (for example a contract or exchange node), the cast throws and the result is
    ''' Nothing.
    ''' </summary>
    Friend Function DisplayMarket(ByRef poHost As Host, ByRef poDefault As Market) As Market

        Text = ResourceManager.GetResourceString("Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString("Please select a market", ResourceStringFormatType.Inline)
        meDisplayMode = DisplayModeType.Market
        fraList.Visible = False
        moHost = poHost
        ' The selection frame is hidden in this mode, so the tree is widened out to the frame's
        ' right edge.
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultMarket = poDefault
        moContractTypes.Clear()
        ' The wildcard entry shows exchanges of every contract type.
        moContractTypes.Add(CType(-1, ContractType))

        ' SetupToolbar must run before InitExchanges, because building the tree reads the radio
        ' buttons to decide whether to show anything and whether to add market placeholders.
        SetupToolbar()

        InitExchanges()

        mbOK = False

        TopMost = True
        ' Blocks until a handler hides the form; Close afterwards releases it.
        ShowDialog()

        DisplayMarket = poDefault

        If mbOK Then

            Dim loSelectedNode As TreeNode = tvwContracts.SelectedNode

            If Not loSelectedNode Is Nothing Then
                Try
                    DisplayMarket = CType(loSelectedNode.Tag, Market)
                Catch loEx As Exception
                    DisplayMarket = Nothing
                End Try
            End If

        End If


        Close()

    End Function

    ''' <summary>
    ''' Multi-market mode: the user builds up lstSelected from the tree, starting with the
    ''' non-Nothing entries of poDefault. OK returns a new list holding the selected items in list
    ''' order; Cancel returns poDefault unchanged. poFindMarket is used only to expand and highlight
    ''' its market in the tree.
    ''' </summary>
    Friend Function DisplayMarketMulti(ByRef poHost As Host, ByRef poDefault As ArrayList, Optional ByRef poFindMarket As Market = Nothing) As ArrayList

        Text = ResourceManager.GetResourceString("Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString("Please select a contract", ResourceStringFormatType.Inline)
        meDisplayMode = DisplayModeType.MarketList
        fraList.Visible = True
        moHost = poHost
        moDefaultMarket = poFindMarket
        moContractTypes.Clear()
        moContractTypes.Add(CType(-1, ContractType))

        ' The tree ends where the visible selection frame begins.
        tvwContracts.Width = fraList.Left - tvwContracts.Left

        SetupToolbar()

        InitExchanges()

        SelectDefaultMarkets(poDefault)

        mbOK = False

        TopMost = True
        ShowDialog()

        DisplayMarketMulti = poDefault

        If mbOK Then

            Dim loSelectedMarkets As New ArrayList
            Dim loItem As Market
            For lnCount As Integer = 0 To lstSelected.Items.Count - 1
                loItem = CType(lstSelected.Items.Item(lnCount), Market)
                loSelectedMarkets.Add(loItem)
            Next lnCount

            DisplayMarketMulti = loSelectedMarkets

        End If

        Close()

    End Function

    ''' <summary>
    ''' Single-contract mode; the result rules match DisplayMarket. A non-Nothing poContractTypes
    ''' list is stored by reference and used as the exchange filter; Nothing means all types are
    ''' shown.
    ''' </summary>
    Friend Function DisplayContract(ByRef poHost As Host, ByRef poDefault As Contract, ByVal poContractTypes As List(Of ContractType)) As Contract

        Text = ResourceManager.GetResourceString("Contract Picker")
        lblPrompt.Text = ResourceManager.GetResourceString("Please select a contract", ResourceStringFormatType.Inline)
        meDisplayMode = DisplayModeType.Contract
        fraList.Visible = False
        moHost = poHost
        tvwContracts.Width = fraList.Left + fraList.Width
        moDefaultContract = poDefault
        If Not poContractTypes Is Nothing Then
            moContractTypes = poContractTypes
        Else
            moContractTypes.Clear()
            moContractTypes.Add(CType(-1, ContractType))
        End If

        SetupToolbar()

        InitExchanges()

        mbOK = False

        TopMost = True
        ShowDialog()

        DisplayContract = poDefault

        If mbOK Then

            Dim loSelectedNode As TreeNode = tvwContracts.SelectedNode

            If Not loSelectedNode Is Nothing Then
                Try
                    DisplayContract = CType(loSelectedNode.Tag, Contract)
                Catch loEx As Exception
                    DisplayContract = Nothing
                End Try
            End If

        End If

        Close()

    End Function

#End Region

#Region "Private Instance Code"

    ''' <summary>
    ''' Resets the radio buttons for the current mode. Market mode offers only Markets, MarketList
    ''' offers Contracts and Markets, and Contract mode offers only Contracts. Synthetics is always
    ''' hidden. These changes happen before the form is visible, so the CheckedChanged handlers do
    ''' not rebuild the tree here.
    ''' </summary>
    Private Sub SetupToolbar()

        rbSynthetics.Checked = False
        rbContracts.Checked = True
        rbMarkets.Checked = False

        rbSynthetics.Visible = False
        pnlSynthetics.Visible = False

        Select Case meDisplayMode
            Case DisplayModeType.Market
                rbContracts.Visible = False
                rbContracts.Checked = False
                rbMarkets.Visible = True
                rbMarkets.Checked = True
            Case DisplayModeType.MarketList
                rbContracts.Visible = True
                rbContracts.Checked = True
                rbMarkets.Visible = True
                pnlMarkets.Visible = True
            Case Else
                rbContracts.Visible = True
                rbContracts.Checked = True
                rbMarkets.Visible = False
                pnlMarkets.Visible = False
        End Select

    End Sub

    ''' <summary>
    ''' Starts a rebuild of the tree. If the exchange list is already complete it is built
    ''' synchronously; otherwise the busy cursor stays until the list's completion event fires and
    ''' runs ExchangeListComplete.
    ''' </summary>
    Private Sub InitExchanges()

        tvwContracts.Nodes.Clear()

        Me.Cursor = Cursors.AppStarting

        moExchanges = moHost.MarketData.Exchanges
        If moExchanges.Complete Then
            ExchangeListComplete()
        End If

    End Sub

    ''' <summary>
    ''' Seeds the selection list from the caller's defaults; Nothing entries are skipped and
    ''' duplicates are kept as given.
    ''' </summary>
    Private Sub SelectDefaultMarkets(ByVal phalDefault As ArrayList)

        Dim loMarket As Market

        lstSelected.Items.Clear()
        If Not phalDefault Is Nothing Then
            For lnCount As Integer = 0 To phalDefault.Count - 1
                loMarket = CType(phalDefault(lnCount), Market)
                If Not loMarket Is Nothing Then
                    lstSelected.Items.Add(loMarket)
                End If
            Next lnCount
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        mbOK = False
        Me.Hide()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        mbOK = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' The completion event may be raised on another thread, so the rebuild is queued onto the
    ''' form's UI thread; before the handle exists it runs directly.
    ''' </summary>
    Private Sub moExchanges_ExchangeListComplete(ByVal poExchangeList As ExchangeList) Handles moExchanges.ExchangeListComplete
        If Me.IsHandleCreated Then
            BeginInvoke(New MethodInvoker(AddressOf ExchangeListComplete))
        Else
            ExchangeListComplete()
        End If
    End Sub

    ''' <summary>
    ''' Adds one top-level node per exchange that passes the contract-type filter and is enabled and
    ''' permitted, then fills each node with contracts now or when its contract list completes. At
    ''' the end it expands the exchange of the default contract or, if there is none, the exchange
    ''' of the default market.
    ''' </summary>
    Private Sub ExchangeListComplete()

        Me.Cursor = Cursors.Default

        Dim loDefaultNode As TreeNode = Nothing
        ' The search text is trimmed and upper-cased once so that every comparison below is
        ' case-insensitive; for example " es " becomes "ES".
        Dim lsSearchText As String = txtSearch.Text.Trim.ToUpper
        Dim loColl As ArrayList = moExchanges.GetSortedList
        Dim loContracts As ContractList

        For Each loExchange As Exchange In loColl

            If moContractTypes.Contains(CType(-1, ContractType)) OrElse moContractTypes.Contains(loExchange.ContractType) Then

                If loExchange.Enabled AndAlso loExchange.HasPermission Then
                    If rbContracts.Checked OrElse rbMarkets.Checked Then

                        Dim loNewNode As New TreeNode

                        loNewNode.Text = loExchange.Description
                        loNewNode.Tag = loExchange

                        AddNode(tvwContracts.Nodes, loNewNode)

                        loContracts = loExchange.Contracts
                        If loContracts.Complete Then
                            ContractListComplete(loContracts)
                        Else
                            ' Removing the handler before adding it keeps exactly one subscription
                            ' per contract list, even when the tree is rebuilt several times
                            ' before that list completes.
                            RemoveHandler loContracts.ContractListComplete, AddressOf ContractListCompleteHandler
                            AddHandler loContracts.ContractListComplete, AddressOf ContractListCompleteHandler
                        End If

                        If Not String.IsNullOrEmpty(lsSearchText) Then
                            ' The child count is checked straight after the contracts are added,
                            ' so an exchange whose contracts are still loading also has no
                            ' children here and is removed while a search is active.
                            If loNewNode.Nodes.Count > 0 Then
                                loNewNode.Expand()
                            Else
                                ' If we've just expanded on a search term, then any exchanges
                                ' with no contracts matching the search term will be removed.
                                tvwContracts.Nodes.Remove(loNewNode)
                            End If
                        End If

                        If Not moDefaultContract Is Nothing Then
                            If loExchange.ExchangeID = moDefaultContract.ExchangeID Then
                                loDefaultNode = loNewNode
                            End If
                        ElseIf Not moDefaultMarket Is Nothing Then
                            If loExchange.ExchangeID = moDefaultMarket.Exchange.ExchangeID Then
                                loDefaultNode = loNewNode
                            End If
                        End If

                    End If
                End If
            End If

        Next loExchange

        If Not loDefaultNode Is Nothing Then
            loDefaultNode.Expand()
        End If

    End Sub

    Public Delegate Function AddNodeDelegate(ByVal poNode As TreeNode) As Integer

    ''' <summary>
    ''' When called from a worker thread once the handle exists, the Add is queued to the tree's
    ''' thread through a delegate that matches TreeNodeCollection.Add(TreeNode). The node is then
    ''' not yet in the collection when this returns. Otherwise the node is added immediately.
    ''' </summary>
    Private Sub AddNode(ByVal poNodes As TreeNodeCollection, ByVal poNode As TreeNode)
        Dim loArgs(0) As Object
        loArgs(0) = poNode

        If Me.InvokeRequired AndAlso Me.IsHandleCreated Then
            Dim loDeleg As New AddNodeDelegate(AddressOf poNodes.Add)
            tvwContracts.BeginInvoke(loDeleg, loArgs)
        Else
            poNodes.Add(poNode)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first direct child whose text matches exactly, or Nothing; used to reuse
    ''' strategy and expiry group nodes instead of creating duplicates.
    ''' </summary>
    Private Function FindNode(ByVal poNodes As TreeNodeCollection, ByVal psNodeText As String) As TreeNode
        For Each loNode As TreeNode In poNodes
            If loNode.Text = psNodeText Then
                Return loNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a top-level exchange node by reference identity of its Tag rather than by text, so
    ''' exchanges with the same description cannot be confused.
    ''' </summary>
    Private Function GetExchangeNode(ByVal poExchange As Exchange) As TreeNode
        For Each loNode As TreeNode In tvwContracts.Nodes
            If loNode.Tag Is poExchange Then
                Return loNode
            End If
        Next loNode
        Return Nothing
    End Function

    Public Delegate Sub ContractListCompleteDelegate(ByVal poContractList As ContractList)

    ''' <summary>
    ''' Marshals a contract list's completion onto the UI thread, in the same way as the exchange
    ''' handler.
    ''' </summary>
    Private Sub ContractListCompleteHandler(ByVal poContractList As ContractList)
        If Me.IsHandleCreated Then
            BeginInvoke(New ContractListCompleteDelegate(AddressOf ContractListComplete), _
              poContractList)
        Else
            ContractListComplete(poContractList)
        End If
    End Sub

    ''' <summary>
    ''' Adds the matching, enabled contracts of one exchange under that exchange's node; if the node
    ''' was pruned or never added, nothing is added. Exceptions are written to the trace log rather
    ''' than raised, because this can run from a queued callback.
    ''' </summary>
    Private Sub ContractListComplete(ByVal poContracts As ContractList)
        Try
            ' Unsubscribes first, so each subscription fills the node once, whichever path called
            ' this.
            RemoveHandler poContracts.ContractListComplete, AddressOf ContractListCompleteHandler

            Me.Cursor = Cursors.Default

            Dim loDefaultNode As TreeNode = Nothing
            Dim lsSearchText As String = txtSearch.Text.Trim.ToUpper
            Dim loColl As ArrayList = poContracts.GetSortedList

            If loColl.Count > 0 Then

                Dim loExchangeNode As TreeNode = GetExchangeNode(poContracts.Exchange)

                If Not loExchangeNode Is Nothing Then

                    Dim blnFoundDefault As Boolean = False

                    For Each loContract As Contract In loColl
                        If loContract.Enabled Then

                            ' Does contract match search parameters?

                            Dim blnMatched As Boolean = False

                            ' A contract matches when there is no search text, when its ID starts
                            ' with the text, or, with descriptions enabled, when its description
                            ' contains it anywhere. For example "ES" matches ID "ESZ", but it
                            ' matches a description "Big Test" only when the checkbox is ticked.
                            If String.IsNullOrEmpty(lsSearchText) Then
                                blnMatched = True
                            ElseIf loContract.ContractID.ToUpper.StartsWith(lsSearchText, StringComparison.Ordinal) Then
                                blnMatched = True
                            ElseIf chkIncDescriptions.Checked AndAlso _
                              loContract.Description.ToUpper.Contains(lsSearchText) Then
                                blnMatched = True
                            End If

                            If blnMatched Then

                                Dim loNewNode As New TreeNode
                                ' Node text is description, localised contract type, then the ID
                                ' in brackets, e.g. "Widget Future (WX)".
                                loNewNode.Text = loContract.Description & " " & ResourceManager.GetResourceEnumString(loContract.ContractType) & " (" & loContract.ContractID & ")"
                                loNewNode.Tag = loContract
                                loNewNode.ForeColor = moContractColor
                                If rbMarkets.Checked Then
                                    ' In the markets view a placeholder child makes the node
                                    ' expandable, so its markets are loaded only when BeforeExpand
                                    ' removes the placeholder.
                                    loNewNode.Nodes.Add("dummy")
                                End If

                                AddNode(loExchangeNode.Nodes, loNewNode)

                                If Not moDefaultContract Is Nothing Then
                                    If (loContract.ExchangeID = moDefaultContract.ExchangeID) AndAlso _
                                      (loContract.ContractID = moDefaultContract.ContractID) Then

                                        ' This is the one to highlight.
                                        tvwContracts.SelectedNode = loNewNode
                                        tvwContracts.SelectedNode.EnsureVisible()
                                        ' Cleared so that a later rebuild does not move the
                                        ' selection back to the default.
                                        moDefaultContract = Nothing
                                        blnFoundDefault = True

                                    End If
                                ElseIf Not moDefaultMarket Is Nothing Then
                                    If (loContract.ExchangeID = moDefaultMarket.Exchange.ExchangeID) AndAlso _
                                      (loContract.ContractID = moDefaultMarket.Contract.ContractID) Then

                                        ' This is the one to expand
                                        loDefaultNode = loNewNode

                                    End If
                                End If

                            End If

                        End If

                    Next loContract

                End If

            End If

            If Not loDefaultNode Is Nothing Then
                loDefaultNode.Expand()
            End If

        Catch loEx As Exception
            Trace.WriteLine("frmContractPicker::ContractListComplete Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    Public Delegate Sub MarketListCompleteDelegate(ByVal poMarketList As MarketList)

    ''' <summary>
    ''' Marshals a market list's completion onto the UI thread for the contract node being expanded.
    ''' </summary>
    Private Sub OnMarketListComplete(ByVal poMarketList As MarketList)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListComplete), _
              poMarketList)
        Else
            MarketListComplete(poMarketList)
        End If
    End Sub

    ''' <summary>
    ''' Fills moExpandingNode with its enabled markets, grouped first by strategy and, for option
    ''' contracts, by expiry month. It always resets moExpandingNode at the end, even when the list
    ''' is empty, so other contracts can be expanded again.
    ''' </summary>
    Private Sub MarketListComplete(ByVal poMarketList As MarketList)

        Me.Cursor = Cursors.Default
        RemoveHandler poMarketList.MarketListComplete, AddressOf OnMarketListComplete

        If poMarketList.Count > 0 Then

            Dim loMarketArray As ArrayList = poMarketList.GetSortedList

            If Not moExpandingNode Is Nothing Then

                Dim blnFoundDefault As Boolean = False

                For lnCount As Integer = 0 To loMarketArray.Count - 1

                    Dim loMarket As Market = CType(loMarketArray(lnCount), Market)

                    If loMarket.Enabled Then

                        Dim loNewNode As TreeNode
                        Dim loStrategyNode As TreeNode
                        Dim lsStrategy As String

                        ' The outright group uses its own caption; other strategies use the
                        ' localised enum text, which is also the key FindNode uses to reuse the
                        ' group.
                        If loMarket.StrategyType = StrategyType.Outright Then
                            lsStrategy = ResourceManager.GetResourceString("Outrights")
                        Else
                            lsStrategy = ResourceManager.GetResourceEnumString(loMarket.StrategyType)
                        End If
                        loStrategyNode = FindNode(moExpandingNode.Nodes, lsStrategy)
                        If loStrategyNode Is Nothing Then
                            loStrategyNode = New TreeNode
                            loStrategyNode.Text = lsStrategy
                            loStrategyNode.Tag = loMarket.StrategyType
                            loStrategyNode.ForeColor = moStrategyColor
                            AddNode(moExpandingNode.Nodes, loStrategyNode)

                            ' Only when the group is first created, so the "Active" entry appears
                            ' once per contract; its Tag is the Contract itself, not a Market.
                            If mbAddActiveMarket AndAlso loMarket.StrategyType = StrategyType.Outright Then

                                Dim activeNode As New TreeNode()
                                activeNode.Text = "Active"
                                activeNode.Tag = loMarket.Contract
                                activeNode.ForeColor = moContractColor
                                AddNode(loStrategyNode.Nodes, activeNode)
                            End If
                        End If

                        loNewNode = New TreeNode
                        loNewNode.Text = loMarket.Description
                        loNewNode.Tag = loMarket
                        loNewNode.ForeColor = moMarketColor

                        If loMarket.Contract.ContractType = ContractType.Option Then
                            ' Option markets are grouped under the text the market produces for
                            ' the format "{0:MMM yyyy}". The group node is tagged with the expiry
                            ' date of the first market that creates it.
                            Dim lsMonthYear As String = loMarket("{0:MMM yyyy}")
                            Dim loMonthYearNode As TreeNode = FindNode(loStrategyNode.Nodes, lsMonthYear)
                            If loMonthYearNode Is Nothing Then
                                loMonthYearNode = New TreeNode
                                loMonthYearNode.Text = lsMonthYear
                                loMonthYearNode.Tag = loMarket.ExpiryDate
                                loMonthYearNode.ForeColor = moExpiryColor
                                AddNode(loStrategyNode.Nodes, loMonthYearNode)
                            End If
                            AddNode(loMonthYearNode.Nodes, loNewNode)
                        Else
                            AddNode(loStrategyNode.Nodes, loNewNode)
                        End If
                        ' A match by MarketID highlights the node and clears the default, so it is
                        ' highlighted only once.
                        If Not moDefaultMarket Is Nothing AndAlso loMarket.MarketID = moDefaultMarket.MarketID Then

                            ' This is the one to highlight.
                            tvwContracts.SelectedNode = loNewNode
                            tvwContracts.SelectedNode.EnsureVisible()
                            moDefaultMarket = Nothing
                            blnFoundDefault = True

                        End If

                    End If

                Next lnCount

                ' With no default to show, the first group is scrolled into view so the newly
                ' loaded markets are visible.
                If Not blnFoundDefault AndAlso _
                  moExpandingNode.Nodes.Count > 0 Then
                    moExpandingNode.FirstNode.EnsureVisible()
                End If

            End If


        End If

        moExpandingNode = Nothing

    End Sub

    ''' <summary>
    ''' Marshals a market list's completion onto the UI thread when a whole contract is being added
    ''' to the selection list.
    ''' </summary>
    Private Sub OnSelectContractMarketListComplete(ByVal poMarketList As MarketList)
        If Me.IsHandleCreated Then
            BeginInvoke(New MarketListCompleteDelegate(AddressOf SelectContractMarketListComplete), _
              poMarketList)
        Else
            SelectContractMarketListComplete(poMarketList)
        End If
    End Sub

    ''' <summary>
    ''' Adds the default markets of one contract to the selection list. For options these are the
    ''' outright option markets returned by GetFirstOptionMarkets with index 0; for any other type
    ''' it is the single first outright market.
    ''' </summary>
    Private Sub SelectContractMarketListComplete(ByVal poMarketList As MarketList)

        Dim loContract As Contract
        Dim loMarketArray As ArrayList
        Dim loMarket As Market

        Me.Cursor = Cursors.Default
        ' The handler is removed before the work, so a list that completes later does not add its
        ' markets a second time.
        RemoveHandler poMarketList.MarketListComplete, AddressOf OnSelectContractMarketListComplete

        If Not poMarketList Is Nothing AndAlso poMarketList.Count > 0 Then
            loContract = poMarketList.GetContract
            If loContract.ContractType = ContractType.Option Then
                loMarketArray = poMarketList.GetFirstOptionMarkets(StrategyType.Outright, 0)
                For Each loMarket In loMarketArray
                    SelectItem(loMarket)
                Next

            Else
                loMarket = poMarketList.GetFirstMarket(StrategyType.Outright)
                SelectItem(loMarket)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Marshals a contract list's completion onto the UI thread when a whole exchange is being
    ''' added.
    ''' </summary>
    Private Sub OnSelectExchangeContractListComplete(ByVal poContractList As ContractList)
        If Me.IsHandleCreated Then
            BeginInvoke(New ContractListCompleteDelegate(AddressOf SelectExchangeContractListComplete), _
              poContractList)
        Else
            SelectExchangeContractListComplete(poContractList)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same search rules as the tree, so adding an exchange adds markets only for the
    ''' contracts the user could see. Each matching contract's markets are added now or when that
    ''' contract's market list completes.
    ''' </summary>
    Private Sub SelectExchangeContractListComplete(ByVal poContractList As ContractList)

        Me.Cursor = Cursors.Default
        Dim lsSearchText As String = txtSearch.Text.Trim.ToUpper
        RemoveHandler poContractList.ContractListComplete, AddressOf OnSelectExchangeContractListComplete

        If Not poContractList Is Nothing Then
            For Each loContract As Contract In poContractList
                If loContract.Enabled Then
                    Dim llasMatch As Boolean = False
                    If String.IsNullOrEmpty(lsSearchText) Then
                        llasMatch = True
                    ElseIf loContract.ContractID.ToUpper.StartsWith(lsSearchText, StringComparison.Ordinal) Then
                        llasMatch = True
                    ElseIf chkIncDescriptions.Checked AndAlso _
                        loContract.Description.ToUpper.Contains(lsSearchText) Then
                        llasMatch = True
                    End If

                    If llasMatch Then
                        Dim loMarkets As MarketList = loContract.Markets
                        AddHandler loMarkets.MarketListComplete, AddressOf OnSelectContractMarketListComplete
                        If loMarkets.Complete Then
                            SelectContractMarketListComplete(loMarkets)
                        End If
                    End If
                End If
            Next loContract

        End If

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        AddSelectedMarketNode()
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
        RemoveSelectedItems()
    End Sub

    ''' <summary>
    ''' Lazy loading: a node whose only child is the "dummy" placeholder has it removed, and its
    ''' markets are requested. Top-level exchange nodes are excluded by the Parent check.
    ''' </summary>
    Private Sub tvwContracts_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwContracts.BeforeExpand

        Dim blnAlreadyExpanded As Boolean = False

        If e.Node.GetNodeCount(False) = 1 AndAlso _
          e.Node.FirstNode.Text = "dummy" Then
            e.Node.FirstNode.Remove()
            blnAlreadyExpanded = True
        End If

        If blnAlreadyExpanded AndAlso Not e.Node.Parent Is Nothing Then

            ' Only one market load may run at a time. A second expansion puts the placeholder back
            ' and cancels, so the user can try again once the first load finishes.
            If moExpandingNode Is Nothing Then
                moExpandingNode = e.Node

                Me.Cursor = Cursors.AppStarting

                ' Only contract nodes receive placeholders, so the Tag cast here is to Contract.
                Dim loMarketList As MarketList = CType(e.Node.Tag, Contract).Markets
                AddHandler loMarketList.MarketListComplete, AddressOf OnMarketListComplete
                If loMarketList.Complete Then
                    MarketListComplete(loMarketList)
                End If
            Else
                e.Node.Nodes.Add("dummy")
                e.Cancel = True
            End If

        End If

    End Sub

    Private Sub lstSelected_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSelected.DoubleClick
        RemoveSelectedItem()
    End Sub

    ''' <summary>
    ''' Outside MarketList mode, double-clicking a non-root node accepts the dialog only if its Tag
    ''' matches the view: a Market in the markets view, a Contract otherwise. In MarketList mode, or
    ''' on a root node, double-clicking a leaf adds it to the selection list. AddSelectedMarketNode
    ''' itself ignores every mode other than MarketList.
    ''' </summary>
    Private Sub tvwContracts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwContracts.DoubleClick

        If Not tvwContracts.SelectedNode Is Nothing Then
            If meDisplayMode <> DisplayModeType.MarketList AndAlso Not tvwContracts.SelectedNode.Parent Is Nothing Then
                If rbMarkets.Checked Then
                    If TypeOf (tvwContracts.SelectedNode.Tag) Is Market Then
                        mbOK = True
                        Me.Hide()
                    End If
                Else
                    If TypeOf (tvwContracts.SelectedNode.Tag) Is Contract Then
                        mbOK = True
                        Me.Hide()
                    End If
                End If
            Else
                'listed contract node
                If tvwContracts.SelectedNode.GetNodeCount(False) = 0 Then
                    AddSelectedMarketNode()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes only the focused item; double-clicking an empty area removes nothing.
    ''' </summary>
    Private Sub RemoveSelectedItem()

        If Not lstSelected.SelectedItem Is Nothing Then
            lstSelected.Items.Remove(lstSelected.SelectedItem)
        End If

    End Sub

    Private Sub RemoveSelectedItems()

        ' Add all the selected items to an array list, so we don't attempt to delete them
        ' from the listbox while part way through looping round it...

        Dim loItem As Object
        Dim loItemsToDelete As New ArrayList
        For Each loItem In lstSelected.SelectedItems
            loItemsToDelete.Add(loItem)
        Next

        For Each loItem In loItemsToDelete
            lstSelected.Items.Remove(loItem)
        Next

    End Sub

    ''' <summary>
    ''' Relies on the list's Contains check, so adding the same market again, from any path, leaves
    ''' one entry.
    ''' </summary>
    Private Sub SelectItem(ByVal poMarket As Market)

        If Not lstSelected.Items.Contains(poMarket) Then
            lstSelected.Items.Add(poMarket)
        End If

    End Sub

    ''' <summary>
    ''' Adds markets to the selection list according to what the selected node's Tag is: a single
    ''' market, all default markets of a contract, those of every matching contract on an exchange,
    ''' or the markets of one strategy group. Contract and exchange lists that are still loading add
    ''' their markets later through their completion handlers. Any exception is swallowed, so a
    ''' failed add leaves the list as it was.
    ''' </summary>
    Private Sub AddSelectedMarketNode()

        Dim lnCount As Integer
        Dim loArray As ArrayList
        Dim loMarket As Market
        Dim leStrategyType As StrategyType
        Dim loParentNode As TreeNode
        Dim loContractNode As TreeNode
        Dim loParentMarketList As MarketList
        Dim loContract As Contract

        If meDisplayMode <> DisplayModeType.MarketList OrElse _
          tvwContracts.SelectedNode Is Nothing Then
            Return
        End If

        Try

            If TypeOf (tvwContracts.SelectedNode.Tag) Is Market Then
                ' Add individual market node (readonly)
                SelectItem(CType(tvwContracts.SelectedNode.Tag, Market))
            ElseIf TypeOf (tvwContracts.SelectedNode.Tag) Is Contract Then
                ' Add all markets for selected contract
                loContract = CType(tvwContracts.SelectedNode.Tag, Contract)
                loParentMarketList = loContract.Markets
                AddHandler loParentMarketList.MarketListComplete, AddressOf OnSelectContractMarketListComplete
                If loParentMarketList.Complete Then
                    OnSelectContractMarketListComplete(loParentMarketList)
                End If
            ElseIf TypeOf (tvwContracts.SelectedNode.Tag) Is Exchange Then
                ' Add all markets for each contract for selected exchange
                Dim loContracts As ContractList = CType(tvwContracts.SelectedNode.Tag, Exchange).Contracts
                AddHandler loContracts.ContractListComplete, AddressOf OnSelectExchangeContractListComplete
                If loContracts.Complete Then
                    OnSelectExchangeContractListComplete(loContracts)
                End If
            ElseIf TypeOf (tvwContracts.SelectedNode.Tag) Is StrategyType Then
                ' Add market list node (editable)
                loParentNode = tvwContracts.SelectedNode.Parent
                loContract = CType(loParentNode.Tag, Contract)
                loParentMarketList = loContract.Markets
                leStrategyType = CType(tvwContracts.SelectedNode.Tag, StrategyType)
                If loContract.ContractType = ContractType.Option Then
                    ' For options, a strategy group adds only the markets that
                    ' GetFirstOptionMarkets returns for index 0.
                    loArray = loParentMarketList.GetFirstOptionMarkets(leStrategyType, 0)
                    For Each loMarket In loArray
                        SelectItem(loMarket)
                    Next
                Else
                    If Not loParentMarketList Is Nothing Then
                        For Each loMarket In loParentMarketList
                            ' For other types, every market of the contract with the group's
                            ' strategy and the contract's own type is added.
                            If loMarket.StrategyType.Equals(leStrategyType) AndAlso _
                                loMarket.ContractType.Equals(loContract.ContractType) Then
                                SelectItem(loMarket)
                            End If
                        Next loMarket
                    End If
                End If
            ElseIf TypeOf (tvwContracts.SelectedNode.Tag) Is Integer Then
                ' This node is two levels below its contract: the contract is its grandparent and
                ' the strategy its parent.
                loContractNode = tvwContracts.SelectedNode.Parent.Parent
                loContract = CType(loContractNode.Tag, Contract)
                loParentMarketList = loContract.Markets
                leStrategyType = CType(tvwContracts.SelectedNode.Parent.Tag, StrategyType)
                lnCount = CType(tvwContracts.SelectedNode.Tag, Integer)
                loArray = loParentMarketList.GetFirstOptionMarkets(leStrategyType, lnCount)
                For Each loMarket In loArray
                    SelectItem(loMarket)
                Next
            End If

        Catch loEx As Exception
        End Try

    End Sub

#End Region

#Region "Display Mode Changes"

    ''' <summary>
    ''' The Visible guard stops the tree being rebuilt while SetupToolbar changes the buttons before
    ''' the dialog is shown; once the form is shown, switching view rebuilds the tree from the
    ''' exchanges.
    ''' </summary>
    Private Sub rbContracts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbContracts.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

    Private Sub rbSynthetics_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSynthetics.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

    Private Sub rbMarkets_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMarkets.CheckedChanged
        If Me.Visible Then
            tvwContracts.Nodes.Clear()
            InitExchanges()
        End If
    End Sub

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Puts a space before every character that is unchanged by upper-casing and trims the result.
    ''' "OutrightSpread" becomes "Outright Spread"; digits and punctuation also count as upper case,
    ''' so "A1" becomes "A 1".
    ''' </summary>
    Private Function AddSpaces(ByVal pstrText As String) As String

        Dim lnCount As Integer

        Dim lsReturn As String = ""
        For lnCount = 0 To pstrText.Length - 1
            If System.Char.ToUpper(pstrText.Chars(lnCount)).CompareTo(pstrText.Chars(lnCount)) = 0 Then
                lsReturn = lsReturn & " " & pstrText.Chars(lnCount)
            Else
                lsReturn = lsReturn & pstrText.Chars(lnCount)
            End If
        Next lnCount

        AddSpaces = Trim(lsReturn)

    End Function

#End Region

#Region "Localisation"

    ''' <summary>
    ''' Sets the localised captions for the buttons, view options and search controls; the Display
    ''' functions set the title and prompt themselves.
    ''' </summary>
    Protected Sub initializeScreenText()
        cmdCancel.Text = ResourceManager.GetResourceString("Cancel")
        cmdOK.Text = ResourceManager.GetResourceString("OK")

        rbContracts.Text = ResourceManager.GetResourceString("Contracts")
        rbSynthetics.Text = ResourceManager.GetResourceString("Synthetics")
        rbMarkets.Text = ResourceManager.GetResourceString("Markets")

        lblSearch.Text = ResourceManager.GetResourceString("Search")
        chkIncDescriptions.Text = ResourceManager.GetResourceString("Include Descriptions")

    End Sub

#End Region

#Region "Searching"

    ''' <summary>
    ''' Lets callers set the description search option before showing the form. The change does not
    ''' rebuild the tree then, because UpdateSearch does nothing until the form is visible.
    ''' </summary>
    Public Property SearchByDescription() As Boolean
        Get
            Return chkIncDescriptions.Checked
        End Get
        Set(ByVal value As Boolean)
            chkIncDescriptions.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Packs the wheel delta and the pressed-button flags into one parameter and the cursor
    ''' position into the other, then sends them to the tree's handle, so wheeling over the search
    ''' box scrolls the tree. For example, delta 120 with the left button gives LoWord 1 and HiWord
    ''' 120.
    ''' </summary>
    Private Sub txtSearch_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSearch.MouseWheel

        Dim loMouseWParam As New DWord
        Dim loMouseLParam As New DWord

        With loMouseWParam
            .HiWord = CType(e.Delta, Short)
            Select Case e.Button
                Case MouseButtons.Left
                    .LoWord = 1
                Case MouseButtons.Middle
                    .LoWord = 16
                Case MouseButtons.Right
                    .LoWord = 2
                Case MouseButtons.XButton1
                    .LoWord = 32
                Case MouseButtons.XButton2
                    .LoWord = 64
            End Select
        End With

        With loMouseLParam
            .HiWord = CType(e.Y, Short)
            .LoWord = CType(e.X, Short)
        End With

        SendMessage(tvwContracts.Handle, _
          &H20A, _
          loMouseWParam.LongValue, _
          loMouseLParam.LongValue)

    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
    End Sub

    ''' <summary>
    ''' Toggling the description option changes what matches, so the tree is rebuilt at once rather
    ''' than waiting for the timer.
    ''' </summary>
    Private Sub chkIncDescriptions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIncDescriptions.CheckedChanged
        UpdateSearch()

    End Sub

    ''' <summary>
    ''' BeginUpdate suppresses redrawing while the tree is rebuilt, and the Finally block makes sure
    ''' EndUpdate runs even after an error. Contract lists that complete later still add their nodes
    ''' after EndUpdate.
    ''' </summary>
    Private Sub UpdateSearch()
        If Me.Visible Then
            Try
                tvwContracts.BeginUpdate()
                InitExchanges()
                If tvwContracts.Nodes.Count > 0 Then
                    tvwContracts.Nodes(0).EnsureVisible()
                End If
            Catch loEx As Exception
                Trace.WriteLine("frmContractPicker::UpdateSearch Error: " & loEx.ToString, "Error")
            Finally
                tvwContracts.EndUpdate()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Polls the search box and rebuilds at most once per tick, and only when the text differs from
    ''' the last search, so typing does not trigger a rebuild on every keystroke.
    ''' </summary>
    Private Sub tmrSearch_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
        If msLastSearch <> txtSearch.Text Then
            msLastSearch = txtSearch.Text
            UpdateSearch()
        End If
    End Sub

#End Region

End Class
