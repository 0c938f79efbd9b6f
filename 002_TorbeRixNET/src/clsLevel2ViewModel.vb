' Maintains a Level 2 order book for one instrument. It loads liquidity providers, a synthetic DS
' buy/sell pair and the offer list from the server over HTTP on a background worker, then applies
' offer updates pushed in later. Responses are text frames that ParseLevel2InstrOffersParams
' splits into providers, DS parameters and offers, and ParseOfferItem adds, updates or removes
' each offer in BuyOffers and SellOffers. After changes, SortOffersCollections orders both sides,
' writes the best bid and ask for the selected provider back to the instrument, computes running
' totals and averages, and drives the bid/ask highlight state. lockSortOffersCollections
' serialises parsing and sorting, and the Loading flag makes pushed updates be ignored until a
' load completes.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Collections.ObjectModel
Imports System.ComponentModel


Public Class clsLevel2ViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Position in the sorted list beyond which offers are flagged hidden; the index counts every
    ''' offer on that side, including those filtered out by provider, so indexes 0 to 14 stay
    ''' visible.
    ''' </summary>
    Const MAX_VISIBLE_OFFERS As Integer = 15
    Private _currentInstrument As clsInstr
    Private _currentProvider As clsLevel2Provider
    Private _smartProvider As clsLevel2Provider
    Private _isLoading As Boolean
    ''' <summary>
    ''' Loads providers, DS parameters and offers for the current instrument; its argument carries
    ''' the unsubscribe query for the previous instrument, or an empty string.
    ''' </summary>
    Private workerLevel2Params As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Runs only the unsubscribe request started by Unsubscribe; its completion raises
    ''' UnsubscribeCompletedEvent.
    ''' </summary>
    Private workerUnsubscribe As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Ensures Loaded is raised only after the first successful load completion, not on later
    ''' instrument changes.
    ''' </summary>
    Private flag_LoadedEventRaised As Boolean
    ''' <summary>
    ''' Query string for the next load request, set by the CurrentInstrument setter just before the
    ''' worker starts and cleared once the response has been read.
    ''' </summary>
    Private WorkerLevel2Params_ASPParams As String = String.Empty
    ''' <summary>
    ''' Views over the offer collections, assigned from outside; when set, they are refreshed after
    ''' each sort so that hidden flags and totals show.
    ''' </summary>
    Public lcvSell As System.Windows.Data.ListCollectionView
    Public lcvBuy As System.Windows.Data.ListCollectionView
    ''' <summary>
    ''' Reset to zero on instrument change; DSSpread is the spread applied between the DS buy and
    ''' sell prices in UpdateDSOffers.
    ''' </summary>
    Public DSBidCount As Double
    Public DSAskCount As Double
    Public DSSpread As Double


#Region "Private Methods"

    ''' <summary>
    ''' Parses a full load response framed as "*L2SUB(end)*" body "*endp*". The body is split on "*"
    ''' into three sections: providers, DS parameters and offers, where "EMPTY" marks a missing
    ''' section. Providers and DS values are applied before the offers section is checked, so a
    ''' BadData return for a short offers section still leaves them updated. Any exception is logged
    ''' and returned as UnexpectedError.
    ''' </summary>
    Private Function ParseLevel2InstrOffersParams(ByVal aspResponse As String) As TorbeRix.NET.DTError
        Try

            If Not String.IsNullOrEmpty(aspResponse) Then

                ' The start marker is 12 characters and the end marker 6, so both are checked
                ' before the body is cut out.
                Dim l2SubStart As String = Left(aspResponse, 12)
                Dim l2SubEnd As String = Right(aspResponse, 6)

                ' A frame missing either marker is rejected before anything is changed.
                If l2SubStart <> "*L2SUB(end)*" Or l2SubEnd <> "*endp*" Then
                    Return DTError.BadData
                End If

                ' Body starts at position 13 and has length minus 18 characters; for a 30
                ' character frame this yields the 12 characters between the markers.
                aspResponse = Mid(aspResponse, 13, aspResponse.Length - 12 - 6)

                If Not String.IsNullOrEmpty(aspResponse) Then

                    If aspResponse = "*ERROR*" Then
                        Return DTError.UnexpectedError
                    ElseIf aspResponse = "*ERR:L*" Then
                        Return DTError.SessionInterrupted
                    Else
                        Dim dataArray() As String
                        dataArray = aspResponse.Split(New Char() {"*"c})

                        ' Provider rows are separated by "!" and fields by "#": ID, long name,
                        ' short name, minimum quantity, divisor, maximum quantity.
                        If dataArray(0) <> "EMPTY" Then ' pad4e v sluchau che nqama providori

                            ' parse liquidity providers
                            Dim arrRowDelim() As String = dataArray(0).Split(New Char() {"!"c})
                            Dim arrFieldDelim() As String

                            ' The provider list and selection are rebuilt from scratch on each
                            ' load; RunWorkerCompleted later picks provider 1 when the selection
                            ' is still empty.
                            LiquidityProviders.Clear()
                            Me.CurrentProvider = Nothing
                            Dim ID As Int64
                            Dim liquidityProvider As clsLevel2Provider

                            For Each provider As String In arrRowDelim
                                arrFieldDelim = provider.Split(New Char() {"#"c})
                                ID = CLng(arrFieldDelim(0))
                                ' If an ID appears twice in the same response, only its first row
                                ' is kept, because the second finds the existing entry.
                                liquidityProvider = Me.GetProviderItem(ID)
                                If liquidityProvider Is Nothing Then
                                    'Parse Each Provider
                                    liquidityProvider = New clsLevel2Provider
                                    LiquidityProviders.Add(liquidityProvider)
                                    liquidityProvider.ID = ID
                                    liquidityProvider.LongName = arrFieldDelim(1)
                                    liquidityProvider.ShortName = arrFieldDelim(2)
                                    liquidityProvider.MinQuantity = calc.Srv2LocDbl(arrFieldDelim(3))
                                    liquidityProvider.Divisior = calc.Srv2LocDbl(arrFieldDelim(4))
                                    liquidityProvider.MaxQuantity = calc.Srv2LocDbl(arrFieldDelim(5))
                                End If
                            Next
                        End If 'kraq na dataArray(0) <> "EMPTY"


                        ' DS fields are "#"-separated; field 0 is not read, 1 is the buy quantity,
                        ' 2 the sell quantity and 3 the spread, the same layout
                        ' UpdateDSOffersParameters takes.
                        If dataArray(1) <> "EMPTY" Then ' pad4e v sluchau che nqama ofersy
                            ' parse DSSellOffer buy offer i DSSellOffer sell offer
                            Dim arrFieldDelim() As String = dataArray(1).Split(New Char() {"#"c})
                            ' The provider with ID 0 supplies the name shown on both DS offers;
                            ' without it the names stay as they were.
                            Dim dsOffer As clsLevel2Provider = GetProviderItem(0)

                            If dsOffer IsNot Nothing Then
                                Me.DSBuyOffer.StpName = dsOffer.ShortName
                                Me.DSSellOffer.StpName = dsOffer.ShortName
                            End If

                            Me.DSBuyOffer.Quantity = calc.Srv2LocDbl(arrFieldDelim(1))
                            Me.DSSellOffer.Quantity = calc.Srv2LocDbl(arrFieldDelim(2))
                            Me.DSSpread = calc.Srv2LocDbl(arrFieldDelim(3))
                        End If

                        ' The offers section is split on "{" into last feed time, last feed column
                        ' and a "|"-separated list of offers, each of which is a "#"-separated
                        ' list of tagged fields.
                        If dataArray(2) <> "EMPTY" Then ' pad4e v sluchau che nqama ofersy
                            ' parse level2 offers

                            Dim offersArray() As String = dataArray(2).Split(New Char() {"{"c})

                            ' Fewer than three parts means the offer list itself is absent, which
                            ' is treated as bad data.
                            If offersArray.Length > 2 Then
                                'Get Last Feed and Column. Then get afers!
                                If Not String.IsNullOrEmpty(offersArray(0)) Then
                                    ' The feed time is optional; an empty first part leaves the
                                    ' previous value on oLevel2Data.
                                    oLevel2Data.LastFeedDateTime = calc.Srv2LocDT(offersArray(0))
                                End If
                                oLevel2Data.LastFeedColumn = CInt(offersArray(1))
                                Dim offers() As String = offersArray(2).Split(New Char() {"|"c})
                                If offers.Length > 0 Then
                                    For i As Integer = 0 To offers.Length - 1
                                        ' Each offer is applied on its own, and the result of one
                                        ' offer does not stop the rest.
                                        If ParseOfferItem(offers(i).Split(New Char() {"#"c})) <> DTError.NoError Then
                                        End If
                                    Next
                                End If

                            Else
                                Return DTError.BadData
                            End If
                        End If

                    End If
                Else
                    Return DTError.BadData
                End If
                Return DTError.NoError
            Else
                Return DTError.BadData
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("ParsLevel2InstrumentParameters error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' Applies a batch of pushed offers, each one a "#"-separated field array, in order, so a
    ''' delete following an add for the same ID removes it. An empty batch is BadData; results of
    ''' individual offers are not checked.
    ''' </summary>
    Private Function ParseOffersArray(ByVal offersArray() As String) As TorbeRix.NET.DTError
        Try
            If offersArray.Length > 0 Then
                Dim offerParamsArray() As String
                For i As Integer = 0 To offersArray.Length - 1
                    offerParamsArray = offersArray(i).Split(New Char() {"#"c})
                    ParseOfferItem(offerParamsArray)
                Next
            Else
                Return DTError.BadData
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Level2ViewModel.ParseOffersArray error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
        Return DTError.NoError
    End Function

    Private Function ParseOfferItem(ByVal offerParamsArray() As String) As TorbeRix.NET.DTError
        Try
            Dim ClnAccsID As Int64
            Dim StpID As Int64
            Dim OfferBS As String = String.Empty
            Dim updateType As String = String.Empty
            Dim OfferDate As Date
            Dim OfferID As Int64
            Dim Quantity As Double
            Dim Price As Double
            Dim InstrID As Int64

            Dim oOffer As clsLevel2Offer
            Dim level2Offer As clsLevel2Offer
            Dim InstrumentChange As String
            Dim oInstr As clsInstr
            Dim liquidityProvider As clsLevel2Provider


            For Each offerParam As String In offerParamsArray

                ' Empty fields, such as those produced by a trailing "#", are skipped.
                If Not String.IsNullOrEmpty(offerParam) Then
                    Select Case Left(offerParam, 1)
                        Case "I"
                            InstrID = CLng(offerParam.Remove(0, 1))
                        Case "B"
                            OfferBS = offerParam.Remove(0, 1)
                        Case "C"
                            Quantity = calc.Srv2LocDbl(offerParam.Remove(0, 1))
                        Case "P"
                            Price = calc.Srv2LocDbl(offerParam.Remove(0, 1))
                        Case "D"
                            OfferDate = calc.Srv2LocDT(offerParam.Remove(0, 1))
                        Case "O"
                            OfferID = CLng(offerParam.Remove(0, 1))
                        Case "M"
                            updateType = offerParam.Remove(0, 1)
                        Case "A"
                            ClnAccsID = CLng(offerParam.Remove(0, 1))
                        Case "L"
                            StpID = CLng(offerParam.Remove(0, 1))
                    End Select
                End If
            Next

            ' Only update types A and D and sides B and S are accepted; anything else returns
            ' before the collections are touched.
            If Not (updateType = "A" Or updateType = "D") Or Not (OfferBS = "B" Or OfferBS = "S") Then
                Return DTError.BadData
            End If

            If updateType = "A" Then
                ' An existing offer with the same ID and side is updated in place, so it keeps its
                ' position until the next sort.
                oOffer = Me.GetOfferItem(OfferID, OfferBS)
                InstrumentChange = String.Empty
                ' Only a new offer is added to a collection; InstrumentChange records which side
                ' to add it to after the fields are filled in.
                If oOffer Is Nothing Then
                    oOffer = New clsLevel2Offer
                    oInstr = oInstData.getInstrByInstrID(InstrID)
                    If oInstr IsNot Nothing Then
                        oOffer.InstrumentRound = oInstr.intRound
                        oOffer.InstrumentKind = oInstr.Kind
                    Else
                        ' When the instrument is unknown, prices for the offer are rounded to 5
                        ' decimals.
                        oOffer.InstrumentRound = 5
                    End If

                    InstrumentChange = OfferBS
                End If

                oOffer.InstrID = InstrID
                oOffer.BS = OfferBS
                oOffer.Quantity = Quantity
                oOffer.Price = Price
                oOffer.OrdDate = OfferDate
                oOffer.ID = OfferID
                oOffer.ClnAccsID = ClnAccsID

                ' The provider name is looked up only when the provider changes or no name is set
                ' yet. If the provider is not in the list, the old name stays.
                If StpID <> oOffer.StpID Or String.IsNullOrEmpty(oOffer.StpName) Then
                    liquidityProvider = Me.GetProviderItem(StpID)
                    If liquidityProvider IsNot Nothing Then
                        oOffer.StpName = liquidityProvider.ShortName
                    End If
                End If
                oOffer.StpID = StpID

                If Not String.IsNullOrEmpty(InstrumentChange) Then
                    If InstrumentChange = "B" Then
                        Me.BuyOffers.Add(oOffer)
                    ElseIf InstrumentChange = "S" Then
                        Me.SellOffers.Add(oOffer)
                    End If
                End If

            ElseIf updateType = "D" Then
                ' Deleting an offer that is not present is ignored and still returns NoError.
                level2Offer = Me.GetOfferItem(OfferID, OfferBS)
                If Not level2Offer Is Nothing Then
                    If OfferBS = "B" Then
                        Me.BuyOffers.Remove(level2Offer)
                    ElseIf OfferBS = "S" Then
                        Me.SellOffers.Remove(level2Offer)
                    End If
                End If
            End If

            Return DTError.NoError

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2.ParseOfferItem() error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

    ''' <summary>
    ''' Checks the "*L2UNS(end)*" ... "*endp*" frame of an unsubscribe reply. Any body, "OK" or not,
    ''' gives NoError once the markers match.
    ''' </summary>
    Private Function ParseLevel2UnsubscriptResult(ByVal aspResponse As String) As TorbeRix.NET.DTError
        Try
            If Not String.IsNullOrEmpty(aspResponse) Then

                Dim l2UnsubStart As String = Left(aspResponse, 12)
                Dim l2UnsubEnd As String = Right(aspResponse, 6)

                If l2UnsubStart <> "*L2UNS(end)*" Or l2UnsubEnd <> "*endp*" Then
                    Return DTError.BadData
                End If

                aspResponse = Mid(aspResponse, 13, aspResponse.Length - 12 - 6)

                If aspResponse = "OK" Then
                    'unsubscribe is ok
                End If

                Return DTError.NoError
            Else
                Return DTError.BadData
            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("ParseLevel2SubscriptResult Error: " & ex.Message)
            Return DTError.UnexpectedError
        End Try
    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Returns the first provider with the given ID, or Nothing when none matches.
    ''' </summary>
    Public Function GetProviderItem(ByVal ID As Int64) As clsLevel2Provider
        Dim providerQuery = (From p As clsLevel2Provider In LiquidityProviders _
                            Where p.ID = ID).ToList()
        Dim providerObservableCollection As New ObservableCollection(Of clsLevel2Provider)(providerQuery)
        If providerObservableCollection.Count = 0 Then
            Return Nothing
        End If
        Return providerObservableCollection(0)
    End Function

    ''' <summary>
    ''' Searches only the collection for the given side and returns the first offer with that ID.
    ''' For a side other than B or S it returns Nothing.
    ''' </summary>
    Private Function GetOfferItem(ByVal id As Int64, ByVal offerBS As String)
        Dim offerQuery = From p As clsLevel2Offer In BuyOffers _
                         Where p.ID = id
        If offerBS = "B" Then
            offerQuery = (From p As clsLevel2Offer In BuyOffers _
                            Where p.ID = id)
        ElseIf offerBS = "S" Then
            offerQuery = (From p As clsLevel2Offer In SellOffers _
                            Where p.ID = id)
        Else
            Return Nothing
        End If


        Dim offerObservableCollection As New ObservableCollection(Of clsLevel2Offer)(offerQuery)
        If offerObservableCollection.Count = 0 Then
            Return Nothing
        End If
        Return offerObservableCollection(0)
    End Function

    ''' <summary>
    ''' Wires both workers, then sets the instrument. The setter starts the load and the DS prices
    ''' are computed right away. The DS buy and sell offers are added once here and survive later
    ''' reinitialisations.
    ''' </summary>
    Public Sub New(ByVal instrument As clsInstr)
        MyBase.New()
        AddHandler workerLevel2Params.DoWork, AddressOf WorkerLevel2Params_DoWork
        AddHandler workerLevel2Params.RunWorkerCompleted, AddressOf WorkerLevel2Params_RunWorkerCompleted
        AddHandler workerUnsubscribe.DoWork, AddressOf workerUnsubscribe_DoWork
        AddHandler workerUnsubscribe.RunWorkerCompleted, AddressOf workerUnsubscribe_RunWorkerCompleted


        If instrument IsNot Nothing Then
            Me.CurrentInstrument = instrument

            Me.UpdateDSOffers()

            ' The same lock as sorting and parsing, so that the worker cannot change the
            ' collections while the DS offers are inserted.
            SyncLock lockSortOffersCollections
                Me.BuyOffers.Add(Me.DSBuyOffer)
                Me.SellOffers.Add(Me.DSSellOffer)
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Prices the synthetic DS pair from the instrument's bid. spreadG is half of the difference
    ''' between the instrument spread and DSSpread. The buy price is Bid plus spreadG and the sell
    ''' price is the buy price plus DSSpread, rounded to intRound. For example, Bid 1.10000,
    ''' GetSpread(0) 0.0004, DSSpread 0.0002 and intRound 5 give spreadG 0.0001, buy 1.10010 and
    ''' sell 1.10030.
    ''' </summary>
    Private Sub UpdateDSOffers()
        '//spread raznica mejdu dva poslednite price-a D MNQAMA VLIQNIE V S I V MT4
        Dim spreadG As Double = ((Me.CurrentInstrument.GetSpread(0) - Me.DSSpread) / 2)


        Me.DSBuyOffer.Price = Math.Round(Me.CurrentInstrument.Bid + spreadG, Me.CurrentInstrument.intRound)

        Me.DSSellOffer.Price = Math.Round(Me.DSBuyOffer.Price + Me.DSSpread, Me.CurrentInstrument.intRound)

        ' 16.10.2016 Dobaveno zatova che v S level 2 ne moje da se razbere 4islto li e instrumenta 

        Me.DSSellOffer.InstrumentRound = Me.CurrentInstrument.intRound
        ' Rounding and kind are copied onto the DS offers, since they carry no instrument of their
        ' own.
        Me.DSBuyOffer.InstrumentRound = Me.CurrentInstrument.intRound

        Me.DSBuyOffer.InstrumentKind = Me.CurrentInstrument.Kind
        Me.DSSellOffer.InstrumentKind = Me.CurrentInstrument.Kind
        ' The DS prices can change rank, so the book is sorted again and the best prices are
        ' recomputed.
        Me.SortOffersCollections()
    End Sub

    ''' <summary>
    ''' Guards AreSegaSeAboniraiZaQuotesReceived so that the quote handler is attached at most once.
    ''' </summary>
    Private samoVednuj As Boolean
    Private Sub QuotesReceivedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' While a load is in progress the DS prices are left alone; RunWorkerCompleted recomputes
        ' them when loading ends.
        If Not Me.IsLoading Then Me.UpdateDSOffers()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. First it sends the unsubscribe for the previous instrument
    ''' synchronously, when one is passed, and then it requests the new instrument's data. The parse
    ''' runs under the lock. Its result is discarded, and failures show only in the error log.
    ''' </summary>
    Private Sub WorkerLevel2Params_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim response As HttpWebResponse = Nothing
        Dim readStream As StreamReader = Nothing
        Try
            If e.Argument IsNot Nothing AndAlso e.Argument <> String.Empty Then
                ' Called directly, not through workerUnsubscribe, so UnsubscribeCompletedEvent is
                ' not raised for this unsubscribe.
                workerUnsubscribe_DoWork(Nothing, New System.ComponentModel.DoWorkEventArgs(e.Argument.ToString))
            End If
            ' Cookies come from the shared container so that the request carries the same session
            ' as the rest of the application.
            Dim request As HttpWebRequest = HttpWebRequest.Create(strURLServer & URL_Level2LP & WorkerLevel2Params_ASPParams)
            request.CookieContainer = Globals.CookieContainer

            response = request.GetResponse()
            ' Get the stream associated with the response.
            Dim receiveStream As Stream = response.GetResponseStream()

            ' Pipes the stream to a higher level stream reader with the required encoding format. 
            readStream = New StreamReader(receiveStream)
            Dim response_ASPResult As String = readStream.ReadToEnd()
            ' Cleared after the read, so a later run without a new query does not repeat this one.
            WorkerLevel2Params_ASPParams = String.Empty

            SyncLock lockSortOffersCollections
                Dim result As TorbeRix.NET.DTError = Me.ParseLevel2InstrOffersParams(response_ASPResult)
            End SyncLock
            response.Close()
            readStream.Close()
            ' Sorting happens after the streams are closed, and it takes the lock itself.
            Me.SortOffersCollections()

        Catch ex As Exception
            Util1.WriteToErrorLog("*** worker_DoWork: " & ex.Message)
        Finally
            ' Closing happens again in Finally so that the streams are released when parsing or
            ' reading throws; the second close on the success path is harmless.
            If readStream IsNot Nothing Then readStream.Close()
            If response IsNot Nothing Then response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the thread that started it. It selects provider 1 when the
    ''' parse left no selection, always sets SmartProvider to provider 1, and reprices the DS
    ''' offers. Then it clears Loading, which reopens UpdateOffers and the quote handler.
    ''' </summary>
    Private Sub WorkerLevel2Params_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try

            If Me.CurrentProvider Is Nothing Then
                Me.CurrentProvider = Me.GetProviderItem(1)
            End If

            Me.SmartProvider = Me.GetProviderItem(1)

            Me.UpdateDSOffers()


            Me.Loading = False
            If Not flag_LoadedEventRaised Then
                RaiseEvent Loaded(Me)
                flag_LoadedEventRaised = True
            End If

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 WorkerLevel2Params_RunWorkerCompleted: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the unsubscribe query passed as the argument and logs a reply that fails the frame
    ''' check. It is called both as workerUnsubscribe's handler and directly from the load worker.
    ''' </summary>
    Private Sub workerUnsubscribe_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim unsubscribeSqlParams As String = CStr(e.Argument)
        Dim response As HttpWebResponse = Nothing
        Dim readStream As StreamReader = Nothing
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(strURLServer & URL_Level2LP & unsubscribeSqlParams)
            request.CookieContainer = Globals.CookieContainer

            response = request.GetResponse()
            ' Get the stream associated with the response.
            Dim receiveStream As Stream = response.GetResponseStream()

            ' Pipes the stream to a higher level stream reader with the required encoding format. 
            readStream = New StreamReader(receiveStream)

            Dim response_Level2Result As String = readStream.ReadToEnd()

            Dim result As TorbeRix.NET.DTError = Me.ParseLevel2UnsubscriptResult(response_Level2Result)

            If result <> TorbeRix.NET.DTError.NoError Then
                Util1.WriteToErrorLog("Level2.workerUnsubscribe_DoWork -> ParseLevel2UnsubscriptResult return error: " & result.ToString)
            End If

            response.Close()
            readStream.Close()
        Catch ex As Exception
            Util1.WriteToErrorLog("*** worker_DoWork: " & ex.Message)
            Return
        Finally
            If readStream IsNot Nothing Then readStream.Close()
            If response IsNot Nothing Then response.Close()
        End Try

    End Sub

    Private Sub workerUnsubscribe_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Raised on every completion of workerUnsubscribe, including when the request failed and
        ' was only logged.
        RaiseEvent UnsubscribeCompletedEvent(Me)
    End Sub


#End Region

#Region "Public Interface"
    ''' <summary>
    ''' Entry point for pushed offer batches. While loading they are dropped and NoError is
    ''' returned, because the load response replaces the book anyway. The caller must sort
    ''' afterwards, since this call does not.
    ''' </summary>
    Public Function UpdateOffers(ByVal offersArray() As String) As TorbeRix.NET.DTError
        'run when we receive SRV:L_FRESH for instrument which is opened in Level 2
        If Not Me.IsLoading Then
            Return Me.ParseOffersArray(offersArray)
        End If
        Return TorbeRix.NET.DTError.NoError
    End Function

    ''' <summary>
    ''' Index 0 is not read. Only quantities and spread are stored, and the DS prices pick up the
    ''' new spread at the next UpdateDSOffers call.
    ''' </summary>
    Public Sub UpdateDSOffersParameters(ByVal offersParams() As String)
        Try
            Me.DSBuyOffer.Quantity = calc.Srv2LocDbl(offersParams(1))
            Me.DSSellOffer.Quantity = calc.Srv2LocDbl(offersParams(2))
            Me.DSSpread = calc.Srv2LocDbl(offersParams(3))
        Catch ex As Exception
            Util1.WriteToErrorLog("Level2Model UpdateDSOffersParameters: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by sorting, the worker's parse and the constructor. Monitor locks can be re-entered,
    ''' so SortOffersCollections may be called from inside another SyncLock on this object on the
    ''' same thread.
    ''' </summary>
    Dim lockSortOffersCollections As New Object
    ''' <summary>
    ''' Sorts buys by price from high to low and sells from low to high. Then it sets the
    ''' instrument's Level2Bid and Level2Ask from the top offer, or from the first offer of the
    ''' selected provider unless provider 1 or ShowAllOffers applies. For each included offer it
    ''' fills background index, running quantity and running average price, and it ends by updating
    ''' the highlight states.
    ''' </summary>
    Public Sub SortOffersCollections()
        Try

            SyncLock lockSortOffersCollections
                Me.BuyOffers.Sort(Function(p) p.Price, System.ComponentModel.ListSortDirection.Descending)
                Me.SellOffers.Sort(Function(p) p.Price, System.ComponentModel.ListSortDirection.Ascending)

                ' The old best prices are saved before they are overwritten, so
                ' SetQuoteVisualState compares the new values with these.
                previousAsk = Me.CurrentInstrument.Level2Ask
                previousBid = Me.CurrentInstrument.Level2Bid

                If Me.BuyOffers.Count > 0 And Not Me.CurrentProvider Is Nothing Then

                    If Me.CurrentProvider.ID = 1 Or Me.ShowAllOffers Then
                        Me.CurrentInstrument.Level2Bid = Me.BuyOffers(0).Price
                    Else
                        Dim currentBuyOffer As clsLevel2Offer = Nothing
                        Try
                            ' First throws when the provider has no offer on this side, and that
                            ' case sets the price to 0.
                            currentBuyOffer = Me.BuyOffers.First(Function(p) p.StpID = Me.CurrentProvider.ID)
                            Me.CurrentInstrument.Level2Bid = currentBuyOffer.Price
                        Catch ex As Exception
                            Me.CurrentInstrument.Level2Bid = 0
                        End Try
                    End If

                End If
                If Me.SellOffers.Count > 0 And Not Me.CurrentProvider Is Nothing Then
                    If Me.CurrentProvider.ID = 1 Or Me.ShowAllOffers Then
                        Me.CurrentInstrument.Level2Ask = Me.SellOffers(0).Price
                    Else
                        Dim currentSellOffer As clsLevel2Offer = Nothing
                        Try
                            currentSellOffer = Me.SellOffers.First(Function(p) p.StpID = Me.CurrentProvider.ID)
                            Me.CurrentInstrument.Level2Ask = currentSellOffer.Price
                        Catch ex As Exception
                            Me.CurrentInstrument.Level2Ask = 0
                        End Try
                    End If
                End If

                Dim AmountInBuy As Double = 0
                Dim TotalPriceInBuy As Double = 0
                Dim bgNumberBuy As Integer = 0
                Dim previousPriceBuy As Double = 0

                ' Without a selected provider, totals and backgrounds are not computed; only the
                ' highlight state is refreshed.
                If Me.CurrentProvider Is Nothing Then
                    Me.SetQuoteVisualState()
                    Exit Sub
                End If

                For i As Integer = 0 To Me.BuyOffers.Count - 1
                    ' Provider 1 or ShowAllOffers includes every offer; otherwise only the
                    ' selected provider's offers get totals.
                    If Me.CurrentProvider.ID = Me.BuyOffers(i).StpID Or Me.CurrentProvider.ID = 1 Or Me.ShowAllOffers Then
                        ' The background index advances once per distinct price and then wraps to
                        ' 1, skipping 0. With three brushes, successive prices get 1, 2, 1, 2, and
                        ' equal prices share one index.
                        If Not (previousPriceBuy = Me.BuyOffers(i).Price) Then
                            bgNumberBuy += 1
                            If bgNumberBuy > Globals.Level2backgroundBrushes.Count - 1 Then
                                bgNumberBuy = 1
                            End If

                            previousPriceBuy = Me.BuyOffers(i).Price
                        End If

                        Me.BuyOffers(i).BackgroundN = bgNumberBuy
                        ' The running totals give a volume-weighted average from the top of the
                        ' book down. For example, 2 at 1.2 then 3 at 1.1 give totals 2 and 5 and
                        ' averages 1.2 and (2.4 + 3.3) / 5 = 1.14.
                        TotalPriceInBuy += Me.BuyOffers(i).Price * Me.BuyOffers(i).Quantity
                        AmountInBuy += Me.BuyOffers(i).Quantity
                        Me.BuyOffers(i).TotalQuantity = AmountInBuy
                        Me.BuyOffers(i).AveragePrice = TotalPriceInBuy / AmountInBuy
                    End If
                    Me.BuyOffers(i).HideOffer = (i >= MAX_VISIBLE_OFFERS)
                Next
                ' Any exception from the refresh is swallowed so that the sell side and the
                ' highlight state are still processed.
                Try
                    If Not Me.lcvBuy Is Nothing Then Me.lcvBuy.Refresh()
                Catch ex As Exception

                End Try

                ' The buy accumulators are reset and reused for the sell side, so sell totals
                ' start again from the best ask.
                AmountInBuy = 0
                TotalPriceInBuy = 0
                previousPriceBuy = 0

                Dim bgNumberSell As Integer = 0
                For j As Integer = 0 To Me.SellOffers.Count - 1
                    If Me.CurrentProvider.ID = Me.SellOffers(j).StpID Or Me.CurrentProvider.ID = 1 Or Me.ShowAllOffers Then
                        If Not (previousPriceBuy = Me.SellOffers(j).Price) Then
                            bgNumberSell += 1
                            If bgNumberSell > Globals.Level2backgroundBrushes.Count - 1 Then
                                bgNumberSell = 1
                            End If

                            previousPriceBuy = Me.SellOffers(j).Price
                        End If

                        Me.SellOffers(j).BackgroundN = bgNumberSell
                        TotalPriceInBuy += Me.SellOffers(j).Price * Me.SellOffers(j).Quantity
                        AmountInBuy += Me.SellOffers(j).Quantity
                        Me.SellOffers(j).TotalQuantity = AmountInBuy
                        Me.SellOffers(j).AveragePrice = TotalPriceInBuy / AmountInBuy
                    End If
                    Me.SellOffers(j).HideOffer = (j >= MAX_VISIBLE_OFFERS)
                Next
                Try
                    If Not Me.lcvSell Is Nothing Then Me.lcvSell.Refresh()
                Catch ex As Exception

                End Try

                Me.SetQuoteVisualState()

            End SyncLock


        Catch ex As Exception
            Util1.WriteToErrorLog("Level2ViewModel SortOffers: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Removes every offer except the two DS offers, so the DS pair stays in place across
    ''' instrument changes. Snapshots are taken with ToList so that removal does not change a
    ''' collection while it is being enumerated.
    ''' </summary>
    Public Sub PrepairForReInitialization()
        Try
            Dim offersToRemove As List(Of clsLevel2Offer) = (From p As clsLevel2Offer In Me.BuyOffers Where p IsNot Me.DSBuyOffer).ToList()

            For Each offer As clsLevel2Offer In offersToRemove
                Me.BuyOffers.Remove(offer)
            Next

            Dim offersSellToRemove As List(Of clsLevel2Offer) = (From p As clsLevel2Offer In Me.SellOffers Where p IsNot Me.DSSellOffer).ToList()

            For Each offer As clsLevel2Offer In offersSellToRemove
                Me.SellOffers.Remove(offer)
            Next

        Catch ex As Exception
            Util1.WriteToErrorLog("Level2 model PrepairForReSubsription error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the quote handler once. RemoveHandlers does not reset samoVednuj, so calling this
    ''' again after a removal does not reattach the handler.
    ''' </summary>
    Public Sub AreSegaSeAboniraiZaQuotesReceived()
        If Not samoVednuj Then
            AddHandler Globals.DeltaEvents.QuotesReceived, AddressOf QuotesReceivedEventHandler
            samoVednuj = True
        End If

    End Sub

    Public Sub Unsubscribe()
        If Not Me.workerUnsubscribe.IsBusy Then
            ' A request is sent only when no earlier unsubscribe is still running; a call made
            ' during one is dropped.
            Me.workerUnsubscribe.RunWorkerAsync(String.Format("?ID={0}&R=1", Me.CurrentInstrument.lngInstrID))

        End If
    End Sub

    Public Sub RemoveHandlers()
        RemoveHandler Globals.DeltaEvents.QuotesReceived, AddressOf QuotesReceivedEventHandler
    End Sub

    ''' <summary>
    ''' Changing the instrument is ignored while loading, while the load worker is busy, for
    ''' Nothing, or for the same instrument. In those cases PropertyChanged is still raised so that
    ''' bound controls re-read the unchanged value. If a view model already exists for the new
    ''' instrument, a message is shown instead.
    ''' </summary>
    Public Property CurrentInstrument As clsInstr
        Get
            Return Me._currentInstrument
        End Get
        Set(ByVal value As clsInstr)
            If Not Me._currentInstrument Is value And Not Me.Loading And Not value Is Nothing And Not Me.workerLevel2Params.IsBusy Then
                Try
                    If oLevel2Data.GetLevel2ViewModel(value.lngInstrID) Is Nothing Then
                        'ako ne e ima taka level2ViewModel okazavame go
                        Me.Loading = True
                        Me.PrepairForReInitialization()

                        Me.DSAskCount = 0
                        Me.DSBidCount = 0
                        Me.DSSpread = 0
                        ' 16.10.2016 Zatfrivame be4kata I TRI Providera, zashtoto ne moje da razbrem kvi s4e instrumenta
                        Me.LiquidityProviders.Clear()
                        Dim unsubscribeSqlParams As String = String.Empty
                        ' The query for the old instrument is taken before the field is replaced;
                        ' on the first assignment it stays empty and the worker skips the
                        ' unsubscribe.
                        If Not Me._currentInstrument Is Nothing Then
                            unsubscribeSqlParams = String.Format("?ID={0}&R=1", Me._currentInstrument.lngInstrID)
                        End If

                        Me._currentInstrument = value
                        Me.OnPropertyChange("CurrentInstrument")

                        ' LP, DS and A request the three sections that
                        ' ParseLevel2InstrOffersParams expects.
                        Me.WorkerLevel2Params_ASPParams = "?ID=" & Me._currentInstrument.lngInstrID & "&LP=1&DS=1&A=1"
                        Me.workerLevel2Params.RunWorkerAsync(unsubscribeSqlParams)
                    Else
                        Dim Message As String = "Level 2 for instrument " & value.DispCode & " is allready open!"
                        Dim Title As String = "Warning!"
                        Dim DialogType = DeltaDialogTypeEnum.SimpleMessage
                        Dim Result As Boolean = False
                        Dim FocusText As String = ""
                        DeltaFormsManager.ShowDialogWindow(Message, Title, DialogType, Result, FocusText, MessageTypeEnum.Info)
                    End If

                Catch ex As Exception
                    Util1.WriteToErrorLog("Level2ViewModel change instrument error: " & ex.Message)
                End Try
            Else
                Me.OnPropertyChange("CurrentInstrument")
            End If
        End Set
    End Property

    Public Property CurrentProvider As clsLevel2Provider
        Get
            Return Me._currentProvider
        End Get
        Set(ByVal value As clsLevel2Provider)
            Me._currentProvider = value
            Me.OnPropertyChange("CurrentProvider")
        End Set
    End Property

    Public Property SmartProvider As clsLevel2Provider
        Get
            Return Me._smartProvider
        End Get
        Set(ByVal value As clsLevel2Provider)
            Me._smartProvider = value
            Me.OnPropertyChange("SmartProvider")
        End Set
    End Property

    ''' <summary>
    ''' Raises both Loading and IsLoading so that bindings on the public read-only property are
    ''' refreshed too.
    ''' </summary>
    Private Property Loading As Boolean
        Get
            Return Me._isLoading
        End Get
        Set(ByVal value As Boolean)
            Me._isLoading = value
            Me.OnPropertyChange("Loading")
            Me.OnPropertyChange("IsLoading")
        End Set
    End Property


    Dim _ShowAllOffers As Boolean
    ''' <summary>
    ''' No change notification is raised; a new value takes effect at the next
    ''' SortOffersCollections.
    ''' </summary>
    Public Property ShowAllOffers As Boolean
        Get
            Return Me._ShowAllOffers
        End Get
        Set(ByVal value As Boolean)
            Me._ShowAllOffers = value

        End Set
    End Property


    Public ReadOnly Property IsLoading As Boolean
        Get
            Return Me._isLoading
        End Get
    End Property

    Public ReadOnly Property SellOffers As ObservableCollectionEx(Of clsLevel2Offer)
        Get
            Return Me._sellOffers
        End Get
    End Property
    ''' <summary>
    ''' The synthetic sell offer, created with the view model and kept in SellOffers for its whole
    ''' life.
    ''' </summary>
    Private DSSellOffer As New clsLevel2Offer
    Private _sellOffers As New ObservableCollectionEx(Of clsLevel2Offer)

    Public ReadOnly Property BuyOffers As ObservableCollectionEx(Of clsLevel2Offer)
        Get
            Return Me._buyOffers
        End Get
    End Property
    ''' <summary>
    ''' The synthetic buy offer, kept in BuyOffers for the view model's whole life like the sell
    ''' one.
    ''' </summary>
    Private DSBuyOffer As New clsLevel2Offer
    Private _buyOffers As New ObservableCollectionEx(Of clsLevel2Offer)


    Property LiquidityProviders As New ObservableCollectionEx(Of clsLevel2Provider)

    Public Delegate Sub ViewModelLoadedEventHandler(ByVal sender As clsLevel2ViewModel)
    Public Event Loaded As ViewModelLoadedEventHandler

    Private Sub clsLevel2ViewModel_Loaded(sender As clsLevel2ViewModel) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Best prices before the latest sort, compared with the new ones in SetQuoteVisualState.
    ''' </summary>
    Dim previousAsk As Double
    Dim previousBid As Double
    ''' <summary>
    ''' Sort passes since the last price change on each side, used to age the highlight.
    ''' </summary>
    Dim askN As Integer = 0
    Dim bidN As Integer = 0
    Private _l2askQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear
    Private _l2bidQuoteVisualState As QuotesVisualStates = QuotesVisualStates.Clear
    ''' <summary>
    ''' A highlight stays on the background for 2 passes, then on the text up to pass 80, and is
    ''' then cleared.
    ''' </summary>
    Const CLEAR_BACKGROUND_HIGHLIGHT_COUNT As Integer = 2
    Const CLEAR_TEXT_HIGHLIGHT_COUNT As Integer = 80

    Public Property L2AskQuoteVisualState As QuotesVisualStates
        Get
            Return _l2askQuoteVisualState
        End Get
        Set(value As QuotesVisualStates)
            _l2askQuoteVisualState = value
            Me.OnPropertyChange("L2AskQuoteVisualState")
        End Set
    End Property

    Public Property L2BidQuoteVisualState As QuotesVisualStates
        Get
            Return _l2bidQuoteVisualState
        End Get
        Set(value As QuotesVisualStates)
            _l2bidQuoteVisualState = value
            Me.OnPropertyChange("L2BidQuoteVisualState")
        End Set
    End Property

    ''' <summary>
    ''' Highlights price moves. A change in the bid or ask resets its counter and sets an up or down
    ''' background highlight. After more than 2 passes without change it becomes a text highlight,
    ''' and after more than 80 passes it is cleared. When the instrument is missing or its market is
    ''' closed, both sides are cleared and the counters are left as they are.
    ''' </summary>
    Private Sub SetQuoteVisualState()

        If Me.CurrentInstrument Is Nothing Then
            Me.L2BidQuoteVisualState = QuotesVisualStates.Clear
            Me.L2AskQuoteVisualState = QuotesVisualStates.Clear
            Exit Sub
        End If
        If Not Me.CurrentInstrument.IsMarketOpenBool Then
            Me.L2BidQuoteVisualState = QuotesVisualStates.Clear
            Me.L2AskQuoteVisualState = QuotesVisualStates.Clear
            Exit Sub
        End If
        askN += 1
        bidN += 1

        ' A Double in an If is true when it is not zero, so a side whose previous price is 0 is
        ' skipped and gets no highlight.
        If previousBid Then
            If previousBid = Me.CurrentInstrument.Level2Bid Then
                ' For example, after a rise bidN is 0. Passes 1 and 2 keep UpHighlightBackground,
                ' pass 3 switches to UpHighlightText, and pass 81 clears it.
                If bidN > CLEAR_BACKGROUND_HIGHLIGHT_COUNT And bidN <= CLEAR_TEXT_HIGHLIGHT_COUNT Then
                    Select Case Me.L2BidQuoteVisualState
                        Case QuotesVisualStates.DownHighlightBackground
                            Me.L2BidQuoteVisualState = QuotesVisualStates.DownHighlightText
                        Case QuotesVisualStates.UpHighlightBackground
                            Me.L2BidQuoteVisualState = QuotesVisualStates.UpHighlightText

                    End Select
                ElseIf bidN > CLEAR_TEXT_HIGHLIGHT_COUNT Then
                    Me.L2BidQuoteVisualState = QuotesVisualStates.Clear
                End If
            ElseIf Me.CurrentInstrument.Level2Bid > previousBid Then    'Price > previousBid
                bidN = 0
                Me.L2BidQuoteVisualState = QuotesVisualStates.UpHighlightBackground
                previousBid = Me.CurrentInstrument.Level2Bid
            ElseIf Me.CurrentInstrument.Level2Bid < previousBid Then
                bidN = 0
                Me.L2BidQuoteVisualState = QuotesVisualStates.DownHighlightBackground
                previousBid = Me.CurrentInstrument.Level2Bid
            End If
        End If

        If previousAsk Then
            If previousAsk = Me.CurrentInstrument.Level2Ask Then
                If askN > CLEAR_BACKGROUND_HIGHLIGHT_COUNT And askN <= CLEAR_TEXT_HIGHLIGHT_COUNT Then
                    Select Case Me.L2AskQuoteVisualState
                        Case QuotesVisualStates.DownHighlightBackground
                            Me.L2AskQuoteVisualState = QuotesVisualStates.DownHighlightText
                        Case QuotesVisualStates.UpHighlightBackground
                            Me.L2AskQuoteVisualState = QuotesVisualStates.UpHighlightText

                    End Select
                ElseIf askN > CLEAR_TEXT_HIGHLIGHT_COUNT Then
                    Me.L2AskQuoteVisualState = QuotesVisualStates.Clear
                End If
            ElseIf Me.CurrentInstrument.Level2Ask > previousAsk Then
                askN = 0
                Me.L2AskQuoteVisualState = QuotesVisualStates.UpHighlightBackground
                previousAsk = Me.CurrentInstrument.Level2Ask
            ElseIf Me.CurrentInstrument.Level2Ask < previousAsk Then
                askN = 0
                Me.L2AskQuoteVisualState = QuotesVisualStates.DownHighlightBackground
                previousAsk = Me.CurrentInstrument.Level2Ask
            End If

        End If
    End Sub

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged subscribers are swallowed so that property setters
    ''' always finish.
    ''' </summary>
    Sub OnPropertyChange(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception

        End Try
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Signature of UnsubscribeCompletedEvent, which is raised when workerUnsubscribe finishes.
    ''' </summary>
    Public Delegate Sub UnsubscribeCompletedEventHandler(ByVal sender As clsLevel2ViewModel)
    Public Event UnsubscribeCompletedEvent As UnsubscribeCompletedEventHandler
#End Region

End Class
