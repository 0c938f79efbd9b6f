' Per-instrument position statistics for data binding: Gain and Volume are kept in the instrument
' currency, while CurrentPosGain and Fee are combined with values converted to the client
' currency. The percentage and view values are computed on each read against the shared totals in
' clsPosStatData and the client currency in Globals, none of which this object watches. After
' those totals change, the caller must call RefreshPercents so bound views re-read them. Setting
' OthersPosStatCollection switches GainPercent from the computed share to the stored
' OthersGainPercent.
Imports System.ComponentModel

Public Class clsPosStat
    Implements INotifyPropertyChanged

    Private _volume As Double
    Private _gain As Double
    Private _currentPosGain As Double
    Private _timeStamp As String
    Private _OpenPrice As Double
    Private _BestExec As Double
    ''' <summary>
    ''' VB treats Nothing as an empty string in the &lt;&gt; comparison, so assigning "" while this
    ''' is Nothing raises no notification.
    ''' </summary>
    Private _BestExecGrid As String = Nothing

    Private _InstrID As Long
    Private _InstrFeedCode As String
    Private _InstrDispCode As String
    Private _InstrKind As InstrumentKind
    Private _FeeCurrID As String
    Private _InstrCurrID As String
    Private _Fee As Double
    Private _linkedInstrID As Long
    Private _linkedInstrCode As String
    ''' <summary>
    ''' When non-Nothing, GainPercent returns _OthersGainPercent instead of computing a share from
    ''' the totals.
    ''' </summary>
    Private _OthersPosStatCollection As ObservableCollectionEx(Of clsPosStat)
    Private _OthersGainPercent As Double

    Public Property InstrID() As Long
        Get
            Return _InstrID
        End Get
        Set(ByVal value As Long)
            _InstrID = value
        End Set
    End Property
    Public Property InstrFeedCode() As String
        Get
            Return _InstrFeedCode
        End Get
        Set(ByVal value As String)
            _InstrFeedCode = value
        End Set
    End Property
    Public Property InstrDispCode() As String
        Get
            Return _InstrDispCode
        End Get
        Set(ByVal value As String)
            _InstrDispCode = value
        End Set
    End Property
    Public Property InstrKind() As InstrumentKind
        Get
            Return _InstrKind
        End Get
        Set(ByVal value As InstrumentKind)
            _InstrKind = value
        End Set
    End Property
    Public Property FeeCurrID() As String
        Get
            Return _FeeCurrID
        End Get
        Set(ByVal value As String)
            _FeeCurrID = value
        End Set
    End Property
    Public Property InstrCurrID() As String
        Get
            Return _InstrCurrID
        End Get
        Set(ByVal value As String)
            _InstrCurrID = value
        End Set
    End Property
    Public Property Fee() As Double
        Get
            Return _Fee
        End Get
        Set(ByVal value As Double)
            _Fee = value
        End Set
    End Property
    Public Property linkedInstrID() As Long
        Get
            Return _linkedInstrID
        End Get
        Set(ByVal value As Long)
            _linkedInstrID = value
        End Set
    End Property
    Public Property linkedInstrCode() As String
        Get
            Return _linkedInstrCode
        End Get
        Set(ByVal value As String)
            _linkedInstrCode = value
        End Set
    End Property
    Public Property OthersPosStatCollection() As ObservableCollectionEx(Of clsPosStat)
        Get
            Return _OthersPosStatCollection
        End Get
        Set(ByVal value As ObservableCollectionEx(Of clsPosStat))
            _OthersPosStatCollection = value
        End Set
    End Property

    Public Property BestExec() As Double
        Get
            Return _BestExec
        End Get
        Set(ByVal value As Double)
            If _BestExec <> value Then
                _BestExec = value
                ' BestExecGrid is announced along with BestExec so a grid bound to it re-reads its
                ' text, even though its stored string is set separately.
                Call OnPropertyChanged("BestExec")
                Call OnPropertyChanged("BestExecGrid")
            End If
        End Set
    End Property
    Public Property BestExecGrid() As String
        Get
            Return _BestExecGrid
        End Get
        Set(ByVal value As String)
            If _BestExecGrid <> value Then
                _BestExecGrid = value
                Call OnPropertyChanged("BestExecGrid")
            End If
        End Set
    End Property

    Public Property Volume() As Double

        Get
            Return _volume
        End Get
        Set(ByVal value As Double)
            If _volume <> value Then
                _volume = value
                OnPropertyChanged("Volume")
                OnPropertyChanged("VolumePercent")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Volume is converted to the client currency and divided by the shared total; for example,
    ''' 5000 converting to 4500 against a TotalVolume of 90000 gives 5. A zero total returns 0
    ''' instead of dividing.
    ''' </summary>
    Public ReadOnly Property VolumePercent() As Double
        Get
            Dim Err As DTError = DTError.NoError
            Dim Volume_ClientCurr As Double = 0
            Volume_ClientCurr = calc.CurrConvert(Me.InstrCurrID, Me.Volume, Globals.oClnPrms.strClnCurrency, "BS", Err)
            If clsPosStatData.TotalVolume = 0 Then Return 0
            Return (Volume_ClientCurr / clsPosStatData.TotalVolume) * 100
        End Get
    End Property

    Public Property Gain() As Double
        Get
            Return _gain
        End Get
        Set(ByVal value As Double)
            If _gain <> value Then
                _gain = value
                OnPropertyChanged("Gain")
                ' GainView and GainViewInstrCurr also depend on Gain but are not announced here;
                ' they refresh only through RefreshPercents.
                OnPropertyChanged("GainPercent")
            End If
        End Set
    End Property
    Public Property CurrentPosGain() As Double
        Get
            Return _currentPosGain
        End Get
        Set(ByVal value As Double)
            If _currentPosGain <> value Then
                _currentPosGain = value
                OnPropertyChanged("CurrentPosGain")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Converted Gain plus CurrentPosGain minus Fee, rounded to 2 places with Math.Round's default
    ''' to-even midpoint rule; for example, Gain converting to 90, CurrentPosGain 12.5 and Fee 2.25
    ''' give 100.25.
    ''' </summary>
    Public ReadOnly Property GainView() As Double
        Get
            Dim Err As DTError = DTError.NoError
            Dim Gain_ClientCurr As Double = 0
            Gain_ClientCurr = calc.CurrConvert(Me.InstrCurrID, Me.Gain, Globals.oClnPrms.strClnCurrency, "BS", Err)
            Return Math.Round(Gain_ClientCurr + Me.CurrentPosGain - Me.Fee, 2)
        End Get
    End Property
    Public ReadOnly Property GainViewInstrCurr() As Double
        Get
            Dim Err As DTError = DTError.NoError
            Dim CurrentPosGain_InstrCurr As Double
            ' CurrentPosGain is converted back from the client currency so both terms share the
            ' instrument currency; Fee is not subtracted in this view.
            CurrentPosGain_InstrCurr = calc.CurrConvert(Globals.oClnPrms.strClnCurrency, Me.CurrentPosGain, Me.InstrCurrID, "BS", Err)
            Return Math.Round(Me.Gain + CurrentPosGain_InstrCurr, 2)
        End Get
    End Property
    Public Property OthersGainPercent() As Double
        Get
            Return _OthersGainPercent
        End Get
        Set(ByVal value As Double)
            _OthersGainPercent = value
        End Set
    End Property
    Public ReadOnly Property GainPercent() As Double
        Get
            If Not Me.OthersPosStatCollection Is Nothing Then
                Return Me.OthersGainPercent
            End If
            Dim Err As DTError = DTError.NoError
            Dim Gain_ClientCurr As Double = 0
            ' For example, Gain converting to 90 plus CurrentPosGain 10 against a TotalGain of 400
            ' gives 25. A zero total returns 0.
            Gain_ClientCurr = calc.CurrConvert(Me.InstrCurrID, Me.Gain, Globals.oClnPrms.strClnCurrency, "BS", Err) + Me.CurrentPosGain
            If clsPosStatData.TotalGain = 0 Then Return 0
            Return (Gain_ClientCurr) * 100 / clsPosStatData.TotalGain
        End Get
    End Property

    Public Property TimeStamp() As String
        Get
            Return _timeStamp
        End Get
        Set(ByVal value As String)
            _timeStamp = value
            OnPropertyChanged("TimeStamp")
        End Set
    End Property

    Public Property OpenPrice() As Double
        Get
            Return _OpenPrice
        End Get
        Set(ByVal value As Double)
            If _OpenPrice <> value Then
                _OpenPrice = value
                OnPropertyChanged("OpenPrice")
                ' Tooltip includes the open price, so it is announced with it.
                OnPropertyChanged("Tooltip")
            End If
        End Set
    End Property

    Public ReadOnly Property Tooltip() As String
        Get
            Dim sToolTip As String = ""
            sToolTip = My.Resources.Resources.PLInstrCurrTooltip
            ' The open price is appended only when nonzero, using the current culture's default
            ' number formatting.
            If Me.OpenPrice <> 0 Then
                sToolTip = sToolTip + "; Open " + Me.OpenPrice.ToString
            End If
            Return sToolTip
        End Get
    End Property

    ''' <summary>
    ''' Announces the values that depend on shared totals, the client currency and conversion, which
    ''' change outside this object and so raise no notification of their own.
    ''' </summary>
    Public Sub RefreshPercents()
        OnPropertyChanged("VolumePercent")
        OnPropertyChanged("GainPercent")
        OnPropertyChanged("GainView")
        OnPropertyChanged("GainViewInstrCurr")
    End Sub


#Region "INotifyPropertyChanged Members"
    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handler exceptions are discarded, so a failing binding does not interrupt the setter that
    ''' raised the event.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

#End Region 'INotifyPropertyChanged Members
End Class
