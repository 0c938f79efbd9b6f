''' <summary>
''' The client's trading statistics (clsPosStatData) by instrument and instrument kind, for a day,
''' a week, a month or all time.
''' </summary>
Public Class frmPosStat
    Inherits Controls.MyWindowClass

    Public ReadOnly Property PosStatData As New clsPosStatData

    Public Sub New()
        InitializeComponent()
        ' Checking "All time" loads the statistics the first time.
        rbTotal.IsChecked = True
    End Sub

    Private Sub Period_Checked(sender As Object, e As RoutedEventArgs)
        PosStatData.LoadData(CType([Enum].Parse(GetType(PositionStatisticPeriod), CStr(DirectCast(sender, FrameworkElement).Tag)), PositionStatisticPeriod))
    End Sub
End Class
