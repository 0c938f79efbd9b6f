''' <summary>
''' One order row of the orders grid, the last orders and the conditional orders, filled field by
''' field from a server record.
''' </summary>
Public Class clsOrder
    Inherits NotifyPropertyChangedBase

    ''' <summary>
    ''' Every property below follows one pattern: a private backing field, and a setter that stores
    ''' the value and then raises PropertyChanged with the property's own name as a literal string.
    ''' Renaming a property means renaming its string too, or the bound grid cells stop refreshing.
    ''' </summary>
    Private _lngOrdID As Long
    Public Property lngOrdID As Long
        Get
            Return _lngOrdID
        End Get
        Set(ByVal value As Long)
            ' OnPropertyChanged gets only the name, not the values, so refilling a row with the
            ' same record still signals each bound cell.
            _lngOrdID = value
            OnPropertyChanged("lngOrdID")
        End Set
    End Property

    Private _lngOrdClnID As Long
    Public Property lngOrdClnID As Long
        Get
            Return _lngOrdClnID
        End Get
        Set(ByVal value As Long)
            _lngOrdClnID = value
            OnPropertyChanged("lngOrdClnID")
        End Set
    End Property

    ''' <summary>
    ''' An unset Date keeps its default of midnight, 1 January of year 1. A record without a date
    ''' therefore reads as that value, not as empty.
    ''' </summary>
    Private _dtOrdDate As Date
    Public Property dtOrdDate As Date
        Get
            Return _dtOrdDate
        End Get
        Set(ByVal value As Date)
            _dtOrdDate = value
            OnPropertyChanged("dtOrdDate")
        End Set
    End Property

    Private _dtOrdPlaceDate As Date
    Public Property dtOrdPlaceDate As Date
        Get
            Return _dtOrdPlaceDate
        End Get
        Set(ByVal value As Date)
            _dtOrdPlaceDate = value
            OnPropertyChanged("dtOrdPlaceDate")
        End Set
    End Property

    ''' <summary>
    ''' The status is held as the OrdStatus enum, whereas the order type and validity below stay
    ''' plain integers.
    ''' </summary>
    Private _OrdStatus As OrdStatus
    Public Property OrdStatus As OrdStatus
        Get
            Return _OrdStatus
        End Get
        Set(ByVal value As OrdStatus)
            _OrdStatus = value
            OnPropertyChanged("OrdStatus")
        End Set
    End Property

    Private _lngOrdInstID As Long
    Public Property lngOrdInstID As Long
        Get
            Return _lngOrdInstID
        End Get
        Set(ByVal value As Long)
            _lngOrdInstID = value
            OnPropertyChanged("lngOrdInstID")
        End Set
    End Property

    Private _strOrdInstrCode As String = ""
    Public Property strOrdInstrCode As String
        Get
            Return _strOrdInstrCode
        End Get
        Set(ByVal value As String)
            _strOrdInstrCode = value
            OnPropertyChanged("strOrdInstrCode")
        End Set
    End Property

    ''' <summary>
    ''' The count is a Double, so fractional quantities pass through unchanged.
    ''' </summary>
    Private _dblOrdCount As Double
    Public Property dblOrdCount As Double
        Get
            Return _dblOrdCount
        End Get
        Set(ByVal value As Double)
            _dblOrdCount = value
            OnPropertyChanged("dblOrdCount")
            ' ordStake is computed from dblOrdCount and InstSBSize and has no setter of its own to
            ' notify. Each of those two setters must therefore also announce "ordStake".
            OnPropertyChanged("ordStake")
        End Set
    End Property

    Private _dblOrdPrice As Double
    Public Property dblOrdPrice As Double
        Get
            Return _dblOrdPrice
        End Get
        Set(ByVal value As Double)
            _dblOrdPrice = value
            OnPropertyChanged("dblOrdPrice")
        End Set
    End Property

    Private _strOrdBuySell As String = ""
    Public Property strOrdBuySell As String
        Get
            Return _strOrdBuySell
        End Get
        Set(ByVal value As String)
            _strOrdBuySell = value
            OnPropertyChanged("strOrdBuySell")
        End Set
    End Property

    ''' <summary>
    ''' Validity is kept as the record's integer code. Nothing here converts it to OrdValidity, so
    ''' code comparing it with that enum must cast.
    ''' </summary>
    Private _intOrdValidity As Integer
    Public Property intOrdValidity As Integer
        Get
            Return _intOrdValidity
        End Get
        Set(ByVal value As Integer)
            _intOrdValidity = value
            OnPropertyChanged("intOrdValidity")
        End Set
    End Property

    ''' <summary>
    ''' Both requested prices default to 0. A record that leaves one out gives 0, which cannot be
    ''' told apart from a real zero price.
    ''' </summary>
    Private _dblOrdPriceReq1 As Double
    Public Property dblOrdPriceReq1 As Double
        Get
            Return _dblOrdPriceReq1
        End Get
        Set(ByVal value As Double)
            _dblOrdPriceReq1 = value
            OnPropertyChanged("dblOrdPriceReq1")
        End Set
    End Property

    Private _dblOrdPriceReq2 As Double
    Public Property dblOrdPriceReq2 As Double
        Get
            Return _dblOrdPriceReq2
        End Get
        Set(ByVal value As Double)
            _dblOrdPriceReq2 = value
            OnPropertyChanged("dblOrdPriceReq2")
        End Set
    End Property

    ''' <summary>
    ''' Kept as an integer. clsNewOrdsData sends CStr(CInt(type)) to the server, so comparing this
    ''' with an OrdType value needs CInt or CType.
    ''' </summary>
    Private _intOrdType As Integer
    Public Property intOrdType As Integer
        Get
            Return _intOrdType
        End Get
        Set(ByVal value As Integer)
            _intOrdType = value
            OnPropertyChanged("intOrdType")
        End Set
    End Property

    ''' <summary>
    ''' The note type is another raw integer code, stored only and read by nothing in this class.
    ''' </summary>
    Private _intOrdNoteType As Integer
    Public Property intOrdNoteType As Integer
        Get
            Return _intOrdNoteType
        End Get
        Set(ByVal value As Integer)
            _intOrdNoteType = value
            OnPropertyChanged("intOrdNoteType")
        End Set
    End Property

    ''' <summary>
    ''' The conditional flag is text, not Boolean. Its default is an empty string, so a test for it
    ''' must compare strings.
    ''' </summary>
    Private _strOrdIsCnd As String = ""
    Public Property strOrdIsCnd As String
        Get
            Return _strOrdIsCnd
        End Get
        Set(ByVal value As String)
            _strOrdIsCnd = value
            OnPropertyChanged("strOrdIsCnd")
        End Set
    End Property

    Private _lngOrdCndID As Long
    Public Property lngOrdCndID As Long
        Get
            Return _lngOrdCndID
        End Get
        Set(ByVal value As Long)
            _lngOrdCndID = value
            OnPropertyChanged("lngOrdCndID")
        End Set
    End Property

    ''' <summary>
    ''' The display code and strOrdInstrCode are held separately. Nothing here derives one from the
    ''' other, so both must be filled.
    ''' </summary>
    Private _strInstDispCode As String = ""
    Public Property strInstDispCode As String
        Get
            Return _strInstDispCode
        End Get
        Set(ByVal value As String)
            _strInstDispCode = value
            OnPropertyChanged("strInstDispCode")
        End Set
    End Property

    Private _intKind As Integer
    Public Property intKind As Integer
        Get
            Return _intKind
        End Get
        Set(ByVal value As Integer)
            _intKind = value
            OnPropertyChanged("intKind")
        End Set
    End Property

    Private _strInstCurrID As String = ""
    Public Property strInstCurrID As String
        Get
            Return _strInstCurrID
        End Get
        Set(ByVal value As String)
            _strInstCurrID = value
            OnPropertyChanged("strInstCurrID")
        End Set
    End Property

    Private _strInstName As String = ""
    Public Property strInstName As String
        Get
            Return _strInstName
        End Get
        Set(ByVal value As String)
            _strInstName = value
            OnPropertyChanged("strInstName")
        End Set
    End Property

    ''' <summary>
    ''' The rounding value is stored only; no property in this class rounds a price with it.
    ''' </summary>
    Private _intInstRound As Integer
    Public Property intInstRound As Integer
        Get
            Return _intInstRound
        End Get
        Set(ByVal value As Integer)
            _intInstRound = value
            OnPropertyChanged("intInstRound")
        End Set
    End Property

    Private _strOrdTS As String = ""
    Public Property strOrdTS As String
        Get
            Return _strOrdTS
        End Get
        Set(ByVal value As String)
            _strOrdTS = value
            OnPropertyChanged("strOrdTS")
        End Set
    End Property

    ''' <summary>
    ''' The pips value defaults to 0 when the record has none.
    ''' </summary>
    Private _intTrPips As Integer
    Public Property intTrPips As Integer
        Get
            Return _intTrPips
        End Get
        Set(ByVal value As Integer)
            _intTrPips = value
            OnPropertyChanged("intTrPips")
        End Set
    End Property

    ''' <summary>
    ''' The three link IDs default to 0 when the record carries none. Nothing here checks that they
    ''' point at an existing position.
    ''' </summary>
    Private _lngLinkPosLS As Long
    Public Property lngLinkPosLS As Long
        Get
            Return _lngLinkPosLS
        End Get
        Set(ByVal value As Long)
            _lngLinkPosLS = value
            OnPropertyChanged("lngLinkPosLS")
        End Set
    End Property

    Private _lngLinkHPos As Long
    Public Property lngLinkHPos As Long
        Get
            Return _lngLinkHPos
        End Get
        Set(ByVal value As Long)
            _lngLinkHPos = value
            OnPropertyChanged("lngLinkHPos")
        End Set
    End Property

    Private _lngLinkHPosLS As Long
    Public Property lngLinkHPosLS As Long
        Get
            Return _lngLinkHPosLS
        End Get
        Set(ByVal value As Long)
            _lngLinkHPosLS = value
            OnPropertyChanged("lngLinkHPosLS")
        End Set
    End Property

    Private _intOrdInterest As Integer
    Public Property intOrdInterest As Integer
        Get
            Return _intOrdInterest
        End Get
        Set(ByVal value As Integer)
            _intOrdInterest = value
            OnPropertyChanged("intOrdInterest")
        End Set
    End Property

    ''' <summary>
    ''' The spread-bet size is an Integer while the count is a Double. Both feed ordStake.
    ''' </summary>
    Private _InstSBSize As Integer
    Public Property InstSBSize As Integer
        Get
            Return _InstSBSize
        End Get
        Set(ByVal value As Integer)
            _InstSBSize = value
            OnPropertyChanged("InstSBSize")
            ' A change of size changes the stake too, so "ordStake" is raised here as well.
            OnPropertyChanged("ordStake")
        End Set
    End Property

    ''' <summary>
    ''' The old and current position figures are stored exactly as set. None is computed from
    ''' another here, so the code filling the row keeps them consistent.
    ''' </summary>
    Private _oldPosCount As Double
    Public Property oldPosCount As Double
        Get
            Return _oldPosCount
        End Get
        Set(ByVal value As Double)
            _oldPosCount = value
            OnPropertyChanged("oldPosCount")
        End Set
    End Property

    Private _oldPosAverPrice As Double
    Public Property oldPosAverPrice As Double
        Get
            Return _oldPosAverPrice
        End Get
        Set(ByVal value As Double)
            _oldPosAverPrice = value
            OnPropertyChanged("oldPosAverPrice")
        End Set
    End Property

    Private _currentPosPL As Double
    Public Property currentPosPL As Double
        Get
            Return _currentPosPL
        End Get
        Set(ByVal value As Double)
            _currentPosPL = value
            OnPropertyChanged("currentPosPL")
        End Set
    End Property

    ''' <summary>
    ''' Setting the average price raises only its own notification; currentPosPL is not recalculated
    ''' from it.
    ''' </summary>
    Private _currentPosAverPrice As Double
    Public Property currentPosAverPrice As Double
        Get
            Return _currentPosAverPrice
        End Get
        Set(ByVal value As Double)
            _currentPosAverPrice = value
            OnPropertyChanged("currentPosAverPrice")
        End Set
    End Property

    Private _currentPosCount As Double
    Public Property currentPosCount As Double
        Get
            Return _currentPosCount
        End Get
        Set(ByVal value As Double)
            _currentPosCount = value
            OnPropertyChanged("currentPosCount")
        End Set
    End Property

    ''' <summary>
    ''' The label strings are kept apart from the numbers. Setting currentPosPL does not change
    ''' currentPosPL_Label, nor the other way round.
    ''' </summary>
    Private _currentPosPL_Label As String = ""
    Public Property currentPosPL_Label As String
        Get
            Return _currentPosPL_Label
        End Get
        Set(ByVal value As String)
            _currentPosPL_Label = value
            OnPropertyChanged("currentPosPL_Label")
        End Set
    End Property

    ''' <summary>
    ''' The closed part is stored only, default 0. It does not adjust currentPosCount or
    ''' oldPosCount.
    ''' </summary>
    Private _ClosedPart As Double
    Public Property ClosedPart As Double
        Get
            Return _ClosedPart
        End Get
        Set(ByVal value As Double)
            _ClosedPart = value
            OnPropertyChanged("ClosedPart")
        End Set
    End Property

    ''' <summary>
    ''' The entry and close labels are free text set from outside. Like the other labels, they start
    ''' as "".
    ''' </summary>
    Private _Entry_Label As String = ""
    Public Property Entry_Label As String
        Get
            Return _Entry_Label
        End Get
        Set(ByVal value As String)
            _Entry_Label = value
            OnPropertyChanged("Entry_Label")
        End Set
    End Property

    Private _Close_Label As String = ""
    Public Property Close_Label As String
        Get
            Return _Close_Label
        End Get
        Set(ByVal value As String)
            _Close_Label = value
            OnPropertyChanged("Close_Label")
        End Set
    End Property
    ''' <summary>
    ''' The spread-bet stake of the order: its count per InstSBSize.
    ''' </summary>
    Public ReadOnly Property ordStake As Double
        Get
            ' This is recomputed on every read through calc.QtyToStake and never cached. It stays
            ' current in views only because the dblOrdCount and InstSBSize setters announce
            ' "ordStake". Any new input to the stake needs the same announcement in its setter.
            Return calc.QtyToStake(dblOrdCount, InstSBSize)
        End Get
    End Property
End Class
