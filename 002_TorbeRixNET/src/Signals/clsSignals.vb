' Holds one price alert tied to an instrument and publishes its fields to bound views through
' INotifyPropertyChanged. Setting sigInstrDispCode looks the instrument up in Globals.oInstData,
' first by display code and then by feed code, and moves the PropertyChanged subscription from the
' old instrument to the new one. When the subscribed instrument reports a Bid or Ask change, a
' sound alert that still has repeats left compares the mid price with sigPrice. If the condition
' holds, it zeroes sigRepeat, sends a query string to Globals.oSignalsData.UpdateSignals and,
' unless sounds are muted, raises a signal event. Derived display properties are re-announced
' whenever their source fields change.
Imports System.ComponentModel

Namespace Signals
Public Class clsSignals
    Implements INotifyPropertyChanged

    Private _sigInstrDispCode, _sigNote As String
    Private _sigCond, _sigRepeat, _sigTimeGap, _sigMailOrSound As Integer
    Private _sigPrice As Double
    Private _sigID As Long

    Private _curInstrument As clsInstr

    Public Property CurInstrument() As clsInstr
        Get
            Return _curInstrument
        End Get
        Set(ByVal value As clsInstr)
            _curInstrument = value
            OnPropertyChanged("CurInstrument")
            OnPropertyChanged("instrDcode")
        End Set
    End Property

    Public ReadOnly Property instrDcode As String
        Get
            ' The comparison ignores case, so "result" or "Result" both return "RESULT" without
            ' consulting the instrument.
            If UCase(sigInstrDispCode) = "RESULT" Then Return UCase(sigInstrDispCode)
            If CurInstrument IsNot Nothing Then Return CurInstrument.DispCode
            ' A code that matched no instrument is shown with a "*" prefix, so "XYZ" is displayed
            ' as "*XYZ".
            Return "*" & sigInstrDispCode
        End Get
    End Property

    Public Property sigInstrDispCode() As String
        Set(ByVal value As String)
            Me._sigInstrDispCode = value

            ' The handler is detached before the instrument is replaced; otherwise a re-pointed
            ' signal would keep reacting to ticks from its previous instrument.
            If (CurInstrument IsNot Nothing) Then RemoveHandler CurInstrument.PropertyChanged, AddressOf CurInstrumentPropertyChanged
            ' Assigning through the property raises both CurInstrument and instrDcode
            ' notifications, and it does so again if the feed-code fallback below replaces the
            ' result.
            CurInstrument = Globals.oInstData.getInstrByDCode(value)
            If CurInstrument Is Nothing Then CurInstrument = Globals.oInstData.GetInstrByFCode(value)
            If (CurInstrument IsNot Nothing) Then AddHandler CurInstrument.PropertyChanged, AddressOf CurInstrumentPropertyChanged

            OnPropertyChanged("sigInstrDispCode")
        End Set
        Get
            Return Me._sigInstrDispCode
        End Get
    End Property

    Private Sub CurInstrumentPropertyChanged(ByVal oInstr_loc As Object, ByVal e_loc As System.ComponentModel.PropertyChangedEventArgs)
        ' Any exception in here is discarded, including a run-time failure if the sender lacks
        ' dblAskOrig or dblBidOrig.
        Try
            Dim strOrd As String = ""
            Dim LocalCur As Double
            Dim sFullMessage As String = ""

            ' Only sound alerts (sigMailOrSound = 1) with repeats remaining react to ticks;
            ' SMS/Email alerts never trigger from here.
            If sigMailOrSound = 1 And sigRepeat > 0 Then
                Select Case e_loc.PropertyName
                    Case "Bid", "Ask"
                        ' The sender is typed Object, so these members are resolved at run time;
                        ' for example, ask 1.20 and bid 1.10 give a mid of 1.15.
                        LocalCur = (oInstr_loc.dblAskOrig + oInstr_loc.dblBidOrig) / 2
                        ' Condition 1 fires only when the mid price is strictly above sigPrice;
                        ' equality does not trigger.
                        If (Me.sigCond = 1 And LocalCur > Me.sigPrice And sigRepeat > 0) Then
                            sFullMessage = instrDcode & " = " & LocalCur & " > " & sigPrice

                            ' Zeroing first means the query sends C=0, and every later tick fails
                            ' the sigRepeat test above, so the alert fires once.
                            sigRepeat = 0
                            ' The query carries the signal's id, condition, repeat count, time
                            ' gap, server-formatted price from calc.Loc2SrvDbl, and instrument
                            ' feed code.
                            strOrd = "?flg=" & "A" & "&sID=" & Me.sigID & "&T=" & Me.sigCond & "&C=" & sigRepeat
                            strOrd &= "&M=" & Me.sigTimeGap.ToString & "&V=" & calc.Loc2SrvDbl(Me.sigPrice) & "&IC=" & CurInstrument.FeedCode

                            ' A null note is sent as empty, and EscapeDataString percent-encodes
                            ' characters such as & and = so the note cannot split the query.
                            strOrd &= "&N=" & Uri.EscapeDataString(If(Me.sigNote, "")) & "&S=" & Me.sigMailOrSound
                            Globals.oSignalsData.UpdateSignals(strOrd, False)
                            ' Muting suppresses only the local event; the server update above
                            ' still happens.
                            If Not Globals.UserSettings.SignalsSettings.MuteAllSounds Then Globals.DeltaEvents.RaiseSignalReceivedEvent(sFullMessage, OrdType.Limit, True)
                        ElseIf (Me.sigCond = 2 And LocalCur < Me.sigPrice And (sigRepeat > 0)) Then
                            sFullMessage = instrDcode & " = " & LocalCur & " < " & sigPrice

                            sigRepeat = 0
                            strOrd = "?flg=" & "A" & "&sID=" & Me.sigID & "&T=" & Me.sigCond & "&C=" & sigRepeat
                            strOrd &= "&M=" & Me.sigTimeGap.ToString & "&V=" & calc.Loc2SrvDbl(Me.sigPrice) & "&IC=" & CurInstrument.FeedCode

                            strOrd &= "&N=" & Uri.EscapeDataString(If(Me.sigNote, "")) & "&S=" & Me.sigMailOrSound
                            Globals.oSignalsData.UpdateSignals(strOrd, False)
                            If Not Globals.UserSettings.SignalsSettings.MuteAllSounds Then Globals.DeltaEvents.RaiseSignalReceivedEvent(sFullMessage, OrdType.Limit, True)
                        End If
                End Select
            End If

        Catch ex As Exception
        End Try
    End Sub

    Public Property sigCond() As Integer
        Get
            Return Me._sigCond
        End Get
        Set(ByVal value As Integer)
            Me._sigCond = value
            ' Only the derived strSignalCond is announced here, not sigCond itself.
            OnPropertyChanged("strSignalCond")
        End Set
    End Property

    Public ReadOnly Property strSignalCond() As String
        Get
            Dim sRes As String
            sRes = ""
            ' Any value other than 1 or 2 yields an empty string.
            If (sigCond = 1) Then
                Return ">"
            ElseIf (sigCond = 2) Then
                Return "<"
            End If
            Return sRes
        End Get
    End Property

    Public Property sigPrice() As Double
        Get
            Return Me._sigPrice
        End Get
        Set(ByVal value As Double)
            Me._sigPrice = value
            OnPropertyChanged("sigPrice")
        End Set
    End Property

    Public Property sigRepeat() As Integer
        Get
            Return Me._sigRepeat
        End Get
        Set(ByVal value As Integer)
            Me._sigRepeat = value
            OnPropertyChanged("sigRepeat")
        End Set
    End Property

    Public Property sigTimeGap() As Integer
        Get
            Return Me._sigTimeGap
        End Get
        Set(ByVal value As Integer)
            Me._sigTimeGap = value
            OnPropertyChanged("sigTimeGap")
        End Set
    End Property

    Public Property sigMailOrSound() As Integer
        Get
            Return Me._sigMailOrSound
        End Get
        Set(ByVal value As Integer)
            Me._sigMailOrSound = value
            OnPropertyChanged("sigMailOrSound")
            ' SMSEmailSound is derived from this value, so it is announced together with it.
            OnPropertyChanged("SMSEmailSound")
        End Set
    End Property

    Public ReadOnly Property SMSEmailSound As String
        Get
            Dim sRes As String = ""
            ' Values other than 0 and 1 display as an empty string.
            If (Me.sigMailOrSound = 0) Then
                sRes = "SMS/Email"
            ElseIf (Me.sigMailOrSound = 1) Then
                sRes = "Sound"
            End If
            Return sRes
        End Get
    End Property

    Public Property sigID() As Long
        Get
            Return Me._sigID
        End Get
        Set(ByVal value As Long)
            ' No change notification is raised for the id.
            Me._sigID = value
        End Set
    End Property

    Public Property sigNote() As String
        Get
            Return Me._sigNote
        End Get
        Set(ByVal value As String)
            Me._sigNote = value
            OnPropertyChanged("sigNote")
        End Set
    End Property

    Public ReadOnly Property HiddenField() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property HiddenField1() As String
        Get
            Return ""
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal name As String)
        Try
            ' Copying the delegate first means the null test and the call use the same handler
            ' list.
            Dim handler As PropertyChangedEventHandler = PropertyChangedEvent
            If handler IsNot Nothing Then
                handler(Me, New PropertyChangedEventArgs(name))
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
