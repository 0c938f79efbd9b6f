' Holds the editable values of one conditional-order node and exposes them to data binding. Each
' setter of a displayed value stores it and raises PropertyChanged for itself and for every
' computed property read from it, so bound views also refresh the derived text. Computed members
' build buy/sell, status and order-type text from resources, convert profit and loss from the
' instrument's currency into the client currency, and derive stake from count and size. The
' instrument is looked up from DispCode on first use and cached, and the P&L conversions depend on
' it. Clone copies only the fields that define the order, leaving identity, status, tree and
' marking state at their defaults.
Imports System.ComponentModel

Public Class clsCondOrdProp


    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private lngOrdID            As Long                              ' order id 
    Private lngOrdInstrID       As Long                              ' instrument ID

    Private _buySell As BuySell ' buy - sell flag  (B/S)
    ''' <summary>
    ''' Changing the side also refreshes strOrdBuySell; clsConditionalOrder multiplies this enum
    ''' value by Count to get a signed quantity, so its numeric value sets the direction of a
    ''' position.
    ''' </summary>
    Public Property OrdBuySell As BuySell
        Get
            Return _buySell
        End Get
        Set(value As BuySell)
            _buySell = value
            OnPropertyChanged("OrdBuySell")
            OnPropertyChanged("strOrdBuySell")
        End Set
    End Property

    Public ReadOnly Property strOrdBuySell As String
        Get
            ' Any value other than Buy is shown with the Sell text.
            If Not _buySell = BuySell.Buy Then
                Return My.Resources.Sell
            Else
                Return My.Resources.Buy
            End If
        End Get
    End Property

    Private dblOrdCount         As Double                            ' ordered contracts
    Private dblOrdPrice1        As Double                            ' ordered price 1
    Private dblOrdPrice2        As Double                            ' ordered price 2
    Private intOrdStatus        As OrdStatus                         ' order status
    Private strOrdDate          As Date                              ' order date
    Private strOrdPlDate        As Date                              ' order placement date
    ''' <summary>
    ''' Assigning this public field directly bypasses the OrderType setter, so no notification is
    ''' raised for OrderType or strOrderType.
    ''' </summary>
    Public intOrdType        As OrdType                           ' order type
    Private lngRootOrdID As Long
    Private lngParentID As Long
    Private lngOrdIDExe As Double
    Private lngCndID As Long
    Private flgIsSaved As Boolean
    Private strInstrDCode As String
    Private lngTreeID As Long
    Private lngParentTreeID As Long
    ''' <summary>
    ''' The identity and tree-link properties from here down to CndID raise no change notification,
    ''' so bound views do not refresh when they are set.
    ''' </summary>
    Public Property OrderID As Long
        Get
            Return lngOrdID
        End Get
        Set(value As Long)
            lngOrdID = value
        End Set
    End Property
    Public Property ParentID As Long
        Get
            Return lngParentID
        End Get
        Set(value As Long)
            lngParentID = value
        End Set
    End Property
    Public Property TreeID As Long
        Get
            Return lngTreeID
        End Get
        Set(value As Long)
            lngTreeID = value
        End Set
    End Property
    Public Property RootOrdID As Long
        Get
            Return lngRootOrdID
        End Get
        Set(value As Long)
            lngRootOrdID = value
        End Set
    End Property
    Public Property OrdInstrID As Long
        Get
            Return lngOrdInstrID
        End Get
        Set(value As Long)
            lngOrdInstrID = value
        End Set
    End Property
    Public Property ParentTreeID As Long
        Get
            Return lngParentTreeID
        End Get
        Set(value As Long)
            lngParentTreeID = value
        End Set
    End Property
    Public Property CndID As Long
        Get
            Return lngCndID
        End Get
        Set(value As Long)
            lngCndID = value
        End Set
    End Property

    ''' <summary>
    ''' Count feeds Stake, so both names are raised; the P&amp;L walk in clsConditionalOrder treats
    ''' it as an unsigned size and takes the direction from OrdBuySell.
    ''' </summary>
    Public Property Count As Double
        Get
            Return dblOrdCount
        End Get
        Set(value As Double)
            dblOrdCount = value
            OnPropertyChanged("Count")
            OnPropertyChanged("Stake")
        End Set
    End Property

    Private _TotalCount As Double
    ''' <summary>
    ''' Running signed position after this order, written by the tree walk in clsConditionalOrder;
    ''' together with AvgPrice it produces ExpCurrentPositionTooltip.
    ''' </summary>
    Public Property TotalCount As Double
        Get
            Return _TotalCount
        End Get
        Set(value As Double)
            _TotalCount = value
            OnPropertyChanged("TotalCount")
            OnPropertyChanged("ExpCurrentPositionTooltip")
        End Set
    End Property

    Private _AvgPrice As Double
    Public Property AvgPrice As Double
        Get
            Return _AvgPrice
        End Get
        Set(value As Double)
            _AvgPrice = value
            OnPropertyChanged("AvgPrice")
            OnPropertyChanged("ExpCurrentPositionTooltip")
        End Set
    End Property
    Private _PL As Double
    ''' <summary>
    ''' PL is held in the instrument's currency; its converted and formatted forms are computed on
    ''' read, so they are raised too.
    ''' </summary>
    Public Property PL As Double
        Get
            Return _PL
        End Get
        Set(value As Double)
            _PL = value
            OnPropertyChanged("PL")
            OnPropertyChanged("PL_Display")
            OnPropertyChanged("PLConverted")
        End Set
    End Property

    Private _TotalPL As Double
    ''' <summary>
    ''' Cumulative P&amp;L along the path from the root, written by clsConditionalOrder's walk; the
    ''' display and converted forms are raised with it.
    ''' </summary>
    Public Property TotalPL As Double
        Get
            Return _TotalPL
        End Get
        Set(value As Double)
            _TotalPL = value
            OnPropertyChanged("TotalPL")
            OnPropertyChanged("TotalPL_Display")
            OnPropertyChanged("TotalPLConverted")
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string when no instrument resolves; otherwise converts TotalPL from
    ''' Instrument.Currency to the client currency with calc.CurrConvert and formats it with group
    ''' separators and two decimals, followed by the currency code, e.g. 1234.5 becomes "1,234.50"
    ''' and the code.
    ''' </summary>
    Public ReadOnly Property TotalPL_Display As String
        Get
            If Instrument Is Nothing Then Return ""
            Dim errn As TorbeRix.NET.DTError
            Dim dblPL As Double = TorbeRix.NET.calc.CurrConvert(Instrument.Currency, TotalPL, oClnPrms.strClnCurrency, "BS", errn)
            Return String.Format("{0:###,##0.00} {1}", dblPL, oClnPrms.strClnCurrency)
        End Get
    End Property
    ''' <summary>
    ''' Same conversion as TotalPL_Display, but returned as a number, and 0 when the instrument
    ''' cannot be resolved.
    ''' </summary>
    Public ReadOnly Property TotalPLConverted As Double
        Get
            If Instrument Is Nothing Then Return 0
            Dim errn As TorbeRix.NET.DTError
            Dim dblPL As Double = TorbeRix.NET.calc.CurrConvert(Instrument.Currency, TotalPL, oClnPrms.strClnCurrency, "BS", errn)
            Return dblPL
        End Get
    End Property

    ''' <summary>
    ''' Converted PL of this order alone, or 0 without an instrument.
    ''' </summary>
    Public ReadOnly Property PLConverted As Double
        Get
            If Instrument Is Nothing Then Return 0
            Dim errn As TorbeRix.NET.DTError
            Dim dblPL As Double = TorbeRix.NET.calc.CurrConvert(Instrument.Currency, PL, oClnPrms.strClnCurrency, "BS", errn)
            Return dblPL
        End Get
    End Property

    ''' <summary>
    ''' Shows "-" unless both TotalCount and AvgPrice are non-zero; e.g. TotalCount -5 and AvgPrice
    ''' 110.125 give "-5 x 110.125", with the price keeping between two and five decimals.
    ''' </summary>
    Public ReadOnly Property ExpCurrentPositionTooltip As String
        Get
            Dim str As String = "-"
            If Not TotalCount = 0 And Not AvgPrice = 0 Then
                str = String.Format("{0:###,##0} x {1:###,##0.00###}", TotalCount, AvgPrice)
            End If
            Return str
        End Get
    End Property

    ''' <summary>
    ''' Puts "at" before Price1 in the same two-to-five-decimal format; the Price1 setter raises
    ''' this name.
    ''' </summary>
    Public ReadOnly Property CurrPrice As String
        Get
            Return String.Format("{0} {1:###,##0.00###}", "at", Price1)
        End Get
    End Property
    Public ReadOnly Property ClnCurrency As String
        Get
            Return oClnPrms.strClnCurrency
        End Get

    End Property
    ''' <summary>
    ''' Unlike TotalPL_Display, returns "0" instead of an empty string when no instrument resolves.
    ''' </summary>
    Public ReadOnly Property PL_Display As String
        Get
            If Instrument Is Nothing Then
                Return "0"
            Else
                Dim errn As TorbeRix.NET.DTError
                Dim dblPL As Double = TorbeRix.NET.calc.CurrConvert(Instrument.Currency, PL, oClnPrms.strClnCurrency, "BS", errn)
                Return String.Format("{0:###,##0.00} {1}", dblPL, oClnPrms.strClnCurrency)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Computed on every read from Count and InstSBSize through calc.QtyToStake, so the setters of
    ''' both raise Stake.
    ''' </summary>
    Public ReadOnly Property Stake As Double
        Get
            Return CDbl(calc.QtyToStake(Count, InstSBSize))
        End Get
    End Property

    Private _InstSBSize As Integer
    Public Property InstSBSize As Integer
        Get
            Return _InstSBSize
        End Get
        Set(value As Integer)
            _InstSBSize = value
            OnPropertyChanged("InstSBSize")
            OnPropertyChanged("Stake")
        End Set
    End Property

    ''' <summary>
    ''' The P&amp;L walk in clsConditionalOrder uses Price1 as this order's fill price.
    ''' </summary>
    Public Property Price1 As Double
        Get
            Return dblOrdPrice1
        End Get
        Set(value As Double)
            dblOrdPrice1 = value
            OnPropertyChanged("Price1")
            OnPropertyChanged("CurrPrice")
        End Set
    End Property

    Public Property Price2 As Double
        Get
            Return dblOrdPrice2
        End Get
        Set(value As Double)
            dblOrdPrice2 = value
            OnPropertyChanged("Price2")
        End Set
    End Property

    ''' <summary>
    ''' Status drives strStatus and CancelTrue, so those names are raised with it.
    ''' </summary>
    Public Property Status As OrdStatus
        Get
            Return intOrdStatus
        End Get
        Set(value As OrdStatus)
            intOrdStatus = value
            OnPropertyChanged("Status")
            OnPropertyChanged("IsLocked")
            OnPropertyChanged("strStatus")
            OnPropertyChanged("CancelTrue")
        End Set
    End Property

    Public ReadOnly Property strStatus As String
        'ordStatus
        Get
            ' A status with no resource mapping falls back to the enum member's name.
            Select Case Status
                Case OrdStatus.Requested
                    Return My.Resources.Requested
                Case OrdStatus.Confirmed
                    Return My.Resources.Confirmed
                Case OrdStatus.Executed
                    Return My.Resources.Executed
                Case OrdStatus.Cancelled
                    Return My.Resources.Cancelled
                Case Else
                    Return Status.ToString
            End Select
        End Get
    End Property

    Public Property OrdDate As Date
        Get
            Return strOrdDate
        End Get
        Set(value As Date)
            strOrdDate = value
            OnPropertyChanged("OrdDate")
        End Set
    End Property

    Public Property OrdPlaceDate As Date
        Get
            Return strOrdPlDate
        End Get
        Set(value As Date)
            strOrdPlDate = value
            OnPropertyChanged("OrdPlaceDate")
        End Set
    End Property

    Public Property OrderType As OrdType
        Get
            Return intOrdType
        End Get
        Set(value As OrdType)
            intOrdType = value
            OnPropertyChanged("OrderType")
            OnPropertyChanged("strOrderType")
        End Set
    End Property
    Public ReadOnly Property strOrderType As String
        Get
            ' An order type other than Limit, Stop_ or OCO shows the enum member's name.
            Select Case intOrdType
                Case OrdType.Limit
                    Return My.Resources.Limit
                Case OrdType.Stop_
                    Return My.Resources.StopOrder
                Case OrdType.OCO
                    Return My.Resources.OCO
                Case Else
                    Return intOrdType.ToString
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Setting the execution ID refreshes the tooltip and CancelTrue, which both read it.
    ''' </summary>
    Public Property OrdIDExe As Double
        Get
            Return lngOrdIDExe
        End Get
        Set(value As Double)
            lngOrdIDExe = value
            OnPropertyChanged("OrdIDExe")
            OnPropertyChanged("OrdIDExeToolTip")
            OnPropertyChanged("CancelTrue")
        End Set
    End Property
    ''' <summary>
    ''' Joins the resource label, the execution ID and OrdDate in the current culture's default date
    ''' format.
    ''' </summary>
    Public ReadOnly Property OrdIDExeToolTip As String
        Get
            Return My.Resources.OrderID & " " & OrdIDExe.ToString & " - " & OrdDate.ToString
        End Get
    End Property
    ''' <summary>
    ''' True only for a Confirmed order with a positive execution ID; And does not short-circuit, so
    ''' both operands are evaluated.
    ''' </summary>
    Public ReadOnly Property CancelTrue As Boolean
        Get
            Return (OrdIDExe > 0 And Status = OrdStatus.Confirmed)
        End Get
    End Property


    ''' <summary>
    ''' used to control when a conditional order is renamed
    ''' </summary>
    Public Property IsSaved As Boolean
        Get
            Return flgIsSaved
        End Get
        Set(value As Boolean)
            flgIsSaved = value
            OnPropertyChanged("IsSaved")
        End Set
    End Property

    Public Property DispCode As String
        Get
            Return strInstrDCode
        End Get
        Set(value As String)
            strInstrDCode = value
            OnPropertyChanged("DispCode")
        End Set
    End Property

    ''' <summary>
    ''' Removal is allowed only in statuses other than Cancelled, Confirmed and Executed, while
    ''' AllowAdd also permits Confirmed, so a confirmed order can take new sub-orders but cannot be
    ''' removed.
    ''' </summary>
    Public ReadOnly Property AllowRemove As Boolean
        Get
            Return Status <> OrdStatus.Cancelled And Status <> OrdStatus.Confirmed And Status <> OrdStatus.Executed
        End Get
    End Property

    Public ReadOnly Property AllowAdd As Boolean
        Get
            Return Status <> OrdStatus.Cancelled And Status <> OrdStatus.Executed
        End Get
    End Property
    ''' <summary>
    ''' Looked up from DispCode on first read and cached in _instrument; while the lookup yields
    ''' Nothing it is retried on each read, but once an instrument is found, later DispCode changes
    ''' do not replace it.
    ''' </summary>
    Public ReadOnly Property Instrument As clsInstr
        Get
            If _instrument Is Nothing Then
                _instrument = oInstData.getInstrByDCode(DispCode)
            End If
            Return _instrument
        End Get
    End Property
    Public ReadOnly Property CompanyLocal As CompanyInfo
        Get
            Return Company
        End Get
    End Property
    Private _Result As Double
    Public Property Result As Double
        Get
            Return _Result
        End Get
        Set(value As Double)
            _Result = value
            OnPropertyChanged("Result")
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged for the given name; an exception thrown by a handler is caught here,
    ''' so the setter that called this still completes.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies prices, instrument, root ID, type, size and side through the public setters, so
    ''' notifications fire on the new object; OrderID, tree IDs, status, dates, P&amp;L and marking
    ''' flags stay at their defaults, and the instrument cache is rebuilt from DispCode on first
    ''' read.
    ''' </summary>
    Public Function Clone() As clsCondOrdProp
        Dim retCondOrdProp As New clsCondOrdProp

        retCondOrdProp.Price1 = Me.Price1
        retCondOrdProp.Price2 = Me.Price2

        retCondOrdProp.OrdInstrID = Me.OrdInstrID
        retCondOrdProp.DispCode = Me.DispCode

        retCondOrdProp.RootOrdID = Me.RootOrdID

        retCondOrdProp.OrderType = Me.OrderType
        retCondOrdProp.Count = Me.Count
        retCondOrdProp.InstSBSize = Me.InstSBSize
        retCondOrdProp.OrdBuySell = Me.OrdBuySell

        Return retCondOrdProp

    End Function
    ''' <summary>
    ''' Cleared together with the mark flags by clsConditionalOrder's unmark walk.
    ''' </summary>
    Public Property LockPaste As Boolean
        Get
            Return _lockPaste
        End Get
        Set(value As Boolean)
            _lockPaste = value
            OnPropertyChanged("LockPaste")
        End Set
    End Property
    Private _lockPaste As Boolean
    ''' <summary>
    ''' clsConditionalOrder.Mark sets this on every node of a subtree, while MarkedRoot is set only
    ''' on the node Mark was called on.
    ''' </summary>
    Public Property Marked As Boolean
        Get
            Return _marked
        End Get
        Set(value As Boolean)
            _marked = value
            OnPropertyChanged("Marked")
        End Set
    End Property
    Private _marked As Boolean
    Public Property MarkedRoot As Boolean
        Get
            Return _markedRoot
        End Get
        Set(value As Boolean)
            _markedRoot = value
            OnPropertyChanged("MarkedRoot")
        End Set
    End Property
    Private _markedRoot As Boolean

    ''' <summary>
    ''' clsConditionalOrder.PLRouteMark sets this on each ancestor, and RouteUnmark clears it down a
    ''' subtree.
    ''' </summary>
    Public Property PLRouteMarked As Boolean
        Get
            Return _PLRouteMarked
        End Get
        Set(value As Boolean)
            _PLRouteMarked = value
            OnPropertyChanged("PLRouteMarked")
        End Set
    End Property
    Private _PLRouteMarked As Boolean

    Private _instrument As clsInstr = Nothing
End Class
