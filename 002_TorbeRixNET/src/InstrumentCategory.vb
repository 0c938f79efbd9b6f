Imports System.Collections.ObjectModel

''' <summary>
''' A node of the instrument category tree in frmAddInstruments. Header is shown, CategoryIDs
''' filters the instruments, SubCategory holds the child nodes.
''' </summary>
Public Class InstrumentCategory
    Public Property Name As String
    Public Property Header As String
    Public Property CategoryIDs As String
    Public Property SubCategory As ObservableCollection(Of InstrumentCategory)
    Public Property parentNode As InstrumentCategory
End Class
