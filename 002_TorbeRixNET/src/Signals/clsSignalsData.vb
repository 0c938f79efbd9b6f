Namespace Signals

    ''' <summary>
    ''' The client's price alerts, Globals.oSignalsData. UpdateSignals sends one command built by
    ''' clsSignals or frmEditSignal; SignalsLoaded reports the reply, "" when it succeeded.
    ''' </summary>
    Public Class clsSignalsData
        Public Event SignalsLoaded(ByVal message As String)

        Public Sub UpdateSignals(ByVal command As String, ByVal isInitialLoad As Boolean)
            ' SKELETON: issue 7
        End Sub
    End Class

End Namespace
