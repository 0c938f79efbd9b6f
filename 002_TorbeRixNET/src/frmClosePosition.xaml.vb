''' <summary>
''' Closes a position, or with isMACloseAll the position of every client of a master account,
''' with a market order on the opposite side, as PositionsGrid.ClosePosition sends it.
''' </summary>
Public Class frmClosePosition
    Inherits Controls.MyWindowClass

    ''' <summary>
    ''' Set once the order is sent, so closing the window leaves the close button hidden.
    ''' </summary>
    Private orderSent As Boolean

    Public Sub New(ByVal position As clsPosition, ByVal isMACloseAll As Boolean)
        Me.Position = position
        Me.isMACloseAll = isMACloseAll
        InitializeComponent()
    End Sub

    Public ReadOnly Property Position As clsPosition

    Private _isMACloseAll As Boolean
    Public Property isMACloseAll As Boolean
        Get
            Return _isMACloseAll
        End Get
        Set(ByVal value As Boolean)
            _isMACloseAll = value
            OnPropertyChanged("isMACloseAll")
        End Set
    End Property

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Dim sngBuySell As Integer = 0
        If Position.dblPosCount > 0 Then
            sngBuySell = -1
        ElseIf Position.dblPosCount < 0 Then
            sngBuySell = 1
        End If
        If sngBuySell = 0 Then
            Close()
            Return
        End If

        If Not Position.CurInstrument.IsMrktOpen Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.MarketIsClosed, My.Resources.NewOrderWarning, DeltaDialogTypeEnum.Message, , Name, MessageTypeEnum.Info)
            Return
        End If
        If calc.getInstrByInstrID(Position.lngInstrID) Is Nothing Then
            DeltaFormsManager.ShowDialogWindow(My.Resources.UnknownInstrument, "", DeltaDialogTypeEnum.Message, , Name, MessageTypeEnum.Info)
            Return
        End If

        ' A master account's close-all is sent with MSO 3, which the order checks against the
        ' active scheme; any other close with MSO 0.
        Dim intMSO As Integer = If(isMACloseAll, 3, 0)
        ' The window shows FX in units, an order takes lots (clsNewOrd multiplies by lngOneLot).
        Dim qty As Double = Math.Abs(Position.GridPosCount)
        If Position.IntKind = InstrumentKind.Majors Or Position.IntKind = InstrumentKind.Crosses Then qty = qty / oClnPrms.lngOneLot
        If Position.IsLogicalPos Then
            oNewOrdsData.CreateNewOrder(Position.lngInstrID, Position.strDispCode,
                        CType(sngBuySell, BuySell), qty, Position.dblCurPrice, 0,
                        OrdType.Market, OrdValidity.Day, UserSettings.ClickAndDeal,
                        1, intMSO, False, Nothing, True, Position.lngClnPosID, False, False)
        Else
            oNewOrdsData.CreateNewOrder(Position.lngInstrID, Position.strDispCode,
                        CType(sngBuySell, BuySell), qty, Position.dblCurPrice, 0,
                        OrdType.Market, OrdValidity.Day, UserSettings.ClickAndDeal,
                        0, intMSO, False, Nothing, True, 0, True, False)
        End If
        orderSent = True
        Close()
    End Sub

    Private Sub ClosePositionWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not orderSent Then Position.DontShowClosePosButton = False
    End Sub
End Class
