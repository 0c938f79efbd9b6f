' Lets the user pick which instruments appear on one of the four quote tabs, using a category tree
' and a filtered grid of instruments. The constructor loads the stored instrument list from file
' and starts two server requests: one to refresh that list (workerInstruments) and one to build
' the category tree (workerCategories). A third worker (workerAR) sends add or remove requests.
' All three workers share GetPageResult as their DoWork handler, and each has its own completion
' handler that parses the reply. Tree selection, the search box and the checked state feed one
' ListCollectionView filter. Adding or removing changes the tab bit of CwTabIndxs on the global
' portfolio instruments, or asks the server when an instrument must enter or leave the portfolio.
Imports System.Net
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Infragistics.Persistence
Imports Infragistics.Controls.Menus
Imports Infragistics.Windows.DataPresenter



' TabNumber : 0,1,2,3
Public Class frmAddInstruments
    Inherits Controls.MyWindowClass

    ' Private Properties
    Private EndNodesData As IList(Of EndNodeData) = New List(Of EndNodeData)
    ''' <summary>
    ''' Root collection of the category tree, exposed through NodesData; ParsCategories fills it and
    ''' SetNodes grows it one category line at a time.
    ''' </summary>
    Private nodes As New ObservableCollection(Of InstrumentCategory)
    ''' <summary>
    ''' kindFilter and subCategoryFilter are set from the selected tree node and read only by
    ''' FilterInstrument; kindFilter keeps its previous value when a root node name maps to no kind.
    ''' </summary>
    Private kindFilter As InstrumentKind
    Private subCategoryFilter As String
    ''' <summary>
    ''' Starts True so the grid first lists only the instruments already checked for this tab;
    ''' selecting a category node sets it back to False.
    ''' </summary>
    Private isCheckedFilter As Boolean = True
    ''' <summary>
    ''' View over AllInstruments that the grid binds to; every change to the filters or the checked
    ''' state must be followed by lcv.Refresh() for the grid to reflect it.
    ''' </summary>
    Private lcv As ListCollectionView
    Private _tabNumber As Integer
    Private _searchText As String
    ''' <summary>
    ''' Each worker carries a single request at a time; callers test IsBusy before RunWorkerAsync,
    ''' because starting a busy BackgroundWorker throws.
    ''' </summary>
    Private workerAR As New BackgroundWorker
    Private workerCategories As New BackgroundWorker
    Private workerInstruments As New BackgroundWorker
    Private _DBInstruments As clsDBInstruments




    ' Constructor
    Public Sub New(ByVal tabN As Integer)
        InitializeComponent()

        ' Makes the window named "MainWindow" the owner; if several windows carry that name, the
        ' last one found wins, and if none does, no owner is set.
        For Each ownerWindow As Window In System.Windows.Application.Current.Windows
            If ownerWindow.Name = "MainWindow" Then
                Me.Owner = ownerWindow
            End If
        Next

        Try
            ' Set first, because the TabNumber setter raises TabHeader change notifications and
            ' the later bit mask 2 ^ TabNumber depends on it.
            TabNumber = tabN
            ' The three workers share GetPageResult: the URL travels in as the argument and the
            ' raw reply text comes back as e.Result to the matching completion handler, which runs
            ' on the UI thread.
            AddHandler workerAR.DoWork, AddressOf GetPageResult
            AddHandler workerAR.RunWorkerCompleted, AddressOf workerAR_RunWorkerCompleted
            AddHandler workerCategories.DoWork, AddressOf GetPageResult
            AddHandler workerCategories.RunWorkerCompleted, AddressOf workerCategories_RunWorkerCompleted
            AddHandler workerInstruments.DoWork, AddressOf GetPageResult
            AddHandler workerInstruments.RunWorkerCompleted, AddressOf workerInstruments_RunWorkerCompleted

            ' Stays hidden until workerCategories_RunWorkerCompleted has built the tree and made
            ' the grid visible again.
            xamDataGrid1.Visibility = Visibility.Hidden

            ' AllInstruments from file
            DBInstruments = clsDBInstruments.LoadDBInstruments
            ' Must follow the load from file, because UpdateDBInstruments reads
            ' DBInstruments.LatestTimeStamp and AllInstruments delegates to DBInstruments.
            UpdateDBInstruments()  'Update clsDBInstruments collection of instruments from the server
            workerCategories.RunWorkerAsync(Globals.strURLServer & Globals.URL_GetRegSec)

            ' Built while the instrument request may still be running; ParsInstruments later adds
            ' to and edits this same collection, and its completion handler refreshes the view.
            lcv = New ListCollectionView(AllInstruments)
            xamDataGrid1.DataSource = lcv

            lcv.Filter = AddressOf FilterInstrument
            If lcv IsNot Nothing Then lcv.Refresh()

        Catch ex As Exception
            ' Any failure while setting up the form is logged, shown as a dialog, and the window
            ' is closed.
            Util1.WriteToErrorLog("frmAddInstruments constructor : " & ex.Message)
            DeltaFormsManager.ShowDialogWindow(My.Resources.ErrorLoadingAddInstrumentsForm, My.Resources.AddCFDsInstruments, DeltaDialogTypeEnum.OkOnly, False, Me.Name, MessageTypeEnum.Info)
            Me.Close()
        End Try
        If Globals.Company.SpreadBetting Then
            Me.Title = My.Resources.AddInstruments
        End If
    End Sub

    ' Go to server and get the page
    Private Sub GetPageResult(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' Runs on the worker thread and performs a blocking GET that sends
            ' Globals.CookieContainer; the whole response body is returned as a string.
            Dim request As HttpWebRequest = HttpWebRequest.Create(TryCast(e.Argument, String))
            request.CookieContainer = Globals.CookieContainer
            Using response As HttpWebResponse = request.GetResponse
                Using reader As New IO.StreamReader(response.GetResponseStream)
                    e.Result = reader.ReadToEnd
                End Using
            End Using
        Catch ex As System.Exception
            ' On any network or read failure the error is only logged and e.Result stays Nothing;
            ' the parse functions then report the error through their Nothing check.
            Util1.WriteToErrorLog("AddInstrument, DoWork : " & ex.Message)
        End Try

    End Sub

    'Parse ans Load categories
    Private Function ParsCategories(ByVal result As String) As DTError

        If result Is Nothing Then
            Util1.WriteToErrorLog("Error while Load categories : " & result)
            Return DTError.UnexpectedError
        End If

        ' The reply must be framed by the 12-character prefix "*TREE_(end)*" and the 6-character
        ' suffix "*endp*", so anything shorter than 18 characters is rejected before Substring can
        ' fail; the two fixed error bodies are also rejected.
        If result.Length < 18 OrElse result.Substring(0, 12) <> "*TREE_(end)*" Or Right(result, 6) <> "*endp*" Or result = "*TREE_(end)**ERR:L**endp*" Or
           result = "*TREE_(end)**ERROR**endp*" Then
            Util1.WriteToErrorLog("Error while Load Categories : " & result)
            Return DTError.UnexpectedError
        End If

        ' Strips the frame; a reply made only of prefix and suffix leaves an empty body, which is
        ' treated as an error for categories.
        result = result.Remove(0, 12)
        result = result.Remove(result.Count - 6, 6)

        If result.Length = 0 Then
            Return DTError.UnexpectedError
        End If

        Dim responseLines As String()
        Dim category As String()
        Dim categoryID As String
        Dim node As InstrumentCategory

        ' Get the trading categories
        Try
            ' Records are separated by "!" and the levels of one category path by "*"; each record
            ' becomes one EndNodeData whose Category array is that path.
            responseLines = result.Split("!"c)
            For Each line As String In responseLines
                category = line.Split("*"c)
                ' Add new Data
                EndNodesData.Add(New EndNodeData With {.Category = category})
            Next

            'Recursive method for TreeView
            'Call SetNodes
            For Each nodeData As EndNodeData In EndNodesData
                ' Each path is merged from the root at level 0 down to a depth of 2; the DTError
                ' returned by SetNodes is not checked, so a malformed path is only logged and the
                ' remaining paths are still merged.
                SetNodes(0, 2, nodeData, nodes, Nothing)
            Next

            ' Add Instruments node
            categoryID = String.Format("Selected Instruments")
            ' Appended after the server categories as a special root node; selecting it is
            ' recognised by this Name in xamDataTree1_ActiveNodeChanged and shows only the checked
            ' instruments.
            node = New InstrumentCategory With {.Name = "TabInstruments", .Header = categoryID}
            nodes.Add(node)

        Catch ex As System.Exception
            Util1.WriteToErrorLog("AddInstruments, LoadCategories : " & ex.Message)
            Return DTError.UnexpectedError
        End Try

        Return DTError.NoError
    End Function

    'Parse ans Load Instruments
    Private Function ParsInstruments(ByVal result As String) As DTError

        ' A Nothing or empty reply is reported as BadData and leaves the stored instrument list
        ' unchanged.
        If result Is Nothing Then
            Util1.WriteToErrorLog("Error while Load Instruments : result is nothing")
            Return DTError.BadData
        End If

        If result.Length = 0 Then
            Util1.WriteToErrorLog("Error while Load Instruments : " & result)
            Return DTError.BadData
        End If

        Dim responseLines As String()
        Dim strArgs As String()
        Dim InstrumentID As Long
        Dim Kind As String
        Dim TimeStamp As String
        Dim instrItem As SearchedInstrument

        Try
            ' There is no length guard here, so a reply shorter than 12 characters makes Substring
            ' throw, and the Catch then returns UnexpectedError.
            If result.Substring(0, 12) <> "*TREE_(end)*" Or Right(result, 6) <> "*endp*" Or result = "*TREE_(end)**ERR:L**endp*" Or
               result = "*TREE_(end)**ERROR**endp*" Then
                Util1.WriteToErrorLog("Error while Load Instruments : " & result)
                Return DTError.BadData
            End If

            result = result.Remove(0, 12)
            result = result.Remove(result.Count - 6, 6)

            ' Unlike categories, a framed but empty body is a success and means there are no
            ' instrument changes to merge.
            If result.Length = 0 Then
                Return DTError.NoError
            End If

            responseLines = result.Split("!"c)

            For Each line As String In responseLines
                ' Fields are separated by "*": 0 ID, 1 display code, 2 kind, 3 name, 4
                ' subcategory, 5 sector, 6 type, 7 timestamp, 8 feed code, 9 status, 10 keywords.
                ' A record with fewer than 11 fields throws, and the remaining records are
                ' skipped.
                strArgs = line.Split("*"c)

                ' An empty first field skips the record, which also covers an empty string left by
                ' a trailing "!".
                If strArgs(0) = "" Then Continue For
                InstrumentID = strArgs(0)
                Kind = strArgs(5)
                TimeStamp = strArgs(7)
                ' Keeps the newest timestamp seen in the stored list so that the next
                ' UpdateDBInstruments call sends it as TS.
                If TimeStamp > DBInstruments.LatestTimeStamp Then DBInstruments.LatestTimeStamp = TimeStamp
                ' When field 2 is 2, the sector text is replaced by "MAJORS" whatever field 5
                ' holds.
                If Convert.ToInt32(strArgs(2)) = 2 Then Kind = "MAJORS"

                'update all instruments from the line 
                instrItem = getInstrByID(InstrumentID)
                ' Merges by ID: an existing entry is updated in place and an unknown ID is
                ' appended, so the list persisted by SaveDBInstruments accumulates across runs.
                If instrItem Is Nothing Then
                    instrItem = New SearchedInstrument
                    Me.AllInstruments.Add(instrItem)
                End If
                If instrItem IsNot Nothing Then
                    instrItem.ID = Convert.ToInt32(strArgs(0))
                    instrItem.DispCode = strArgs(1)
                    instrItem.Kind = Convert.ToInt32(strArgs(2))
                    instrItem.Name = strArgs(3)
                    instrItem.SubCategory = strArgs(4)
                    instrItem.Sector = Kind
                    ' Reset here and recomputed from the portfolio tab bits in
                    ' workerInstruments_RunWorkerCompleted.
                    instrItem.IsChecked = False

                    instrItem.TypeInstrument = strArgs(6)
                    instrItem.TimeStamp = strArgs(7)
                    instrItem.FeedCode = strArgs(8)
                    instrItem.Status = CInt(strArgs(9))
                    instrItem.KeyWords = strArgs(10)
                End If
            Next
        Catch ex As System.Exception
            Util1.WriteToErrorLog("frmAddInstruments -> ParsInstruments : " & ex.Message)
            Return DTError.UnexpectedError
        End Try

        Return DTError.NoError
    End Function

    'Parse ans Add/Remove Instruments
    Private Function AddRemoveInstument(ByVal result As String) As DTError

        ' Parses the add or remove reply; its frame is "*ARIW_(end)*"..."*endp*", its records are
        ' separated by "!" and its fields by "#".
        If result Is Nothing Then
            Util1.WriteToErrorLog("Error while add remove instruments : result is nothing")
            Return DTError.BadData
        End If

        If result.Length < 18 OrElse result.Substring(0, 12) <> "*ARIW_(end)*" Or Right(result, 6) <> "*endp*" Or result = "*ARIW_(end)**ERR:L**endp*" Or
           result = "*ARIW_(end)**ERROR**endp*" Then
            Util1.WriteToErrorLog("Error while add remove instruments : " & result)
            Return DTError.BadData
        End If

        result = result.Remove(0, 12)
        result = result.Remove(result.Count - 6, 6)

        If result.Length = 0 Then
            Util1.WriteToErrorLog("Error while add remove instruments : result length = 0")
            Return DTError.BadData
        End If

        Dim responseLines As String() = result.Split("!"c)
        Dim instrFeedCodes As String = ""

        Try
            Dim strArgs As String()
            For Each line As String In responseLines
                ' Records without a second field, or with an empty one, are ignored, so each
                ' instrument that was already present causes no change.
                strArgs = line.Split("#"c)
                'strArgs(0)=instrid, 
                'strArgs(1)= addRemove / -1 -> remove; 0 -> couldn't add it; 1 -> add; "" -> already inside db_instruments.xml
                If strArgs.Length > 1 AndAlso strArgs(1) <> "" Then
                    ' The string field is converted to a number for the comparison, so a
                    ' non-numeric value throws and the method returns UnexpectedError.
                    Select Case strArgs(1)
                        Case -1 ' -1 -> remove 
                            ' Remove the instrument from the Portfolio
                            Dim instr As clsInstr = Globals.oInstData.getInstrByInstrID(CLng(strArgs(0)))
                            If instr IsNot Nothing Then
                                Globals.oInstData.Collection.Remove(instr) ' RefershQuotesLCV handler will do all UI changes
                            End If
                            ' After a removal, each remaining portfolio instrument's current tab
                            ' mask is copied into intOldCwTabIndxs.
                            For Each item As clsInstr In Globals.oInstData.Collection
                                item.intOldCwTabIndxs = item.CwTabIndxs
                            Next

                            Dim searchedInstr As SearchedInstrument = getInstrByID(strArgs(0))
                            If searchedInstr IsNot Nothing Then
                                searchedInstr.IsChecked = False
                            End If
                            Globals.DeltaEvents.RaiseRefreshQuotesLCV()

                        ' The server could not add the instrument, so only the checkbox is
                        ' cleared.
                        Case 0
                            Dim searchedInstr As SearchedInstrument = getInstrByID(strArgs(0))
                            If searchedInstr IsNot Nothing Then
                                searchedInstr.IsChecked = False
                            End If
                            Globals.DeltaEvents.RaiseRefreshQuotesLCV()

                        Case 1
                            ' For an add, the first field is matched against FeedCode, not against
                            ' ID as it is for -1 and 0.
                            Dim searchedInstr As SearchedInstrument = getInstrByFeedCode(strArgs(0))
                            ' instrFeedCodes grows across the loop, so for adds of codes A then B
                            ' the query strings are "?FR=1&ISS=!A!" and then "?FR=1&ISS=!A!B!";
                            ' the checkbox is set only when the update succeeds.
                            instrFeedCodes = instrFeedCodes + strArgs(0) & "!"
                            If Globals.oInstData.UpdateInstrsFromDS("?FR=1&ISS=!" + instrFeedCodes) = DTError.NoError AndAlso searchedInstr IsNot Nothing Then
                                searchedInstr.IsChecked = True 'Raise event : pass it to Instrument.xaml
                            End If

                    End Select
                End If
            Next

            If lcv IsNot Nothing Then
                lcv.Refresh()
            End If

            ' Runs once after all records have been handled, so that the portfolio tab positions
            ' match the new collection.
            Globals.oInstData.SynchronizeInstrTabPositions()

        Catch ex As System.Exception
            Util1.WriteToErrorLog("frmAddInstruments -> AddRemoveInstument : " & ex.Message)
            Return DTError.UnexpectedError
        End Try

        Return DTError.NoError
    End Function

    'Wait until categories load and show a message if error occurs
    Private Sub workerCategories_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Parses categories first, then selects the "TabInstruments" root and only then shows the
        ' grid, so that the initial view matches isCheckedFilter being True; the error dialog
        ' comes last.
        Dim retCode As DTError = ParsCategories(TryCast(e.Result, String))
        For Each item As XamDataTreeNode In xamDataTree1.Nodes
            If TypeOf item.Data Is InstrumentCategory Then
                If CType(item.Data, InstrumentCategory).Name = "TabInstruments" Then
                    item.IsSelected = True
                End If
            End If
        Next
        xamDataGrid1.Visibility = Visibility.Visible
        If retCode <> DTError.NoError Then
            DeltaFormsManager.ShowDialogWindow(retCode.ToString, "", DeltaDialogTypeEnum.OkOnly, False, Me.Name, MessageTypeEnum.Info)
        End If
    End Sub

    'Wait until add remove , load Instruments and show a message if an error occurs
    Private Sub workerAR_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The view is refreshed even on failure, because AddRemoveInstument may have changed some
        ' checkboxes before it failed.
        Dim retCode As DTError = AddRemoveInstument(TryCast(e.Result, String))
        If retCode <> DTError.NoError Then
            DeltaFormsManager.ShowDialogWindow(retCode.ToString, "", DeltaDialogTypeEnum.OkOnly, False, Me.Name, MessageTypeEnum.Info)
        End If
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    'Wait until load Instruments and show a message if an error occurs
    Private Sub workerInstruments_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim retCode As DTError = ParsInstruments(TryCast(e.Result, String))
        If retCode <> DTError.NoError Then
            DeltaFormsManager.ShowDialogWindow(retCode.ToString, "", DeltaDialogTypeEnum.OkOnly, False, Me.Name, MessageTypeEnum.Info)
        Else
            ' Drops every instrument whose Status is not 1; walking backwards keeps RemoveAt from
            ' shifting entries that have not been visited yet.
            For ind2 As Integer = AllInstruments.Count - 1 To 0 Step -1
                If AllInstruments.Item(ind2).Status <> 1 Then
                    AllInstruments.RemoveAt(ind2)
                End If
            Next
            For Each instr As clsInstr In Globals.oInstData.Collection
                Dim searchedInstr = getInstrByID(instr.lngInstrID)
                If searchedInstr IsNot Nothing Then
                    ' Bit TabNumber of the tab mask decides the checkbox; for example, with
                    ' TabNumber 2 the bit is 4, and a mask of 5 gives 5 And 4 = 4, so the box is
                    ' checked, while a mask of 3 gives 0.
                    searchedInstr.IsChecked = (2 ^ TabNumber And instr.CwTabIndxs) <> 0
                End If
            Next
            ' The list is saved only after a successful parse, so a failed update never overwrites
            ' the file with partial data.
            xamDataGrid1.Records.RefreshSort()
            DBInstruments.SaveDBInstruments()
        End If
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    'Recursive method for TreeView
    Private Function SetNodes(ByVal level As Integer, ByVal depth As Integer, ByVal endNode As EndNodeData, _
                  ByRef parent As ObservableCollection(Of InstrumentCategory), ByVal parentNode As InstrumentCategory) As DTError

        Try
            ' If this parent node does not have any children, set the children
            If parent Is Nothing Then
                Return DTError.UnexpectedError
            End If

            ' Compares with the raw path entry while new nodes store only the text before "#", so
            ' an entry containing "#" matches no existing node and each such entry at that level
            ' adds a separate node.
            Dim collectionNodeFiletered As IEnumerable(Of InstrumentCategory) = parent.Where(Function(p) p.Name = endNode.Category(level))

            Dim CollectionNode As ObservableCollection(Of InstrumentCategory) = New ObservableCollection(Of InstrumentCategory)(collectionNodeFiletered)

            If CollectionNode.Count = 0 Then
                ' The array has depth - level + 1 slots, but only depth - level nodes are created;
                ' for example, for path {"1", "Indices#12#"} at level 0 with depth 2, slots 0 and
                ' 1 receive nodes "1" and "Indices".
                Dim catList As InstrumentCategory() = New InstrumentCategory(depth - level) {}
                Dim catHead As String = Nothing
                Dim id As String
                For index As Integer = 0 To ((depth - 1) - (level))
                    catList(index) = New InstrumentCategory

                    ' An empty path entry leaves that node without Name, Header or CategoryIDs;
                    ' the linking step below skips a child whose Header is empty.
                    If endNode.Category(level + index) <> "" Then
                        ' Check if "id" needs to be parsed off the name & header
                        Dim temp() As String = endNode.Category(level + index).Split("#"c)
                        catHead = temp(0)
                        id = String.Empty
                        If temp.Length > 1 Then
                            id = endNode.Category(level + index)
                        End If

                        catList(index).Name = catHead
                        catList(index).Header = catHead
                        catList(index).CategoryIDs = id

                        'create new if non-existent
                        If (index < (depth - (level + 1))) Then
                            'If the next item is not null, create a SubCategory collection for it
                            If endNode.Category(level + index + 1) <> "" Then
                                ' A SubCategory collection is created only when a deeper,
                                ' non-empty entry follows, so leaf nodes keep SubCategory as
                                ' Nothing; a later path that tries to drill into such a leaf
                                ' passes Nothing, which returns UnexpectedError.
                                catList(index).SubCategory = New ObservableCollection(Of InstrumentCategory)()
                            End If
                        End If
                    End If
                Next

                'Existing children are full, so we must have added another item
                For index As Integer = 0 To ((depth - 1) - (level + 1))
                    'Add the new item to the parent.SubCategory
                    If catList(index).SubCategory IsNot Nothing Then
                        ' Links each new child to its new parent; xamDataTree1_ActiveNodeChanged
                        ' walks these parentNode links back up to find the root.
                        catList(index + 1).parentNode = catList(index)
                        If catList(index + 1).Header <> "" Then catList(index).SubCategory.Add(catList(index + 1))
                    End If
                Next

                If parentNode IsNot Nothing Then
                    catList(0).parentNode = parentNode
                End If

                ' Only the head of the new chain is added to parent; the deeper nodes are
                ' reachable through its SubCategory.
                parent.Add(catList(0))
            Else
                ' There is at least one item, so drill down a level
                SetNodes(level + 1, depth, endNode, CollectionNode.Item(0).SubCategory, CollectionNode.Item(0))
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("frmAddInstruments -> SetNodes : " & ex.Message)
            Return DTError.UnexpectedError
        End Try

        Return DTError.NoError
    End Function

    'Properties
    Public Property AllInstruments As ObservableCollection(Of SearchedInstrument)
        Get
            ' Reads and writes the list owned by DBInstruments, so anything that uses this
            ' property before DBInstruments is assigned throws.
            Return DBInstruments.AllInstruments
        End Get
        Set(ByVal value As ObservableCollection(Of SearchedInstrument))
            DBInstruments.AllInstruments = value
        End Set
    End Property
    Public ReadOnly Property NodesData As ObservableCollection(Of InstrumentCategory)
        Get
            Return nodes
        End Get
    End Property

    ' Return the instrument with the required ID
    Public Function getInstrByID(ByVal strID As String) As SearchedInstrument
        ' Linear scan that compares numerically; a non-numeric strID makes CDbl throw. The first
        ' match is returned, or Nothing when there is none.
        Dim collectionNodeFiletered As IEnumerable(Of SearchedInstrument) = Me.AllInstruments.Where(Function(instr) instr.ID = CDbl(strID))
        Dim CollectionNode As ObservableCollection(Of SearchedInstrument) = New ObservableCollection(Of SearchedInstrument)(collectionNodeFiletered)
        If CollectionNode.Count = 0 Then
            Return Nothing
        End If
        Return CollectionNode(0)
    End Function

    ' Return the instrument with the required FeedCode
    Public Function getInstrByFeedCode(ByVal strFeedCode As String) As SearchedInstrument
        ' Same lookup as getInstrByID, but it compares FeedCode strings exactly.
        Dim collectionNodeFiletered As IEnumerable(Of SearchedInstrument) = Me.AllInstruments.Where(Function(instr) instr.FeedCode = strFeedCode)
        Dim CollectionNode As ObservableCollection(Of SearchedInstrument) = New ObservableCollection(Of SearchedInstrument)(collectionNodeFiletered)
        If CollectionNode.Count = 0 Then
            Return Nothing
        End If
        Return CollectionNode(0)
    End Function

    ' Instruments Search Text
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            _searchText = value
            ' Every change to the search text re-runs the view filter, so lcv must already exist
            ' when the setter is called.
            lcv.Refresh()
        End Set
    End Property

    ' For which tab adds new Instruments 0,1,2,3
    Public Property TabNumber As Integer
        Get
            Return _tabNumber
        End Get
        Set(value As Integer)
            _tabNumber = value
            OnPropertyChanged("TabNumber")
            ' Also announces TabHeader, because that value is derived from TabNumber.
            OnPropertyChanged("TabHeader")
        End Set
    End Property

    ' Tab Name 
    Public ReadOnly Property TabHeader As String
        Get
            ' Maps tabs 0 to 3 to their resource headers; any other number gives an empty header.
            Select Case TabNumber
                Case 0 : Return My.Resources.tab1Header
                Case 1 : Return My.Resources.tab2Header
                Case 2 : Return My.Resources.tab3Header
                Case 3 : Return My.Resources.tab4Header
                Case Else : Return ""
            End Select
        End Get
    End Property

    Public Property DBInstruments As clsDBInstruments
        Get
            Return _DBInstruments
        End Get
        Set(ByVal value As clsDBInstruments)
            _DBInstruments = value
            OnPropertyChanged("DBInstruments")
        End Set
    End Property

    ' On Category click - Load instruments
    Private Sub xamDataTree1_ActiveNodeChanged(sender As Object, e As ActiveNodeChangedEventArgs)
        ' The search text is cleared and the checked-only mode is turned off before anything else,
        ' so that a category click always shows a category view.
        searchBox_Instr.Text = ""
        SearchText = ""
        isCheckedFilter = False  ' Change the collectionViewFilter
        If e.NewActiveTreeNode Is Nothing Then Exit Sub
        Dim categoriderSelected As InstrumentCategory = TryCast(e.NewActiveTreeNode.Data, InstrumentCategory)
        Dim node As InstrumentCategory = TryCast(e.NewActiveTreeNode.Data, InstrumentCategory)
        Dim categoryHeadIDs As New Collection(Of String)
        Dim kind As Integer
        If node IsNot Nothing Then
            categoryHeadIDs.Add(node.Name)
            ' Collects node names from the clicked node up to the root; the last entry is the root
            ' name, which decides the kind filter.
            While node.parentNode IsNot Nothing
                node = node.parentNode
                categoryHeadIDs.Add(node.Name)
            End While
            ' Root names "1" to "6" (except "4") give the kind; any other root leaves kind at 0,
            ' and the check below then keeps the previous kindFilter.
            Select Case categoryHeadIDs(categoryHeadIDs.Count - 1)
                Case "1" : kind = 1
                Case "2" : kind = 2
                Case "3" : kind = 3
                Case "5" : kind = 5
                Case "6" : kind = 6
                ' The "TabInstruments" root switches to showing only the checked instruments and
                ' does not change the kind or subcategory filters.
                Case "TabInstruments"
                    'Mark all instruments
                    isCheckedFilter = True
                    searchBox_Instr.Text = ""
                    SearchText = ""
                    If lcv Is Nothing Then Exit Sub
                    lcv.Refresh()
                    Exit Sub
            End Select

            Try
                If kind > 0 Then
                    kindFilter = kind
                End If

                ' A child node narrows the view by its CategoryIDs; clicking a root clears the
                ' subcategory filter, so all instruments of that kind are shown.
                If categoryHeadIDs.Count > 1 Then
                    subCategoryFilter = categoriderSelected.CategoryIDs
                Else
                    subCategoryFilter = Nothing
                End If

                If lcv IsNot Nothing Then
                    lcv.Refresh()
                    xamDataGrid1.Records.RefreshSort()
                End If
            Catch ex As System.Exception
                Util1.WriteToErrorLog("xamDataTree1_ActiveNodeChanged - Filter error : " & ex.Message)
                Return
            End Try

        End If
    End Sub

    ' Add or Remove an Instrument
    Private Sub AddRemoveSingleInstrument(ByVal searchedInstr As SearchedInstrument)
        ' Toggles one instrument for the current tab: a checked instrument is removed from this
        ' tab and an unchecked one is added, either by changing the tab bits locally or by asking
        ' the server when the portfolio itself must change.
        Dim SIndxT As String = ""
        Dim instrItem As clsInstr = Globals.oInstData.getInstrByInstrID(searchedInstr.ID)
        If searchedInstr.IsChecked Then
            ' A checked instrument that is not in the portfolio is only unchecked locally; no
            ' request is sent.
            If instrItem Is Nothing Then
                searchedInstr.IsChecked = False
                Exit Sub
            Else
                ' When this tab is the instrument's only tab and a request is already running, the
                ' click is ignored and nothing is changed.
                If instrItem.CwTabIndxs = 2 ^ TabNumber AndAlso workerAR.IsBusy Then Exit Sub
                ' Clears this tab's bit; for example, with TabNumber 1 and mask 3, the bit is 2
                ' and the mask becomes 1.
                If (instrItem.CwTabIndxs And 2 ^ TabNumber) = 2 ^ TabNumber Then
                    instrItem.CwTabIndxs = instrItem.CwTabIndxs - 2 ^ TabNumber
                End If
                ' Only when no tab bits are left is the server asked to remove the instrument with
                ' flg=R and iCode "mask!ID"; otherwise it stays in the portfolio and is only
                ' unchecked here.
                If instrItem.CwTabIndxs = 0 Then
                    If Not workerAR.IsBusy Then
                        If Globals.oInstData IsNot Nothing Then
                            SIndxT = Globals.oInstData.GetInstrWithChangedTabIndx
                        End If
                        ' If workerAR is busy here, the bit is already cleared but no request is
                        ' sent, and IsChecked stays True.
                        workerAR.RunWorkerAsync(Globals.strURLServer & Globals.URL_ARInstr & "?flg=R&iCode=" & (2 ^ TabNumber).ToString & "!" & searchedInstr.ID & "&IndxT=" & SIndxT)
                    End If
                Else
                    searchedInstr.IsChecked = False
                End If
                Globals.oInstData.SynchronizeInstrTabPositions()
            End If
        Else
            ' Kinds 1 and 3 are counted together against MaxCFDsAllowed, counting only portfolio
            ' instruments that are on at least one tab; at the limit, a message is shown and
            ' nothing is added.
            If (searchedInstr.Kind = 1 Or searchedInstr.Kind = 3) AndAlso
                (Globals.oClnPrms.MaxCFDsAllowed <= (From instruments In Globals.oInstData.Collection Where instruments.CwTabIndxs > 0 _
                                                       And (instruments.intKind = 1 Or instruments.intKind = 3)).Count) Then
                DeltaFormsManager.ShowDialogWindow(My.Resources.MaxCFDNumber & " " & Globals.oClnPrms.MaxCFDsAllowed, If(Globals.Company.SpreadBetting, My.Resources.AddInstruments, My.Resources.AddCFDsInstruments), DeltaDialogTypeEnum.OkOnly, False, Me.Name, MessageTypeEnum.Info)
                Exit Sub
            End If
            ' An instrument that is not yet in the portfolio needs a server add (flg=A); its
            ' checkbox is set later by AddRemoveInstument when the reply arrives.
            If instrItem Is Nothing Then
                If Not workerAR.IsBusy Then
                    SIndxT = Globals.oInstData.GetInstrWithChangedTabIndx
                    Dim strUrl As String = String.Format("{0}?flg=A&iCode={1}!{2}&IndxT={3}", Globals.strURLServer & Globals.URL_ARInstr, (2 ^ TabNumber).ToString, searchedInstr.ID, SIndxT)
                    workerAR.RunWorkerAsync(strUrl)
                End If
            Else
                ' An instrument already in the portfolio only gains this tab's bit locally, and it
                ' is checked at once with no request.
                instrItem.CwTabIndxs = instrItem.CwTabIndxs Or (2 ^ TabNumber)
                Globals.oInstData.SynchronizeInstrTabPositions()
                searchedInstr.IsChecked = True
            End If
        End If
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    ' On Button (+/-) Click - Add or Remove an Instrument 
    Private Sub xamDataGrid1_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim searchedInstr As SearchedInstrument
        ' Works on the grid's active record, so a double click anywhere in the grid toggles the
        ' record that is currently active.
        Dim activeRecord As DataRecord = TryCast(xamDataGrid1.ActiveRecord, DataRecord)
        If activeRecord Is Nothing Then Exit Sub
        searchedInstr = TryCast(activeRecord.DataItem, SearchedInstrument)
        If searchedInstr IsNot Nothing Then
            AddRemoveSingleInstrument(searchedInstr)
        End If
    End Sub

    Private Sub ControlAddRemove_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim cc As FrameworkElement = TryCast(sender, FrameworkElement)
        If cc Is Nothing Then Exit Sub
        ' The clicked element carries its SearchedInstrument in Tag; other Tag values are ignored.
        Dim searchedInstr As SearchedInstrument = TryCast(cc.Tag, SearchedInstrument)
        If searchedInstr IsNot Nothing Then
            AddRemoveSingleInstrument(searchedInstr)
        End If
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    Private Sub xamDataGrid1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' To update clsChecked in SearchedInstruments (itemSelected)
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    ' Update Checked Instruments - IsChecked (Add/Remove) - clsInstr
    Private Sub btnMhnSck_Click(sender As Object, e As RoutedEventArgs)
        Dim strArgs As String = ""
        Try
            ' Collects the checked instruments visible through the current filter as "id1*id2",
            ' clears this tab's bit on each, and sends one remove request with flg=R, iCode
            ' "mask!id1*id2" and IndxT.
            If Not workerAR.IsBusy Then
                ' Add the selected instruments
                For Each searchedInstr As SearchedInstrument In lcv
                    ' check if need to be added
                    If searchedInstr.IsChecked = True Then
                        If Not strArgs = "" Then
                            strArgs = strArgs & "*"
                        End If
                        strArgs = strArgs & searchedInstr.ID.ToString()

                        ' Add the checked instrument
                        Dim instr As clsInstr = Globals.oInstData.getInstrByInstrID(searchedInstr.ID)
                        ' The bit is cleared only when it is set, so subtracting it can never make
                        ' the mask negative.
                        If instr IsNot Nothing AndAlso (instr.CwTabIndxs And 2 ^ TabNumber) = 2 ^ TabNumber Then
                            instr.CwTabIndxs = instr.CwTabIndxs - 2 ^ TabNumber
                        End If
                    End If
                Next

                If Not strArgs = "" And Not workerAR.IsBusy Then
                    If Globals.oInstData IsNot Nothing Then
                        ' For example, with TabNumber 3 and IDs 10 and 12, the query ends
                        ' "?flg=R&iCode=8!10*12&IndxT=" followed by the changed-tab data.
                        strArgs = 2 ^ TabNumber & "!" & strArgs & "&IndxT=" & Globals.oInstData.GetInstrWithChangedTabIndx
                    End If
                    ' Go send the request
                    workerAR.RunWorkerAsync(Globals.strURLServer & Globals.URL_ARInstr & "?flg=R&iCode=" & strArgs)
                End If
            End If

        Catch ex As System.Exception
            Util1.WriteToErrorLog("")
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs)
        Dim strArgs As String = ""

        ' Same bulk removal as btnMhnSck_Click, but it walks all of AllInstruments instead of only
        ' the filtered view.
        If Not workerAR.IsBusy Then

            ' Add the selected instruments
            For Each searchedInstr As SearchedInstrument In AllInstruments
                ' check if need to be added
                If searchedInstr.IsChecked = True Then
                    If Not strArgs = "" Then
                        strArgs = strArgs & "*"
                    End If
                    strArgs = strArgs & searchedInstr.ID.ToString()

                    ' Add the checked instrument
                    Dim instr As clsInstr = Globals.oInstData.getInstrByInstrID(searchedInstr.ID)
                    If instr IsNot Nothing AndAlso ((instr.CwTabIndxs And 2 ^ TabNumber) = 2 ^ TabNumber) Then
                        instr.CwTabIndxs = instr.CwTabIndxs - 2 ^ TabNumber
                    End If
                End If
            Next

            If Not strArgs = "" And Not workerAR.IsBusy Then
                If Globals.oInstData IsNot Nothing Then
                    strArgs = 2 ^ TabNumber & "!" & strArgs & "&IndxT=" & Globals.oInstData.GetInstrWithChangedTabIndx
                End If
                ' Go send the request
                workerAR.RunWorkerAsync(Globals.strURLServer & Globals.URL_ARInstr & "?flg=R&iCode=" & strArgs)
            End If
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub SearchTextBox_Search(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The search box writes its text through SearchText, whose setter refreshes the filter.
        SearchText = searchBox_Instr.Text
    End Sub

    Private Sub BorderAdd_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim cc As Control = TryCast(sender, Control)
        ' Accepts only a Control whose Tag is a SearchedInstrument; otherwise the click is
        ' ignored.
        If cc Is Nothing OrElse Not TypeOf cc.Tag Is SearchedInstrument Then Exit Sub

        Dim item As SearchedInstrument = CType(cc.Tag, SearchedInstrument)

        If item IsNot Nothing Then
            AddRemoveSingleInstrument(item)
        End If
        If lcv IsNot Nothing Then lcv.Refresh()
    End Sub

    Private Sub CommandBinding_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub infoImage_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Try
            ' Find the instrument from the sender
            If TypeOf sender Is Image AndAlso TypeOf DirectCast(sender, Image).Tag Is SearchedInstrument Then
                Dim instr As SearchedInstrument = TryCast(TryCast(sender, Image).Tag, SearchedInstrument)
                If instr IsNot Nothing Then
                    ' Opens an external page for the instrument, built from Globals.redirectASP,
                    ' the current locale ID and the feed code; failures are only logged.
                    Process.Start(Globals.redirectASP & "ID=" & 9 & "&LCID=" & Globals.CurrentLangLocaleID & "&IC=" & instr.FeedCode)
                End If
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Add instrument info button : " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateDBInstruments()
        If Not workerInstruments.IsBusy Then
            ' Sends the newest timestamp from the stored list as TS; it does nothing while an
            ' earlier instrument request is still running.
            workerInstruments.RunWorkerAsync(Globals.strURLServer & Globals.URL_GetRegSec & "?A=0" & "&TS=" & DBInstruments.LatestTimeStamp)
        End If
    End Sub

    'To isolate the field chooser from the datagrid - in order to be appeared in the location I want
    Private Sub xamDataGrid1_FieldChooserOpening(sender As Object, e As Infragistics.Windows.DataPresenter.Events.FieldChooserOpeningEventArgs)
        ' Places the field chooser at the mouse position in screen coordinates and pulls it back
        ' inside the screen bounds when it would overflow; any failure is ignored without logging.
        Try
            ' instantiate an empty point 
            Dim PositionMousePoint As Point = New Point()
            ' find the "senders" (the grid is supposed to be the source) position using the PointToScreen function
            PositionMousePoint = CType(e.Source, XamDataGrid).PointToScreen(Mouse.GetPosition(Me))
            e.ToolWindow.Top = PositionMousePoint.Y
            e.ToolWindow.Left = PositionMousePoint.X
            ' if it extends the screen's height then set the position accordingly to the screen's height minus the height of the Toolwindow minus 50 (task bar)
            If e.ToolWindow.Top + e.ToolWindow.Height > Screen.Height Then e.ToolWindow.Top = Screen.Height - e.ToolWindow.Height - 50
            ' if it extends the screen's width then set the position accordingly to the screen's width minus the width of the Toolwindow minus 30 
            If e.ToolWindow.Left + e.ToolWindow.Width > Screen.Width Then e.ToolWindow.Left = Screen.Width - e.ToolWindow.Width - 30
        Catch ex As Exception
            Return
        End Try
    End Sub

    ' Filter of the instruments view
    Private Function FilterInstrument(ByVal obj As Object) As Boolean
        Dim kind As InstrumentKind
        Dim typeInstr As String
        Dim item As SearchedInstrument

        ' Rejects anything that is not a SearchedInstrument, and any item whose Status is not 1.
        If obj IsNot Nothing Then
            If TypeOf obj Is SearchedInstrument Then
                item = TryCast(obj, SearchedInstrument)
            Else
                Return False
            End If
        Else
            Return False
        End If

        If item Is Nothing Then
            Return False
        End If
        If item.Status <> 1 Then
            Return False
        End If

        kind = CType(item.Kind, InstrumentKind)
        typeInstr = item.TypeInstrument

        ' A non-empty search text overrides the category and checked-only filters and matches
        ' through SearchedInstrContains.
        If SearchText Is Nothing Or SearchText = "" Then
            If isCheckedFilter Then
                Return item.IsChecked
            End If
            ' Crosses are treated as Majors, so both appear under the same root category.
            If kind = InstrumentKind.Crosses Then
                kind = InstrumentKind.Majors
            End If
            If kind = kindFilter Then
                ' For example, with subCategoryFilter "Indices#12#", an item of type "12" passes
                ' because "#12#" is contained, but type "1" fails because "#1#" is not.
                Return subCategoryFilter Is Nothing OrElse subCategoryFilter.Contains("#" & typeInstr & "#")
            End If
        Else
            Return item.SearchedInstrContains(SearchText)
        End If

        ' Reached when there is no search text, checked-only mode is off and the item's kind
        ' differs from kindFilter.
        Return False
    End Function


End Class
