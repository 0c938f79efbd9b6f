' A re-quote dialog for a new order that closes itself after a short countdown unless the user
' executes or cancels first. A WinForms timer lowers TimeLeft once per second and raises change
' notification for the bound display. Closing the window by any route stops and disposes the
' timer. CurrentNewOrd must be set before Execute is clicked.
Imports TorbeRix.NET.Controls
Imports TorbeRix.NET.DeltaUserSettings

Public Class frmNewOrderReQuote
	Inherits MyWindowClass

	Private timer1 As System.Windows.Forms.Timer
	Private secLeft As Integer = 6

	Public Sub New()
		DontSaveSettings = True
		InitializeComponent()
		' Insert code required on object creation below this point.

		For Each w As System.Windows.Window In System.Windows.Application.Current.Windows
			' If no window is named "MainWindow", the dialog is shown without an owner.
			If w.Name = "MainWindow" Then
				Me.Owner = w
			End If
		Next
		timer1 = New System.Windows.Forms.Timer()
		timer1.Interval = 1000

		AddHandler timer1.Tick, AddressOf timer1_Tick
		AddHandler Me.Closed, AddressOf StopTimer

		timer1.Start()
	End Sub
	'' Handle the Tick event
	Private Sub timer1_Tick()
		' Starting from 6, the seventh tick closes the window, which is about seven seconds after
		' opening.
		If (TimeLeft = 0) Then
			Me.Close()
			Return
		Else
			TimeLeft -= 1
		End If
	End Sub

	Private Sub StopTimer(ByVal sender As Object, ByVal e As System.EventArgs)
		timer1.Stop()
		timer1.Dispose()
	End Sub

	Private _timeLeft As Integer = 6
	Public Property TimeLeft() As Integer
		Get
			Return Me._timeLeft
		End Get
		Set(ByVal value As Integer)
			Me._timeLeft = value
			OnPropertyChanged("TimeLeft")
		End Set
	End Property

	Private _currentNewOrd As clsNewOrd
	Public Property CurrentNewOrd() As clsNewOrd
		Get
			Return Me._currentNewOrd
		End Get
		Set(ByVal value As clsNewOrd)
			Me._currentNewOrd = value
			OnPropertyChanged("CurrentNewOrd")
		End Set
	End Property

	Private Sub btnExecute_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		' A null CurrentNewOrd throws here before the window closes.
		Me.CurrentNewOrd.ReOrder()
		Me.Close()
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		Me.Close()
	End Sub
End Class
