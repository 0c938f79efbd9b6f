''' <summary>
''' Holds the instrument being dragged from a quotes list until a window that takes it (a chart,
''' the new order window) is reached.
''' </summary>
Public Class InstrumentsArrangementManager
    Public Property DraggedInstrument As clsInstr

    Public Sub ClearCurrentDrag()
        DraggedInstrument = Nothing
    End Sub
End Class
