' Computes account-level figures for a trading client (account balance totals, position profit and
' loss, used margin, margin ratio, order margin and fees) and converts numbers, dates and times
' between the server's text formats and local values. The calculations read shared module-level
' state defined elsewhere: oAccData, oPosData, oInstData, oClnPrms, oAddMargin, collFees and the
' cache collections collFullMatchCollection and collPendingResp. Failures come back through a
' ByRef DTError argument together with a NaN result, so callers test Error_loc after each call.
' Currency amounts follow one path: CurrConvert asks GetFullMatch for a two-leg cross, which is
' cached by currency pair and built by GetFullMatch1 on a miss, and GetFMMrktPrx turns the legs'
' prices into one rate that GetOrderMargin also uses directly. Delayed position responses must be
' buffered by PutDelayedParsingOfResp before ParseDelayedResp hands them to the parsers.
Option Explicit On
Imports System.Globalization
Module calc
    ''' <summary>
    ''' Only the date and time patterns of this culture are used, through ServerDateTimeFormat;
    ''' numbers use the separate ServerNumberFormat below.
    ''' </summary>
    Private ServerCultureInfo_ As CultureInfo = New CultureInfo("de-CH")
    ''' <summary>
    ''' Fixed number format for server text, with '.' as decimal separator and a space as group
    ''' separator, independent of the machine's culture, so Loc2SrvDbl and Srv2LocDbl read and write
    ''' the same form on any workstation.
    ''' </summary>
    Private ServerNumberFormat As NumberFormatInfo = New NumberFormatInfo() With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = " "}
    ''' <summary>
    ''' Date and time patterns of the de-CH culture, used by Srv2LocDT and SrvCan2LocDT to parse
    ''' server date strings.
    ''' </summary>
    Private ServerDateTimeFormat As DateTimeFormatInfo = ServerCultureInfo_.DateTimeFormat
    ''' <summary>
    ''' Maps any value that is not a finite double to NaN. NaN fails both comparisons and positive
    ''' or negative infinity fails one of them, so a quotient such as 1/0 that yields infinity comes
    ''' back as NaN; finite values pass through unchanged.
    ''' </summary>
    Public Function ChckNan(ByVal dblVar As Double) As Double
        ChckNan = Double.NaN
        If Double.MinValue <= dblVar And dblVar <= Double.MaxValue Then
            ChckNan = dblVar
        End If
    End Function

    ''' <summary>
    ''' Sums the saldo of every account whose intAccType is not 1, then adds GetTotalTR and the
    ''' client's TotalPL. The first account whose GetAccSaldo reports an error stops the loop and
    ''' turns the result into NaN, leaving that account's error code in Error_loc. With no account
    ''' data loaded, the result is 0 and Error_loc is NoError.
    ''' </summary>
    Public Function GetChartPLResult(ByRef Error_loc As DTError) As Double
        Dim dblTotalAcc As Double = 0.0#
        Dim dblAccBal As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oAccData IsNot Nothing Then
                For Each oAcc As clsAcc In oAccData.Collection
                    If oAcc.intAccType <> 1 Then
                        dblAccBal = oAcc.GetAccSaldo(Error_loc)
                        ' Leaving the loop keeps the failing account's code in Error_loc, which
                        ' also skips the additions that follow the loop.
                        If Error_loc <> DTError.NoError Then dblTotalAcc = Double.NaN : Exit For
                        dblTotalAcc = dblTotalAcc + dblAccBal
                    End If
                Next
                ' GetTotalTR rewrites Error_loc, so a code it reports replaces NoError here.
                If Error_loc = DTError.NoError Then dblTotalAcc = dblTotalAcc + GetTotalTR(Error_loc) + oClnPrms.TotalPL
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetTotalAcc: Unexpected error occurred while total account saldio is calculating." & vbNewLine & ex.Message & ".")
            dblTotalAcc = Double.NaN
        End Try

        Return dblTotalAcc
    End Function
    ''' <summary>
    ''' Same walk as GetChartPLResult but over every account with no type filter and without the
    ''' trade-reserve and P/L additions; an empty or missing account set gives 0.
    ''' </summary>
    Public Function GetTotalAcc(ByRef Error_loc As DTError) As Double
        Dim dblTotalAcc As Double = 0.0#
        Dim dblAccBal As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oAccData IsNot Nothing Then
                For Each oAcc As clsAcc In oAccData.Collection
                    dblAccBal = oAcc.GetAccSaldo(Error_loc)
                    ' A single failing account makes the whole total NaN, so callers never get a
                    ' partial sum.
                    If Error_loc <> DTError.NoError Then dblTotalAcc = Double.NaN : Exit For
                    dblTotalAcc = dblTotalAcc + dblAccBal
                Next
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetTotalAcc: Unexpected error occurred while total account saldio is calculating." & vbNewLine & ex.Message & ".")
            dblTotalAcc = Double.NaN
        End Try

        Return dblTotalAcc
    End Function
    ''' <summary>
    ''' Reports NoError and returns 0 through the early Return in every case, so each caller that
    ''' adds or subtracts it gets the same figure as without it.
    ''' </summary>
    Public Function GetTotalTR(ByRef Error_loc As DTError) As Double
        Dim dblTotalTR As Double = 0.0#
        Dim dblMargTRQtty As Double = 0.0#
        Try
            Error_loc = DTError.NoError
            Return 0.0#
        Catch ex As Exception
            WriteToErrorLog("*** GetTotalTR: Unexepected error " & ex.Message & ".")
            Error_loc = DTError.UnexpectedError
            dblTotalTR = Double.NaN
        End Try
        Return dblTotalTR
    End Function
    ''' <summary>
    ''' Adds up GetPL of every position in oPosData. The first position reporting an error logs it,
    ''' turns the total into NaN and ends the loop, keeping that position's code in Error_loc; with
    ''' no positions the total is 0.
    ''' </summary>
    Public Function GetTotalPL(ByRef Error_loc As DTError) As Double
        Dim dblTotalPL As Double = 0.0#
        Dim dblPosPL As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oPosData IsNot Nothing Then
                For Each oPos As clsPosition In oPosData.Collection
                    dblPosPL = oPos.GetPL(Error_loc)
                    If Error_loc <> DTError.NoError Then WriteToErrorLog("*** GetTotalPL: An error occurred while the function was calculating total P/L.") : dblTotalPL = Double.NaN : Exit For
                    dblTotalPL = dblTotalPL + dblPosPL
                Next
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetTotalAcc: Unexpected error occurred while total account saldio is calculating." & vbNewLine & ex.Message & ".")
            dblTotalPL = Double.NaN
        End Try
        Return dblTotalPL
    End Function

    ''' <summary>
    ''' Adds the P/L of positions belonging to one instrument family chosen by iKind. Asking for CFD
    ''' takes positions of kind CFD or LineCFD; asking for FX takes every other position. Any other
    ''' iKind matches nothing and returns 0. Example: positions of kind CFD (P/L 10), LineCFD (-4)
    ''' and one other kind (7) give 6 for iKind = CFD and 7 for iKind = FX.
    ''' </summary>
    Public Function GetPositionPLByInstrumentKind(ByVal iKind As Integer, ByRef Error_loc As DTError) As Double
        Dim dblTotalPL As Double = 0.0#
        Dim dblPosPL As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oPosData IsNot Nothing Then
                For Each oPos As clsPosition In oPosData.Collection
                    If (iKind = InstrumentKind.CFD And (oPos.IntKind = InstrumentKind.CFD Or oPos.IntKind = InstrumentKind.LineCFD)) _
                        Or (iKind = InstrumentKind.FX And oPos.IntKind <> InstrumentKind.CFD And oPos.IntKind <> InstrumentKind.LineCFD) Then
                        dblPosPL = oPos.GetPL(Error_loc)
                        If Error_loc <> DTError.NoError Then WriteToErrorLog("*** GetTotalPL: An error occurred while the function was calculating total P/L.") : dblTotalPL = Double.NaN : Exit For
                        dblTotalPL = dblTotalPL + dblPosPL
                    End If
                Next
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetPositionPLByInstrumentKind: " & vbNewLine & ex.Message)
            dblTotalPL = Double.NaN
        End Try
        Return dblTotalPL
    End Function
    ''' <summary>
    ''' Sums the DailyRevalSI value of all positions; there is no per-position error code to check,
    ''' so only an exception yields NaN.
    ''' </summary>
    Public Function GetPositionBestExecTotalProfit(ByRef Error_loc As DTError) As Double
        Dim dblTotalPL As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oPosData IsNot Nothing Then
                For Each oPos As clsPosition In oPosData.Collection
                    dblTotalPL = dblTotalPL + oPos.DailyRevalSI
                Next
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetPositionBestExecTotalProfit: " & ex.Message)
            dblTotalPL = Double.NaN
        End Try
        Return dblTotalPL
    End Function
    ''' <summary>
    ''' Total used margin is each position's GetUsedMargin at its own current count, summed. An
    ''' error from any position logs, stops the loop with NaN and keeps that position's code in
    ''' Error_loc.
    ''' </summary>
    Public Function GetTotalUM(ByRef Error_loc As DTError) As Double
        Dim dblTotalUM As Double = 0.0#
        Dim dblPosUM As Double = 0.0#
        Error_loc = DTError.NoError
        Try
            If oPosData IsNot Nothing Then
                For Each oPos As clsPosition In oPosData.Collection
                    ' getMargRatioPlus calls the same GetUsedMargin with a hypothetical count to
                    ' swap one position's share of this total.
                    dblPosUM = oPos.GetUsedMargin(oPos.dblPosCount, Error_loc)
                    If Error_loc <> DTError.NoError Then
                        WriteToErrorLog("*** GetTotalUM: An error occurred while the function was total used margin.")
                        dblTotalUM = Double.NaN
                        Exit For
                    End If
                    dblTotalUM = dblTotalUM + dblPosUM
                Next
            End If
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetTotalUM: Unexpected error occurred while total used margin is calculating." & vbNewLine & ex.Message & ".")
            dblTotalUM = Double.NaN
        End Try
        Return dblTotalUM
    End Function

    'Obsolete us GetOrderMargin
    <Obsolete("use GetOrderMargin instead")> _
    Public Function GetUM_Exec(ByVal dblQ As Double, ByVal dblP As Double, ByRef oInstItem As clsInstr, ByRef Error_loc As DTError) As Double
        ' Margin for the part of an order that opens or extends exposure. dblP is the current
        ' position and dblQ the order, both signed. The instrument's dblMargin is applied to that
        ' quantity, to the market price of the side in strBA and to the conversion rate of the
        ' instrument's full-match legs. A result of -27 flags a missing instrument, not a margin
        ' amount.
        Dim dblUM As Double = 0.0#
        Dim dblFMExecP As Double = 0.0#
        Dim dblRatio As Double = 0.0#
        Dim dblMargin As Double = 0.0#
        Dim dblExecQ As Double = 0.0#
        Dim strBA As String = "B"
        Dim strTmpCurr As String = ""
        If oInstItem Is Nothing Then Return -27.0#  '"UM_ERR_INST=-27" = No instrument found for the order posted.
        dblMargin = oInstItem.dblMargin
        ' Order opens or extends the position in the same direction, so all of |dblQ| needs
        ' margin. Example: dblP = 100, dblQ = 50 gives 100 < 150 with equal signs, so 50.
        If System.Math.Abs(dblP) < System.Math.Abs(dblP + dblQ) And (System.Math.Sign(dblP) = System.Math.Sign(dblQ) Or System.Math.Sign(dblP) = 0) Then
            dblExecQ = Math.Abs(dblQ)
        ElseIf (Math.Abs(dblP) < Math.Abs(dblQ)) And Not Math.Sign(dblP) = Math.Sign(dblQ) Then
            dblExecQ = Math.Abs(dblP + dblQ)
        End If
        If dblExecQ = 0.0# Then Return 0.0#
        ' In this method a positive order quantity selects the 'S' price.
        If dblQ > 0.0# Then strBA = "S"
        ' For these kinds, when the first three letters of the display code equal the client's
        ' currency, the margin is rate times quantity alone, with no price or currency conversion.
        If oInstItem.intKind = InstrumentKind.SPB Or oInstItem.intKind = InstrumentKind.LineSPB Then
            strTmpCurr = Microsoft.VisualBasic.Left(oInstItem.strDispCode, 3)
            If strTmpCurr = oClnPrms.strClnCurrency Then Return dblMargin * dblExecQ
        End If
        ' Both price look-ups must report NoError; otherwise control falls through to the NaN at
        ' the end.
        dblRatio = GetMrktPrxOf(oInstItem.oMrkt, strBA, Error_loc)
        If Error_loc = DTError.NoError Then
            dblFMExecP = GetFMMrktPrx(oInstItem.oFM, "BS", Error_loc)
            If Error_loc = DTError.NoError Then
                Return dblMargin * dblExecQ * dblRatio * dblFMExecP
            End If
        End If
        Return Double.NaN
    End Function
    ''' <summary>
    ''' Return used margin of an order
    ''' </summary>
    ''' <param name="dblQ">Ordered quantity</param>
    ''' <param name="dblP">Related position quantity</param>
    ''' <param name="oInstItem"> The instrument of order placing</param>
    ''' <param name="Error_loc">Ordering margin error code </param>
    ''' <param name="ordPrice"></param>
    ''' <returns>The used margin of a position</returns>
    ''' <remarks></remarks>
    Public Function GetOrderMargin(ByVal dblQ As Double, ByVal dblP As Double, ByRef oInstItem As clsInstr, ByRef Error_loc As DTError, _
                                   Optional ByVal ordPrice As Double = 0, Optional ByVal isLevel2 As Boolean = False, _
                                   Optional ByVal isLSOCO As Boolean = False) As Double

        ' Margin that placing this order adds to the account. dblP is the existing position and
        ' dblQ the order, both signed. When the order extends a position, the margin of the whole
        ' resulting position is computed and the position's current dblPosMargin subtracted; when
        ' it reverses a position, only the part beyond flat is charged. A positive ordPrice
        ' replaces the live market price, isLevel2 suppresses the client's additional margin, and
        ' isLSOCO charges only the order's own part.
        Dim dblUM As Double = 0.0#
        Dim dblOrdMargin As Double = 0.0#
        Dim dblFMExecP As Double = 0.0#
        Dim dblRatio As Double = 0.0#
        Dim dblMargin As Double = 0.0#
        Dim dblExecQ As Double = 0.0#
        Dim dblAddLotMarg As Double = 0.0#
        Dim strBA As String = "B"
        Dim strTmpCurr As String = ""
        Dim lngPartQ As Double = 0.0#
        Dim oPos As clsPosition
        If oInstItem Is Nothing Then Return -27.0#  '"UM_ERR_INST=-27" = No instrument found for the order posted.
        ' Position on the same instrument, used to net out margin it already holds; Nothing when
        ' the client has no position there.
        oPos = oPosData.GetPosItem(oInstItem.DispCode)
        dblMargin = oInstItem.dblMargin
        dblUM = 0.0
        ' Order opens or extends the position: lngPartQ keeps the order's own size and dblExecQ
        ' the size of the resulting position. Example: dblP = 100, dblQ = 50 gives lngPartQ 50 and
        ' dblExecQ 150, and the existing position margin is subtracted at the end so only the
        ' increment remains.
        If System.Math.Abs(dblP) < System.Math.Abs(dblP + dblQ) And (System.Math.Sign(dblP) = System.Math.Sign(dblQ) Or System.Math.Sign(dblP) = 0) Then
            lngPartQ = Math.Abs(dblQ)
            dblExecQ = Math.Abs(dblP + dblQ)
            If Not oPos Is Nothing Then dblUM = oPos.dblPosMargin
        ElseIf (Math.Abs(dblP) < Math.Abs(dblQ) And Not (Math.Sign(dblP) = Math.Sign(dblQ))) Then
            lngPartQ = Math.Abs(dblP + dblQ)
            dblExecQ = lngPartQ
        End If
        If lngPartQ = 0.0# Then Return 0.0#
        If dblQ < 0.0# Then strBA = "S"
        ' A positive ordPrice is used as the price with no market look-up; Error_loc is then not
        ' written before the check further down, so callers pass it in as NoError.
        If ordPrice > 0 Then
            dblRatio = ordPrice
        Else
            dblRatio = GetMrktPrxOf(oInstItem.oMrkt, strBA, Error_loc)
        End If
        ' The client's additional margin is a per-unit add-on that oAddMargin derives from the
        ' notional dblExecQ times price, the instrument's currency and its margin group; it is
        ' added to the instrument's own rate before isLSOCO can narrow dblExecQ.
        If oClnPrms.IsClnAdditionalMargin And Not isLevel2 Then
            If Not oAddMargin Is Nothing Then
                dblAddLotMarg = oAddMargin.GetMargAdd(dblExecQ * dblRatio, oInstItem.Currency, oInstItem.instGroupMargID)
            End If
        End If
        dblMargin = dblMargin + dblAddLotMarg
        ' For this order type the margin covers only the order's own part, and the position's
        ' existing margin is not netted.
        If isLSOCO Then
            dblExecQ = lngPartQ
            dblUM = 0.0
        End If
        ' Same home-currency shortcut as in GetUM_Exec, but only with no order price and outside
        ' spread-betting mode; the existing position margin is still subtracted. Example: rate
        ' 0.05, dblExecQ 150 and position margin 5 give 7.5 - 5 = 2.5.
        If (oInstItem.intKind = InstrumentKind.SPB Or oInstItem.intKind = InstrumentKind.LineSPB) And ordPrice = 0 And Not Company.SpreadBetting Then
            strTmpCurr = Microsoft.VisualBasic.Left(oInstItem.strDispCode, 3)
            If strTmpCurr = oClnPrms.strClnCurrency Then Return (dblMargin * dblExecQ - dblUM)
        End If
        If Error_loc = DTError.NoError Then
            dblFMExecP = GetFMMrktPrx(oInstItem.oFM, "BS", Error_loc)
            If Error_loc = DTError.NoError Then
                ' Example: rate 0.01, dblExecQ 150, price 1.2 and conversion rate 1 give 1.8; with
                ' a position margin of 1.2 the order adds 0.6.
                dblOrdMargin = dblMargin * dblExecQ * dblRatio * dblFMExecP
                Return (dblOrdMargin - dblUM)
            End If
        End If
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Return used margin of an order
    ''' </summary>
    ''' <param name="dblQ">Ordered quantity</param>
    ''' <param name="dblP">Related position quantity</param>
    ''' <param name="oInstItem"> The instrument of order placing</param>
    ''' <param name="Error_loc">Ordering margin error code </param>
    ''' <returns>The used margin of a position</returns>
    ''' <remarks></remarks>
    Public Function GetOrderReleasedMargin(ByVal dblQ As Double, ByVal dblP As Double, ByRef oInstItem As clsInstr, ByRef Error_loc As DTError, Optional ByVal ordPrice As Double = 0) As Double
        ' Margin freed when an order reduces an existing position. It is computed like
        ' GetOrderMargin's charge, but on the closed quantity and with no netting and no
        ' additional margin.
        Dim dblUM As Double = 0.0#
        Dim dblOrdMargin As Double = 0.0#
        Dim dblFMExecP As Double = 0.0#
        Dim dblRatio As Double = 0.0#
        Dim dblMargin As Double = 0.0#
        Dim dblExecQ As Double = 0.0#
        Dim strBA As String = "B"
        Dim strTmpCurr As String = ""
        If oInstItem Is Nothing Then Return -27.0#  '"UM_ERR_INST=-27" = No instrument found for the order posted.
        dblMargin = oInstItem.dblMargin

        ' No position means nothing to release.
        If dblP = 0.0 Then Return (0.0#)
        ' An opposite order no larger than the position closes entirely: dblP = 100, dblQ = -40
        ' releases margin on 40. A larger opposite order closes only the position, so dblQ = -150
        ' releases on 100. Orders in the position's direction, and a zero order, release 0.
        If (Math.Abs(dblP) >= Math.Abs(dblQ)) And Not Math.Sign(dblP) = Math.Sign(dblQ) Then
            dblExecQ = Math.Abs(dblQ)
        ElseIf (Math.Abs(dblP) < Math.Abs(dblQ)) And Not Math.Sign(dblP) = Math.Sign(dblQ) Then
            dblExecQ = Math.Abs(dblP)
        End If
        If dblExecQ = 0.0# Then Return 0.0#
        ' A negative order quantity reads the 'S' price, a positive one the 'B' price.
        If dblQ < 0.0# Then strBA = "S"
        If ordPrice > 0.0 Then
            dblRatio = ordPrice
        Else
            dblRatio = GetMrktPrxOf(oInstItem.oMrkt, strBA, Error_loc)
        End If
        Dim taxRate As Double = 0.0
        dblMargin = dblMargin
        ' Instruments of kind 2 or 4 whose display code starts with the client's currency skip
        ' price and conversion when no order price is given.
        If (oInstItem.intKind = 2 Or oInstItem.intKind = 4) And ordPrice = 0 Then
            strTmpCurr = Microsoft.VisualBasic.Left(oInstItem.strDispCode, 3)
            If strTmpCurr = oClnPrms.strClnCurrency Then Return (dblMargin * dblExecQ)
        End If
        If Error_loc = DTError.NoError Then
            dblFMExecP = GetFMMrktPrx(oInstItem.oFM, "BS", Error_loc)
            If Error_loc = DTError.NoError Then
                dblOrdMargin = dblMargin * dblExecQ * dblRatio * dblFMExecP
                Return dblOrdMargin
            End If
        End If
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Margin ratio in percent. A zero argument means not supplied and is recomputed: account total
    ''' minus GetTotalTR, the client's TotalPL, and GetTotalUM. Free equity is account plus P/L
    ''' minus used margin. Positive free equity is expressed as a share of used plus free, negative
    ''' free equity as a share of used margin, and no used margin gives 100.
    ''' </summary>
    Public Function getMarginRatio(ByVal dblTotalAcc As Double, ByVal dblTotalPL As Double, ByVal dblTotalUM As Double, ByRef Error_loc As DTError) As Double
        Dim dblTotMargRat As Double = 0.0#
        Error_loc = DTError.NoError
        ' A real total of exactly 0 also triggers this recomputation, since 0 doubles as the
        ' not-supplied marker.
        If dblTotalAcc = 0.0# Then
            dblTotalAcc = GetTotalAcc(Error_loc)
            If Error_loc <> DTError.NoError Then Return Double.NaN
            dblTotalAcc = dblTotalAcc - GetTotalTR(Error_loc)
            If Error_loc <> DTError.NoError Then Return Double.NaN
        End If
        If dblTotalPL = 0.0# Then
            dblTotalPL = oClnPrms.TotalPL
            If Error_loc <> DTError.NoError Then Return Double.NaN
        End If
        If dblTotalUM = 0.0# Then
            dblTotalUM = GetTotalUM(Error_loc)
            If Error_loc <> DTError.NoError Then Return Double.NaN
        End If
        dblTotMargRat = ChckNan(dblTotalAcc + dblTotalPL - dblTotalUM)
        If Double.IsNaN(dblTotalUM) Or Double.IsNaN(dblTotMargRat) Then Return Double.NaN
        ' Example: account 1000, P/L 200 and used 300 give free 900 and 900 * 100 / 1200 = 75.
        ' Account 100, P/L -50 and used 100 give free -50 and -50 * 100 / 100 = -50.
        If dblTotalUM > 0.0# Then
            If dblTotMargRat < 0.0# Then
                getMarginRatio = dblTotMargRat * 100.0# / dblTotalUM
            Else
                getMarginRatio = dblTotMargRat * 100.0# / (dblTotalUM + dblTotMargRat)
            End If
        Else
            getMarginRatio = 100.0#
        End If
    End Function
    ''' <summary>
    ''' Margin ratio the account would have if an order of dblOrdQtty on strDCode executed. Inside
    ''' the total used margin, the position's margin at its current count is replaced by its margin
    ''' at the new count, and getMarginRatio recomputes balance and P/L itself because zeros are
    ''' passed for them. With no position on the code the result is 0, not a ratio.
    ''' </summary>
    Public Function getMargRatioPlus(ByVal dblOrdQtty As Double, ByVal intBS As Integer, ByVal strDCode As String, ByVal intKind As Integer, ByRef Error_loc As DTError) As Double
        Dim dblCPosQtty As Double = 0.0#
        Dim dblExecUM As Double = 0.0#
        Dim dblPosTmpMargin As Double = 0.0#
        Dim dblTmpTotMarg As Double = 0.0#
        Error_loc = DTError.NoError
        Dim oPos As clsPosition = oPosData.GetPosItem(strDCode)
        If Not oPos Is Nothing Then
            ' For these kinds the order quantity arrives in lots and is turned into units with the
            ' client's lot size, rounded to a whole number: 2.5 lots of 1000 gives 2500.
            If intKind = InstrumentKind.SPB Or intKind = InstrumentKind.LineSPB Then
                dblOrdQtty = System.Math.Round(dblOrdQtty * oClnPrms.lngOneLot)
            End If
            ' Sell orders are made negative so they add correctly to the signed position count.
            If intBS = BS.SELL Then dblOrdQtty = -1.0# * dblOrdQtty
            dblCPosQtty = oPos.dblPosCount
            dblExecUM = oPos.GetUsedMargin(dblCPosQtty, Error_loc)
            If Error_loc = DTError.NoError Then
                dblPosTmpMargin = oPos.GetUsedMargin(dblOrdQtty + dblCPosQtty, Error_loc)
            End If
            If Error_loc = DTError.NoError Then
                dblTmpTotMarg = GetTotalUM(Error_loc)
            End If
            If Error_loc = DTError.NoError Then
                ' Example: total used margin 500, this position's current margin 200 and margin at
                ' the new count 350 give 500 - 200 + 350 = 650 as the hypothetical used margin.
                Return getMarginRatio(0.0, 0.0, dblTmpTotMarg - dblExecUM + dblPosTmpMargin, Error_loc)
            ElseIf Error_loc <> DTError.NoError Then
                Return Double.NaN
            End If
        End If
        Return 0.0#
    End Function
    ''' <summary>
    ''' Kinds 2, 4 and 5 count rounding one digit lower than the instrument's own setting when that
    ''' setting is positive, so 5 becomes 4; other kinds and a setting of 0 pass through. No return
    ''' type is declared, so the result comes back as Object.
    ''' </summary>
    Public Function GetInstRoundInPip(ByVal intInstKind As Integer, ByVal intInstrRound As Integer)
        Dim PipSymbPos As Integer = intInstrRound
        If (intInstKind = 2 Or intInstKind = 4 Or intInstKind = 5) And PipSymbPos > 0 Then
            PipSymbPos = PipSymbPos - 1
        End If
        Return PipSymbPos
    End Function
    ''' <summary>
    ''' Parses server number text with ServerNumberFormat: '.' as decimal point, and spaces are
    ''' accepted as group separators because Double.Parse with only a format provider allows
    ''' thousands separators. Example: '1 234.5' gives 1234.5. Empty text, or any text that fails to
    ''' parse, gives NaN instead of an exception.
    ''' </summary>
    Public Function Srv2LocDbl(ByVal strVal As String) As Double
        Try
            If strVal = "" Then
                Srv2LocDbl = Double.NaN
                Exit Function
            End If
            Srv2LocDbl = Double.Parse(strVal, ServerNumberFormat)
        Catch ex As Exception
            Srv2LocDbl = Double.NaN
        End Try
    End Function
    ''' <summary>
    ''' Writes the number with '.' as decimal point whatever the local culture; the default format
    ''' adds no group separators, so 1234.5 becomes '1234.5'. Failure returns empty text and logs.
    ''' </summary>
    Public Function Loc2SrvDbl(ByVal dblVal As Double) As String
        Try
            Loc2SrvDbl = dblVal.ToString(ServerNumberFormat)
        Catch ex As Exception
            Loc2SrvDbl = ""
            WriteToErrorLog("Loc2SrvDT: Unexpected error (" & CStr(dblVal) & ") " & ex.Message & ".")
        End Try
    End Function
    ''' <summary>
    ''' Server date-time text in day.month.year order followed by a 24-hour time with two-digit
    ''' fields.
    ''' </summary>
    Public Function Loc2SrvDT(ByVal strDT As Date) As String
        Try
            Loc2SrvDT = strDT.ToString("dd.MM.yyyy HH:mm:ss")
        Catch ex As Exception
            Loc2SrvDT = ""
            WriteToErrorLog("Loc2SrvDT: Unexpected error (" & CStr(strDT) & ") " & ex.Message & ".")
        End Try
    End Function

    ''' <summary>
    ''' Date part only, in the same day-first dotted order as Loc2SrvDT.
    ''' </summary>
    Public Function Loc2SrvDateOnly(ByVal strDT As Date) As String
        Try
            Loc2SrvDateOnly = strDT.ToString("dd.MM.yyyy")
        Catch ex As Exception
            Loc2SrvDateOnly = ""
            WriteToErrorLog("Loc2SrvDateOnly: Unexpected error (" & CStr(strDT) & ") " & ex.Message & ".")
        End Try
    End Function

    ''' <summary>
    ''' Statement requests use year-month-day order with dashes instead of the dotted day-first
    ''' form.
    ''' </summary>
    Public Function StatementLoc2SrvDateOnly(ByVal strDT As Date) As String
        Try
            StatementLoc2SrvDateOnly = strDT.ToString("yyyy-MM-dd")
        Catch ex As Exception
            StatementLoc2SrvDateOnly = ""
            WriteToErrorLog("StatementLoc2SrvDateOnly: Unexpected error (" & CStr(strDT) & ") " & ex.Message & ".")
        End Try
    End Function

    ''' <summary>
    ''' Parses server date text with the de-CH date patterns. On failure the result is Nothing,
    ''' which for a Date is its default value, so callers detect a failed parse by that value rather
    ''' than by an exception.
    ''' </summary>
    Public Function Srv2LocDT(ByVal strDT As String) As DateTime
        Try
            Srv2LocDT = DateTime.Parse(strDT, ServerDateTimeFormat)
        Catch ex As Exception
            Srv2LocDT = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parses server date text like Srv2LocDT but returns it re-formatted in the current culture's
    ''' default form; failure gives empty text and a log entry.
    ''' </summary>
    Public Function SrvCan2LocDT(ByVal strDT As String) As String
        Try
            SrvCan2LocDT = DateTime.Parse(strDT, ServerDateTimeFormat).ToString()
        Catch ex As Exception
            SrvCan2LocDT = ""
            WriteToErrorLog("Srv2LocDT: Unexpected error (" & strDT & ") " & ex.Message & ".")
        End Try
    End Function
    ''' <summary>
    ''' Time of day only, 24-hour clock with two-digit fields.
    ''' </summary>
    Public Function Loc2SrvTime(ByVal strTime As Date) As String
        Try
            Loc2SrvTime = strTime.ToString("HH:mm:ss")
        Catch ex As Exception
            Loc2SrvTime = ""
            WriteToErrorLog("Srv2LocDT: Unexpected error (" & CStr(strTime) & ") " & ex.Message & ".")
        End Try
    End Function
    ''' <summary>
    ''' Reads the time by position: characters 1-2 are hours, 4-5 minutes and 7-8 seconds, so any
    ''' single-character separator works, as in '14:05:30' or '14.05.30'. The Date from TimeSerial
    ''' becomes the String result in the current culture's format. Short or non-numeric text throws
    ''' inside and gives empty text with a log entry.
    ''' </summary>
    Public Function Srv2LocTime(ByVal strTime As String) As String
        Try
            Srv2LocTime = TimeSerial(CInt(Left(strTime, 2)), CInt(Mid(strTime, 4, 2)), CInt(Mid(strTime, 7, 2)))
        Catch ex As Exception
            Srv2LocTime = ""
            WriteToErrorLog("Srv2LocDT: Unexpected error (" & strTime & ") " & ex.Message & ".")
        End Try
    End Function
    ''' <summary>
    ''' Gets Full Match Market Price
    ''' </summary>
    ''' <param name="oFM">A full match object. for eaxample curr GBP, EUR oFM = GBP/EUR   , GBP/USD oFM = GBP/USD*USD/EUR</param>
    ''' <param name="strBidAsk">String "B" for Bid,"S" for Sell,"BS" for valutation price </param>
    ''' <param name="Error_loc">Error code : DTError.NoError,  DTError.ErrorObjectNotSet, DTError.UnknownBAParam, DTError.NoCrossFormula</param>
    ''' <returns>Full Match Market Price</returns>
    Public Function GetFMMrktPrx(ByVal oFM As Object, ByVal strBidAsk As String, ByRef Error_loc As DTError) As Double
        ' Turns the two legs of a full-match object into one conversion rate. strBidAsk picks bids
        ' ('B'), asks ('S') or mid prices ('BS') from both legs, and intMultiply chooses how they
        ' combine: 0 divides leg 1 by leg 2, 1 inverts their product, 2 multiplies them and 3
        ' divides leg 2 by leg 1. Example: EUR to GBP with leg 1 EUR/USD mid 1.10 and leg 2
        ' GBP/USD mid 1.25 under case 0 gives 0.88. oFM is late-bound, and any error leaves the
        ' result NaN.
        Dim dblBid_loc As Double = 0.0#
        Dim dblAsk_loc As Double = 0.0#
        On Error GoTo L0
        Error_loc = DTError.NoError
        ' Starts as NaN so each error branch returns NaN without setting it again.
        Dim dblResultSignRate As Double = Double.NaN
        If oFM Is Nothing Then
            Error_loc = DTError.ObjectNotSet
            WriteToErrorLog("*** GetFMMrktPrx_loc: an empty object of type oFM.")
        ElseIf oFM.oMrkt1 Is Nothing Or oFM.oMrkt2 Is Nothing Then
            Error_loc = DTError.ObjectNotSet
            WriteToErrorLog("*** GetFMMrktPrx_loc: an empty object of type oFM.oMrkt.")
        ElseIf strBidAsk = "B" Then
            dblBid_loc = oFM.oMrkt1.dblBid
            dblAsk_loc = oFM.oMrkt2.dblBid
        ElseIf strBidAsk = "S" Then
            dblBid_loc = oFM.oMrkt1.dblAsk
            dblAsk_loc = oFM.oMrkt2.dblAsk
        ElseIf strBidAsk = "BS" Then
            ' The mid price of each leg is the average of its bid and ask.
            dblBid_loc = (oFM.oMrkt1.dblBid + oFM.oMrkt1.dblAsk) / 2
            dblAsk_loc = (oFM.oMrkt2.dblBid + oFM.oMrkt2.dblAsk) / 2
        Else
            Error_loc = DTError.UnknownBAParam
            WriteToErrorLog("*** GetFMMrktPrx_loc: Unknown strBidAsk parameter " & strBidAsk & " (B/S/BS).")
        End If
        If Error_loc = DTError.NoError Then
            Select Case oFM.intMultiply
                Case 0 'General case curr1/curr2*curr1/curr2 = longCurr1/shortCurr2 * longCurr2/shortCurr1
                    ' A zero leg-2 price gives an infinite or NaN quotient, which ChckNan turns
                    ' into NaN while Error_loc stays NoError.
                    dblResultSignRate = ChckNan(dblBid_loc / dblAsk_loc)
                Case 1 'Case of curr1/curr2*curr2/curr1 
                    ' As GetFullMatch1 builds it, this case covers a reverse direct pair, where
                    ' leg 2 is fixed at 1 so the rate is 1 / leg 1, and a USD cross with leg 1
                    ' USD/curr1 and leg 2 curr2/USD, where dividing by each price converts curr1
                    ' to USD and then to curr2.
                    dblResultSignRate = ChckNan(1.0# / (dblBid_loc * dblAsk_loc))
                Case 2 'Case of curr2/curr1*curr1/curr2 
                    ' As GetFullMatch1 builds it, leg 1 is curr1/USD and leg 2 USD/curr2, so both
                    ' prices multiply.
                    dblResultSignRate = ChckNan(dblBid_loc * dblAsk_loc)
                Case 3
                    ' As GetFullMatch1 builds it, leg 1 is USD/curr1 and leg 2 USD/curr2: divide
                    ' by the first, multiply by the second.
                    dblResultSignRate = ChckNan(dblAsk_loc / dblBid_loc)
                Case Else
                    Error_loc = DTError.NoCrossFormula
                    WriteToErrorLog("*** GetFMMrktPrx_loc: Missing internal opertion for the two crossed currency.")
            End Select
        End If
' Reached both by falling through and through On Error; Err.Number tells the two apart, and
' Err.Clear resets the Err object after logging.
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetFMMrktPrx_loc: Unexpected error: " & CStr(Err.Number) & " " & Err.Description & " was occurred while platform converting a market price, with parameter (B/S/B+S) " & strBidAsk & ".")
            Err.Clear()
        End If
        Return dblResultSignRate
    End Function
    ''' <summary>
    ''' Price of one market object for side 'B' (bid), 'S' (ask) or 'BS' (mid), passed through
    ''' ChckNan so non-finite values come back as NaN. An unknown side gives UnknownBAParam, a
    ''' missing market EmptyInstrDataObject and a failing late-bound access UnexpectedError; all
    ''' three keep the NaN set first.
    ''' </summary>
    Public Function GetMrktPrxOf(ByVal oMrkt As Object, ByVal strBidAsk As String, ByRef Error_loc As DTError) As Double
        On Error GoTo L0
        Error_loc = DTError.NoError
        GetMrktPrxOf = Double.NaN
        If Not oMrkt Is Nothing Then
            If strBidAsk = "B" Then
                GetMrktPrxOf = ChckNan(oMrkt.dblBid)
            ElseIf strBidAsk = "S" Then
                GetMrktPrxOf = ChckNan(oMrkt.dblAsk)
            ElseIf strBidAsk = "BS" Then
                GetMrktPrxOf = ChckNan((oMrkt.dblBid + oMrkt.dblAsk) / 2)
            Else
                Error_loc = DTError.UnknownBAParam
            End If
        Else
            Error_loc = DTError.EmptyInstrDataObject
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Looks up an instrument in oInstData by ID; any exception, including the one raised when
    ''' oInstData is not set, yields Nothing.
    ''' </summary>
    Public Function getInstrByInstrID(ByVal lngInstrID As Long) As clsInstr
        Try
            getInstrByInstrID = oInstData.getInstrByInstrID(lngInstrID)
        Catch ex As Exception
            getInstrByInstrID = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as getInstrByInstrID but by display code, so callers test for Nothing instead of
    ''' catching errors.
    ''' </summary>
    Public Function getInstrByDCode(ByVal strDispCode As String) As clsInstr
        Try
            getInstrByDCode = oInstData.getInstrByDCode(strDispCode)
        Catch ex As Exception
            getInstrByDCode = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns converted amount of money from on currency to another currency
    ''' </summary>
    ''' <param name="strCurr1">String currency code of amount money.</param>
    ''' <param name="dblAmount">Amount of money.</param>
    ''' <param name="strCurr2">String currency ode of result.</param>
    ''' <param name="strBS">String BS = "B","S" or "BS" . "BS" is for valuation.</param>
    ''' <param name="Error_loc">Returned error code If An error is occurred or NoError.</param>
    ''' <returns>GetCurrConvert, Converted amount of money.</returns>
    Public Function CurrConvert(ByVal strCurr1 As String, ByVal dblAmount As Double, ByVal strCurr2 As String, ByVal strBS As String, ByRef Error_loc As DTError) As Double
        ' Converts dblAmount from strCurr1 to strCurr2 at the mid-price rate of a full-match
        ' cross. Equal currencies or a zero amount return the amount unchanged without any price
        ' look-up. A cross that cannot be built, a cross with neither leg, or a rate error gives
        ' NaN with a log entry. Example: 100 EUR to GBP at a cross rate of 0.88 gives 88.
        Dim dblCurrRate As Double = 0.0#
        Dim intFMNo As Integer = 0
        ' A fresh cross object for each call; GetFullMatch fills its legs and intMultiply, from
        ' the cache when the pair was seen before.
        Dim oFM As New Classes.clsFullMatch
        On Error GoTo L0
        Error_loc = DTError.NoError
        CurrConvert = 0.0#
        If strCurr1 = strCurr2 Or dblAmount = 0.0# Then
            CurrConvert = dblAmount
        Else
            intFMNo = GetFullMatch(strCurr1, strCurr2, oFM, Error_loc)
            ' GetFullMatch returns 1 on failure and 0 on success.
            If intFMNo = 1 Then
                CurrConvert = Double.NaN
                WriteToErrorLog("*** CurrConvert: An error occurred while constructing oFM object, " & strCurr1 & ", " & strCurr2 & "." & vbNewLine & CStr(Error_loc))
            ElseIf oFM.oMrkt1 Is Nothing And oFM.oMrkt2 Is Nothing Then
                CurrConvert = Double.NaN
                WriteToErrorLog("***LogCurrConvert: The both currency pairs oFM.oMrkt1, oFM.oMrkt1 not found, " & strCurr1 & ", " & strCurr2 & vbNewLine & CStr(Error_loc))
            Else
                dblCurrRate = GetFMMrktPrx(oFM, "BS", Error_loc)
                If Error_loc <> DTError.NoError Then
                    CurrConvert = Double.NaN
                    WriteToErrorLog("*** CurrConvert: An error occuerd while calculating dblCurrRate, " & strCurr1 & ", " & strCurr2 & vbNewLine & CStr(Error_loc))
                Else
                    CurrConvert = dblAmount * dblCurrRate
                End If
            End If
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            CurrConvert = Double.NaN
            WriteToErrorLog("*** CurrConvert: Unexpected error: " & CStr(Err.Number) & " " & Err.Description & vbNewLine & " was occurred while platform converting amount of money from " & strCurr1 & " to " & strCurr2 & ".")
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Builds a cross for strCurr1 to strCurr2 from instrument display codes of the form 'AAA/BBB'.
    ''' A direct pair curr1/curr2 becomes leg 1 with intMultiply 0; the reverse pair curr2/curr1
    ''' uses case 1, which inverts it. Both fill leg 2 with a unit market of bid and ask 1, so
    ''' GetFMMrktPrx's formula reduces to the single price. Returns 0 on success and 1 when no route
    ''' is found.
    ''' </summary>
    Private Function GetFullMatch1(ByVal strCurr1 As String, ByVal strCurr2 As String, ByRef oFM As Classes.clsFullMatch, ByRef Error_loc As DTError) As Integer
        Dim intVar As Integer
        Dim strCurr1Loc As String = ""
        Dim strCurr2Loc As String = ""
        Dim oInstr As clsInstr
        Dim i As Integer = 0I

        On Error GoTo L0
        Error_loc = DTError.NoError
        GetFullMatch1 = 0
        oInstr = getInstrByDCode(strCurr1 & "/" & strCurr2)
        If Not oInstr Is Nothing Then
            oFM.oMrkt1 = oInstr.oMrkt
            oFM.oMrkt2 = New Classes.clsMrktPrx
            oFM.oMrkt2.dblBid = 1
            oFM.oMrkt2.dblAsk = 1
            oFM.intMultiply = 0
            ' Leaving here skips the leg-count check below, so a direct match succeeds although i
            ' stays 0.
            Exit Function
        Else
            oInstr = getInstrByDCode(strCurr2 & "/" & strCurr1)
            If Not oInstr Is Nothing Then
                oFM.oMrkt1 = oInstr.oMrkt
                oFM.oMrkt2 = New Classes.clsMrktPrx
                oFM.oMrkt2.dblBid = 1
                oFM.oMrkt2.dblAsk = 1
                oFM.intMultiply = 1
                Exit Function
            Else
                ' Otherwise the path goes through USD among instruments of kinds 2 and 4. Leg 1 is
                ' curr1/USD (adds 0) or USD/curr1 (adds 1); leg 2 is curr2/USD (adds 2) or
                ' USD/curr2 (adds 4). Callers pass oFM with intMultiply -2, so EUR to GBP via
                ' EUR/USD and GBP/USD gives -2 + 0 + 2 = 0.
                For Each oInstr In oInstData.Collection
                    ' Only instruments of kind 2 or 4 serve as USD legs; the first and last three
                    ' characters of the display code are taken as the pair's two currencies.
                    If oInstr.intKind = "2" Or oInstr.intKind = "4" Then
                        strCurr1Loc = Microsoft.VisualBasic.Left$(oInstr.strDispCode, 3)
                        strCurr2Loc = Microsoft.VisualBasic.Right$(oInstr.strDispCode, 3)
                        ' The count is tested before matching, so the loop stops once two matches
                        ' have been found.
                        If i >= 2 Then Exit For
                        If strCurr1Loc = strCurr1 And strCurr2Loc = "USD" Then
                            oFM.oMrkt1 = oInstr.oMrkt
                            ' intMultiply is added to and never reset here: the sum starts from
                            ' the -2 that oFM arrives with.
                            oFM.intMultiply = oFM.intMultiply + 0
                            i = i + 1
                        ElseIf strCurr1Loc = "USD" And strCurr2Loc = strCurr1 Then
                            oFM.oMrkt1 = oInstr.oMrkt
                            oFM.intMultiply = oFM.intMultiply + 1
                            i = i + 1
                        ElseIf strCurr1Loc = strCurr2 And strCurr2Loc = "USD" Then
                            oFM.oMrkt2 = oInstr.oMrkt
                            oFM.intMultiply = oFM.intMultiply + 2
                            i = i + 1
                        ElseIf strCurr1Loc = "USD" And strCurr2Loc = strCurr2 Then
                            oFM.oMrkt2 = oInstr.oMrkt
                            oFM.intMultiply = oFM.intMultiply + 4
                            i = i + 1
                        End If
                    End If
                Next
            End If
        End If
        ' Fewer than two matches means no USD route between the currencies, for example when only
        ' curr1 has a USD pair among kinds 2 and 4.
        If i <> 2 Then
            Error_loc = DTError.NoCrossFormula
            WriteToErrorLog("*** GetFullMatch1: Wrong parameters was detected while platform searching cross way from " & strCurr1 & " to " & strCurr2 & " and intVar = " & CStr(i) & " <> 2.")
            GetFullMatch1 = 1
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            WriteToErrorLog("*** GetFullMatch1: Unexpected error was occurred while platform searching cross way from " & strCurr1 & " to " & strCurr2 & "." & vbNewLine & CStr(Err.Number) & " " & Err.Description & ".")
            Err.Clear()
            GetFullMatch1 = 1
        End If
    End Function
    ''' <summary>
    ''' Fulfillmnet of oFM object for converting from on currency to another
    ''' </summary>
    ''' <param name="strCurr1">Given currency id </param>
    ''' <param name="strCurr2">Finally currency id </param>
    ''' <param name="oFM">Full Match object </param>
    ''' <param name="Error_loc">Error code if the occurred error, otherwise returns DTError.NoError</param>
    ''' <returns></returns>
    ''' <remarks>Variable intMultiply shows the type of gor the conversion operation:
    '''  0- a down level of currency oFM1.Curr2/oFM1.Curr1 * oFM2.Curr1/oFM2.Curr2, no converting needs(dblCurrRate = 1);
    '''  1- a cross currency operation presents oFM1.Curr2/oFM1.Curr1 * oFM2.Curr2/oFM2.Curr1 .
    '''     dblCR=1; dblCR = 1 /(oFM.oM1.dblAsk * oFM.oM2.dblAsk);
    '''  2- a cross currency operation presents oFM1.curr1/oFM1.curr2 * oFM2.curr1/oFM2.curr2.   (B<>A)
    '''     dblCurrRate = 1;  dblCurrRate = oFM.oM1.dblBid * oFM.oM2.dblBid;
    '''  3- a cross currency operation presents oFM1.Curr1/oFM1.Curr2 * oFM2.Curr2/oFM2.Curr1.
    '''     dblCurrRate = 1; dblCurrRate = oFM.oMark2.dblBid / oFM.oMark1.dblAsk;</remarks>
    Public Function GetFullMatch(ByVal strCurr1 As String, ByVal strCurr2 As String, ByRef oFM As Classes.clsFullMatch, ByRef Error_loc As DTError) As Integer
        ' Fills oFM with a cross for strCurr1 to strCurr2 and returns 0 on success or 1 on
        ' failure; the caller's oFM must already hold two leg objects. Equal currencies give unit
        ' prices with case 0, so the rate is 1. Otherwise a cross cached under 'curr1*curr2' is
        ' copied into oFM, or GetFullMatch1 builds one and oFM itself is stored under that key, so
        ' later calls for the same ordered pair skip the instrument search.
        Dim oFM1 As Classes.clsFullMatch
        Dim intFMNo As Integer = 0
        On Error GoTo L0
        ' The cache collection is created on first use.
        If collFullMatchCollection Is Nothing Then
            collFullMatchCollection = New Microsoft.VisualBasic.Collection
        End If
        If oFM Is Nothing Then
            GetFullMatch = 1
            WriteToErrorLog("*** GetFullMatch: Object not set oFMNo while converting from " & strCurr1 & " to " & strCurr2 & ".")
            Exit Function
        End If
        If oFM.oMrkt1 Is Nothing Or oFM.oMrkt2 Is Nothing Then
            GetFullMatch = 1
            WriteToErrorLog("*** GetFullMatch: Object not set oFMNo while converting from " & strCurr1 & " to " & strCurr2 & ".")
            Exit Function
        End If
        ' The unit prices are written into the leg objects oFM already holds rather than into new
        ' objects.
        If (strCurr1 = strCurr2) Then
            oFM.oMrkt1.dblBid = 1
            oFM.oMrkt1.dblAsk = 1
            oFM.oMrkt2.dblBid = 1
            oFM.oMrkt2.dblAsk = 1
            oFM.intMultiply = 0
            ' Jumps to the common exit with no error pending, so the result stays 0.
            GoTo L0
        Else
            oFM1 = GetThisItem(collFullMatchCollection, strCurr1 & "*" & strCurr2)
        End If
        If oFM1 Is Nothing Then
            intFMNo = GetFullMatch1(strCurr1, strCurr2, oFM, Error_loc)
            If intFMNo = 1 Then
                Error_loc = DTError.NoCrossFormula
                WriteToErrorLog("*** GetFullMatch: No currency relation between currency symbols " & strCurr1 & " and " & strCurr2 & "." & vbNewLine & CStr(Error_loc))
                GetFullMatch = 1
            Else
                ' The key is ordered, so EUR*GBP and GBP*EUR are cached separately.
                collFullMatchCollection.Add(oFM, strCurr1 & "*" & strCurr2, , )
            End If
        Else
            ' Cache hit: the leg references and the combination case are copied, replacing oFM's
            ' own legs.
            oFM.oMrkt1 = oFM1.oMrkt1
            oFM.oMrkt2 = oFM1.oMrkt2
            oFM.intMultiply = oFM1.intMultiply
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            GetFullMatch = 1
            WriteToErrorLog("*** GetFullMatch: Unexpected error was occurred while platform converting  from " & strCurr1 & " to " & strCurr2 & "." & vbNewLine & CStr(Err.Number) & " " & Err.Description & ".")
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Price of the instrument with this display code for side 'B', 'S' or 'BS'; an unknown code
    ''' gives UnknownInstrCode and NaN.
    ''' </summary>
    Public Function GetMrktPrxOfDCode(ByVal strDispCode As String, ByVal strBidAsk As String, ByRef Error_loc As DTError) As Double
        On Error GoTo L0
        Dim oInstr As clsInstr = getInstrByDCode(strDispCode)
        Error_loc = DTError.NoError
        GetMrktPrxOfDCode = Double.NaN
        If Not oInstr Is Nothing Then
            GetMrktPrxOfDCode = GetMrktPrxOf(oInstr.oMrkt, strBidAsk, Error_loc)
        Else
            Error_loc = DTError.UnknownInstrCode
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Same as GetMrktPrxOfDCode but looked up by instrument ID.
    ''' </summary>
    Public Function GetMrktPrxByIsntrID(ByVal lngInstrID As Long, ByVal strBidAsk As String, ByRef Error_loc As DTError) As Double
        On Error GoTo L0
        Dim oInstr As clsInstr = getInstrByInstrID(lngInstrID)
        Error_loc = DTError.NoError
        GetMrktPrxByIsntrID = Double.NaN
        If Not oInstr Is Nothing Then
            GetMrktPrxByIsntrID = GetMrktPrxOf(oInstr.oMrkt, strBidAsk, Error_loc)
        Else
            Error_loc = DTError.UnknownInstrCode
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Calculates fees for the given intrument and the way of the order execution 
    ''' </summary>
    ''' <param name="dblQ">Ordered quantity</param>
    ''' <param name="strDCode">Instrument disp. code </param>
    ''' <param name="Error_loc">Error Code</param>
    ''' <returns>Calculated fee</returns>
    ''' <remarks></remarks>
    Public Function GetFee_Q(ByVal dblQ As Double, ByVal strDCode As String, ByRef Error_loc As DTError) As Double
        ' Fee for an order of signed quantity dblQ on strDCode, converted to the client's currency
        ' by GetFee. Sells are priced at the bid and buys at the ask. Spread-bet kinds are charged
        ' per whole lot, FX_MB on the quantity itself and all other kinds on quantity times price.
        ' An unknown code returns 0 with UnknownInstrCode; any later error returns NaN.
        Dim dblPrice As Double = 0.0#
        Dim dblFee As Double = 0.0#
        Dim dblDFee As Double
        Dim intBS As Integer = 1
        Dim intFeeType As Integer = 0
        Dim oInstr As clsInstr = Nothing
        On Error GoTo L0
        Error_loc = DTError.NoError
        If dblQ < 0.0# Then intBS = -1
        oInstr = getInstrByDCode(strDCode)
        If oInstr Is Nothing Then
            Error_loc = DTError.UnknownInstrCode
            Return 0.0#
        Else
            intFeeType = oInstr.intFeeType
            If intBS = -1 Then 'Sell
                dblPrice = GetMrktPrxOf(oInstr.oMrkt, "B", Error_loc)
                If Error_loc <> DTError.NoError Then Return Double.NaN
            Else 'Buy
                dblPrice = GetMrktPrxOf(oInstr.oMrkt, "S", Error_loc)
                If Error_loc <> DTError.NoError Then Return Double.NaN
            End If
            If oInstr.intKind = InstrumentKind.SPB Or oInstr.intKind = InstrumentKind.LineSPB Then
                ' Drops the remainder below one lot, then counts lots: dblQ 2500 with a lot of
                ' 1000 gives 2500 - 500 = 2000, then 2. Visual Basic's Mod keeps the dividend's
                ' sign, so -2500 gives -2.
                dblQ = System.Math.Round((dblQ - dblQ Mod oClnPrms.lngOneLot)) / oClnPrms.lngOneLot
                dblFee = GetFee(dblQ, intFeeType, Error_loc)
                If Error_loc <> DTError.NoError Then Return Double.NaN
            ElseIf oInstr.intKind = InstrumentKind.FX_MB Then
                dblFee = GetFee(dblQ, intFeeType, Error_loc)
                If Error_loc <> DTError.NoError Then Return Double.NaN
            Else
                dblFee = GetFee(dblQ * dblPrice, intFeeType, Error_loc)
                If Error_loc <> DTError.NoError Then Return Double.NaN
            End If
        End If
        Return dblFee
' Reached only through On Error, since the normal path returns above; this path returns NaN.
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            Err.Clear()
            Return Double.NaN
        End If
    End Function
    ''' <summary>
    ''' Finds the fee tier for intFeeType and the sum, applies the client's reducer and converts the
    ''' fee from EUR, or from GBP in spread-betting mode, into the client's currency. A sum that is
    ''' not positive returns 0 without any look-up.
    ''' </summary>
    Public Function GetFee(ByVal dblSum As Double, ByVal intFeeType As Integer, ByRef Error_loc As DTError) As Double
        Dim oFee As Classes.clsFee
        Dim oFeeLoc As Classes.clsFee = Nothing
        Dim dblTempVar As Double = 0.0#
        On Error GoTo L0
        Error_loc = DTError.NoError
        GetFee = 0.0#
        If dblSum > 0.0# Then
            ' Walks collFees in stored order. Each tier of the type whose dblFeeMaxQtty covers the
            ' sum replaces the previous one; the first tier the sum exceeds ends the walk and is
            ' used only if none matched before it. With tiers stored as maxima 10000, 5000, 1000,
            ' a sum of 3000 selects the 5000 tier.
            For Each oFee In collFees
                If oFee.intFeeType = intFeeType Then
                    If dblSum > oFee.dblFeeMaxQtty Then
                        If Not oFeeLoc Is Nothing Then
                            Exit For
                        Else
                            oFeeLoc = oFee
                            Exit For
                        End If
                    Else
                        oFeeLoc = oFee
                    End If
                End If
            Next
            If oFeeLoc Is Nothing Then
                Error_loc = DTError.FeeParmNotFound
                GetFee = Double.NaN
            Else
                ' The fee is coefficient times sum but never below the tier's minimum: coefficient
                ' 0.001 on 3000 gives 3, and with a minimum of 5 the fee becomes 5, either then
                ' multiplied by dblClnTaxReducer.
                If oFeeLoc.dblFeeCoeff * dblSum < oFeeLoc.dblMinFee Then
                    dblTempVar = oClnPrms.dblClnTaxReducer * oFeeLoc.dblMinFee
                Else
                    dblTempVar = oClnPrms.dblClnTaxReducer * dblSum * oFeeLoc.dblFeeCoeff
                End If
            End If
            If Not Company.SpreadBetting Then
                GetFee = CurrConvert("EUR", dblTempVar, oClnPrms.strClnCurrency, "BS", Error_loc)
            Else
                GetFee = CurrConvert("GBP", dblTempVar, oClnPrms.strClnCurrency, "BS", Error_loc)
            End If
        End If
L0:
        If Err.Number <> 0 Then
            Error_loc = DTError.UnexpectedError
            GetFee = Double.NaN
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Same fee calculation as GetFee_Q but without On Error, so an exception reaches the caller;
    ''' only a price look-up error returns NaN here, while an error from GetFee comes back through
    ''' Error_loc along with its result.
    ''' </summary>
    Public Function GetFee(ByVal dblQ As Double, ByRef strDCode As String, ByRef Error_loc As DTError) As Double
        Dim dblPrice As Double = 0.0#
        Dim dblFee As Double = 0.0#
        Dim intBS As Integer = 1
        Dim intFeeType As Integer = 0

        Error_loc = DTError.NoError
        If dblQ < 0.0# Then intBS = -1
        Dim oInstr As clsInstr = getInstrByDCode(strDCode)
        If oInstr Is Nothing Then
            Error_loc = DTError.UnknownInstrCode
            Return 0.0#
        Else
            intFeeType = oInstr.intFeeType
            If intBS = -1 Then 'Sell
                dblPrice = GetMrktPrxOf(oInstr.oMrkt, "B", Error_loc)
            Else 'Buy
                dblPrice = GetMrktPrxOf(oInstr.oMrkt, "S", Error_loc)
            End If
            If Error_loc <> DTError.NoError Then Return Double.NaN

            If oInstr.intKind = InstrumentKind.SPB Or oInstr.intKind = InstrumentKind.LineSPB Then
                dblQ = System.Math.Round((dblQ - dblQ Mod oClnPrms.lngOneLot)) / oClnPrms.lngOneLot
                dblFee = GetFee(dblQ, intFeeType, Error_loc)
            ElseIf oInstr.intKind = InstrumentKind.FX_MB Then
                dblFee = GetFee(dblQ, intFeeType, Error_loc)
            Else
                dblFee = GetFee(dblQ * dblPrice, intFeeType, Error_loc)
            End If
        End If
        Return dblFee
    End Function
    ''' <summary>
    ''' Client's total result is account total minus trade reserve plus the client's TotalPL. After
    ''' an account error the reserve is not fetched and stays 0, the NaN account total makes the
    ''' result NaN, and the account's code stays in Error_loc.
    ''' </summary>
    Public Function GetTotalResult(ByRef Error_loc As DTError) As Double
        Dim dblTotalAcc As Double
        Dim dblTotalTR As Double
        Dim dblTotalPL As Double
        Try
            dblTotalAcc = GetTotalAcc(Error_loc)
            If Error_loc = DTError.NoError Then dblTotalTR = GetTotalTR(Error_loc)
            dblTotalPL = oClnPrms.TotalPL
            GetTotalResult = dblTotalAcc - dblTotalTR + dblTotalPL
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            GetTotalResult = Double.NaN
        End Try
    End Function
    ''' <summary>
    ''' Free margin is account total minus trade reserve plus TotalPL minus the client's
    ''' TotalUsedMargin, rounded to two decimals with Math.Round's default round-half-to-even rule,
    ''' so 1.125 becomes 1.12.
    ''' </summary>
    Public Function GetTotalFM(ByRef Error_loc As DTError) As Double
        Dim dblTotalAcc As Double
        Dim dblTotalTR As Double
        Dim dblTotalPL As Double
        Dim dblTotalUM_loc As Double
        Try
            dblTotalAcc = GetTotalAcc(Error_loc)
            dblTotalTR = GetTotalTR(Error_loc)
            dblTotalPL = oClnPrms.TotalPL
            dblTotalUM_loc = oClnPrms.TotalUsedMargin
            GetTotalFM = System.Math.Round(dblTotalAcc - dblTotalTR + dblTotalPL - dblTotalUM_loc, 2)
        Catch ex As Exception
            Error_loc = DTError.UnexpectedError
            GetTotalFM = Double.NaN
        End Try
    End Function

    ''' <summary>
    ''' Derives three request statuses from a combined status bit mask. For each party flagged in
    ''' intWP_loc (LP, SP, TR_SP) the status is at least SENT_TO_DS; it becomes CONFIRMED if either
    ''' of its confirmation bits is set, else CANCELLED if either cancellation bit is set, so a
    ''' confirmation wins when both appear. Parties not flagged stay NOT_PROCESSED, and the return
    ''' value is always 0.
    ''' </summary>
    Public Function ConvLSPRetStatus(ByVal intGeneralStatus As LSP_REQ, ByVal intWP_loc As ReqWhoLSP, ByRef intLPStatus As LSP_REQ_STATUS, ByRef intSPStatus As LSP_REQ_STATUS, ByRef intTRSStatus As LSP_REQ_STATUS) As Integer
        intLPStatus = LSP_REQ_STATUS.NOT_PROCESSED
        intSPStatus = LSP_REQ_STATUS.NOT_PROCESSED
        intTRSStatus = LSP_REQ_STATUS.NOT_PROCESSED

        ' Verification LP
        If (intWP_loc And ReqWhoLSP.LP) = ReqWhoLSP.LP Then
            intLPStatus = LSP_REQ_STATUS.SENT_TO_DS
            If (intGeneralStatus And LSP_REQ.CONF_LP) = LSP_REQ.CONF_LP Or (intGeneralStatus And LSP_REQ.CONF_LHP) = LSP_REQ.CONF_LHP Then
                intLPStatus = LSP_REQ_STATUS.CONFIRMED
            ElseIf (intGeneralStatus And LSP_REQ.CANC_LP) = LSP_REQ.CANC_LP Or (intGeneralStatus And LSP_REQ.CANC_LHP) = LSP_REQ.CANC_LHP Then
                intLPStatus = LSP_REQ_STATUS.CANCELLED
            End If
        End If

        ' Verification SP
        If (intWP_loc And ReqWhoLSP.SP) = ReqWhoLSP.SP Then

            intSPStatus = LSP_REQ_STATUS.SENT_TO_DS
            If (intGeneralStatus And LSP_REQ.CONF_SP) = LSP_REQ.CONF_SP Or (intGeneralStatus And LSP_REQ.CONF_SHP) = LSP_REQ.CONF_SHP Then
                intSPStatus = LSP_REQ_STATUS.CONFIRMED
            ElseIf (intGeneralStatus And LSP_REQ.CANC_SP) = LSP_REQ.CANC_SP Or (intGeneralStatus And LSP_REQ.CANC_SHP) = LSP_REQ.CANC_SHP Then
                intSPStatus = LSP_REQ_STATUS.CANCELLED
            End If
        End If

        ' Verification for TRS interface
        If (intWP_loc And ReqWhoLSP.TR_SP) = ReqWhoLSP.TR_SP Then

            ' The TRS status reads the same SP confirmation and cancellation bits as the SP
            ' status, so the two agree whenever both parties are flagged.
            intTRSStatus = LSP_REQ_STATUS.SENT_TO_DS
            If (intGeneralStatus And LSP_REQ.CONF_SP) = LSP_REQ.CONF_SP Or (intGeneralStatus And LSP_REQ.CONF_SHP) = LSP_REQ.CONF_SHP Then
                intTRSStatus = LSP_REQ_STATUS.CONFIRMED
            ElseIf (intGeneralStatus And LSP_REQ.CANC_SP) = LSP_REQ.CANC_SP Or (intGeneralStatus And LSP_REQ.CANC_SHP) = LSP_REQ.CANC_SHP Then
                intTRSStatus = LSP_REQ_STATUS.CANCELLED
            End If
        End If

        Return (0)
    End Function
    ''' <summary>
    ''' Checks that after the order the net position and the sum of its logical positions still
    ''' point the same way and the net is at least as large. typeOrder 0 changes only the net count;
    ''' any other value changes both. Example: net 100 with logical positions summing 60; typeOrder
    ''' 0 with -50 gives 50 against 60 and fails, and typeOrder 1 with -80 gives 20 against -20,
    ''' opposite signs, and fails. Exceptions give False.
    ''' </summary>
    Public Function ValidatePosition(ByVal strDispCode As String, ByVal NewCount As Double, ByVal typeOrder As Integer) As Boolean
        Dim oLogPos As clsPosition = Nothing
        Dim dblSumCount As Double = 0.0#
        Dim dblSumLogPos As Double = 0.0#
        Dim oPos As clsPosition = Nothing
        Try
            oPos = oPosData.GetPosItem(strDispCode)
            If Not oPos Is Nothing Then
                dblSumCount = oPos.dblPosCount
                If Not oPos.LogicalPositions Is Nothing Then
                    For Each oLogPos In oPos.LogicalPositions
                        dblSumLogPos += oLogPos.dblPosCount
                    Next
                End If
            End If
            If typeOrder = 0 Then
                dblSumCount += NewCount
            Else
                dblSumLogPos += NewCount
                dblSumCount += NewCount
            End If
            ' Zero counts as either sign, so when one side is zero only the size comparison
            ' decides.
            If (dblSumCount <= 0.0# And dblSumLogPos <= 0.0#) Or (0.0# <= dblSumCount And 0.0 <= dblSumLogPos) Then
                ValidatePosition = Math.Abs(dblSumCount) >= Math.Abs(dblSumLogPos)
            Else
                ValidatePosition = False
            End If
        Catch ex As Exception
            ValidatePosition = False
            WriteToErrorLog("*** ValidatePosition: Unexpected error " & ex.Message & ".")
        End Try
    End Function
    ''' <summary>
    ''' True only if a position exists for the code and its size is at least the size of NewCount;
    ''' signs are not compared, and a missing position or any exception gives False.
    ''' </summary>
    Public Function ValidateNoShort(ByVal strDispCode As String, ByVal NewCount As Double) As Boolean
        Try
            Dim oPos As clsPosition = oPosData.GetPosItem(strDispCode)
            If Not oPos Is Nothing Then
                If Math.Abs(oPos.dblPosCount) < Math.Abs(NewCount) Then Return False
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Buffers a response for later parsing, only for the POS and HPOS parsers; other codes are
    ''' ignored. Chunks for the same parser accumulate in one entry of collPendingResp until
    ''' ParseDelayedResp consumes them. Exceptions are swallowed.
    ''' </summary>
    Public Sub PutDelayedParsingOfResp(ByVal strResp As String, ByVal intParserCode As ParserName, ByVal strConctSymbol As String)
        Try
            If intParserCode <> ParserName.POS And intParserCode <> ParserName.HPOS Then Exit Sub
            Dim oPendResp As clsPendingResponce = GetThisItem(collPendingResp, intParserCode)
            If oPendResp Is Nothing Then
                oPendResp = New clsPendingResponce
                oPendResp.intParserCode = intParserCode
                collPendingResp.Add(oPendResp, intParserCode, Nothing, Nothing)
            End If
            ' The separator goes only between chunks, so 'a' then 'b' with ';' gives 'a;b'.
            If Len(oPendResp.strResp) > 0 Then oPendResp.strResp = oPendResp.strResp & strConctSymbol
            oPendResp.strResp = oPendResp.strResp & strResp
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Sends buffered POS and HPOS text to the position parsers, wrapped in a header and the
    ''' '*endp*' trailer, and removes each entry once sent. intParserCode is treated as a bit set:
    ''' the POS and HPOS bits it contains select which buffers are looked up. Nothing happens while
    ''' oPosData is not set.
    ''' </summary>
    Public Sub ParseDelayedResp(ByVal intParserCode As Integer)
        Try
            If Not oPosData Is Nothing Then
                Dim oPR As clsPendingResponce = GetThisItem(collPendingResp, intParserCode And ParserName.POS)
                If Not oPR Is Nothing Then
                    oPosData.SendRespPosParser("*POS__(end)*" & oPR.strResp & "*endp*")
                    collPendingResp.Remove(CStr(ParserName.POS))
                End If
                oPR = GetThisItem(collPendingResp, intParserCode And ParserName.HPOS)
                If Not oPR Is Nothing Then
                    oPosData.SendRespHPosParser("*HPOS_(end)*" & oPR.strResp & "*endp*")
                    collPendingResp.Remove(CStr(ParserName.HPOS))
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stake from quantity by dividing by the bet size, so 500 at size 10 gives 50; a size of 0
    ''' gives 0 instead of dividing. No return type is declared, so the result is an Object.
    ''' </summary>
    Public Function QtyToStake(ByVal quantity As Double, ByVal spreadBettSize As Double)
        If spreadBettSize <> 0 Then
            Return quantity / spreadBettSize
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Inverse of QtyToStake: stake 50 at size 10 gives quantity 500.
    ''' </summary>
    Public Function StakeToQty(ByVal stake As Double, ByVal spreadBettSize As Double)
        Return stake * spreadBettSize
    End Function
    ''' <summary>
    ''' Applies one executed order to a position and reports the new count, average price and P/L
    ''' plus labels for an entry or a close. An average price of -1 marks no position and resets
    ''' every output to zero and empty labels. A flat old position opens at the order price.
    ''' Otherwise the order closes, reverses, or extends or partly reduces the position.
    ''' </summary>
    Public Sub calcCurrPosition(ByVal oldPosCount As Double, ByVal oldPosAverPrice As Double, ByVal orderCount As Double, _
    ByVal orderPrice As Double, ByRef currentPosCount As Double, ByRef currentPosAverPrice As Double, ByRef currentPosPL As Double, _
    ByRef entry_Label As String, ByRef close_Label As String, ByRef closedPartPos As Double)
        If oldPosAverPrice <> -1 Then
            If oldPosCount = 0 Then
                entry_Label = My.Resources.entry
                close_Label = ""
                currentPosPL = 0
                currentPosAverPrice = orderPrice
                currentPosCount = orderCount
                closedPartPos = 0
                Exit Sub
            End If
        Else
            entry_Label = ""
            close_Label = ""
            currentPosPL = 0
            currentPosAverPrice = 0
            currentPosCount = 0
            closedPartPos = 0
            Exit Sub
        End If

        currentPosCount = oldPosCount + orderCount
        ' Exact close, with P/L realized on the old count: long 100 at 1.20 sold 100 at 1.25 gives
        ' (1.25 - 1.20) * 100 = 5.00, while a short of -100 bought back at 1.25 gives -5.00.
        If currentPosCount = 0 Then
            close_Label = My.Resources.closed
            entry_Label = ""
            currentPosPL = System.Math.Round((orderPrice - oldPosAverPrice) * oldPosCount, 2)
            currentPosAverPrice = 0
            closedPartPos = 0

        ElseIf (System.Math.Sign(currentPosCount) * System.Math.Sign(oldPosCount) < 0) Then
            entry_Label = ""
            close_Label = ""
            closedPartPos = oldPosCount
            currentPosPL = System.Math.Round((orderPrice - oldPosAverPrice) * oldPosCount, 2)
            currentPosAverPrice = orderPrice
        Else
            entry_Label = ""
            close_Label = ""
            ' Same sign as before, so the average is weighted over old and order: 100 at 1.20 plus
            ' 100 at 1.30 gives 1.25 and P/L (1.30 - 1.25) * 200 = 10.00. A partial reduction also
            ' lands here: 100 at 1.20 with -40 at 1.30 gives (120 - 52) / 60, about 1.1333, and
            ' P/L (1.30 - 1.1333) * 60 = 10.00.
            currentPosAverPrice = (oldPosCount * oldPosAverPrice + orderCount * orderPrice) / currentPosCount
            currentPosPL = System.Math.Round((orderPrice - currentPosAverPrice) * currentPosCount, 2)
            closedPartPos = 0
        End If
    End Sub
End Module
