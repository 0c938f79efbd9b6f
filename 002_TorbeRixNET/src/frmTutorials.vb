' Shows three tutorials in two carousels that share one collection, and starts the chosen tutorial
' from a button whose Tag holds a TutorialType. The next and previous handlers scroll both
' carousels together so they stay aligned. The constructor subscribes to the global
' TutorialStateChanged event, which hides this window while a tutorial runs and shows it again
' afterwards. The subscription is removed when the window is closing.
Imports Infragistics
Imports Infragistics.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows
Partial Public Class frmTutorials
    Inherits Global.TorbeRix.NET.Controls.MyWindowClass


    ''' <summary>
    ''' Items are added in declaration order, not in Index order (3, 1, 2), and both carousels
    ''' receive them in that order. Index is only a property on each item.
    ''' </summary>
    Private _tutorials As New ObservableCollectionEx(Of TutorialCarousel) From {
        New TutorialCarousel() With {.Index = 3, .Name = My.Resources.TutorialTypeLSP, .Description = My.Resources.TutorialTypeLSP_1, .Type = TutorialType.LSP},
                New TutorialCarousel() With {.Index = 1, .Name = My.Resources.TutorialTypeFirstSteps, .Description = My.Resources.TutorialTypeFirstSteps_1, .Type = TutorialType.FirstSteps},
                New TutorialCarousel() With {.Index = 2, .Name = My.Resources.TutorialTypeAdvanced, .Description = My.Resources.TutorialTypeAdvanced_1, .Type = TutorialType.Advanced}}

    Public ReadOnly Property Tutorials As ObservableCollectionEx(Of TutorialCarousel)
        Get
            Return _tutorials
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Both carousels are bound to the same collection instance, so they always list the same
        ' items.
        Me.carouselListBox1.ItemsSource = Me.Tutorials
        Me.CarousellBottom.ItemsSource = Me.Tutorials

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Globals.DeltaEvents.TutorialStateChanged, AddressOf TutorialStateChanged
        Me.Owner = DeltaFormsManager.GetOpenWindow(GetType(MainWindow))
    End Sub

    Private Sub Next_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Nothing is passed as the event args because the MouseDown handler never reads them, so
        ' button clicks and border clicks share one scrolling path.
        brdNext_MouseDown(sender, Nothing)
    End Sub

    Private Sub Prev_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        brdPrev_MouseDown(sender, Nothing)
    End Sub
    Private Sub btnStart_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' A Tag that is missing or is not a TutorialType makes the click do nothing.
        If CType(sender, System.Windows.Controls.Button).Tag IsNot Nothing AndAlso TypeOf CType(sender, System.Windows.Controls.Button).Tag Is TutorialType Then

            Select Case CType(CType(sender, System.Windows.Controls.Button).Tag, TutorialType)
                Case TutorialType.FirstSteps
                    ReadyTutorials.FirstSteps(True)
                Case TutorialType.Advanced
                    ReadyTutorials.FirstOrder()
                Case TutorialType.LSP
                    ' The LSP tutorial needs at least one entry in Globals.oPosData.Collection.
                    ' Otherwise an information dialog is shown and no tutorial starts.
                    If Globals.oPosData IsNot Nothing AndAlso Globals.oPosData.Collection.Count > 0 Then
                        Dim lspTraining As New ReadyTutorials.SetLSP(DeltaFormsManager.GetOpenWindow(GetType(frmLSPos)))
                        lspTraining.StartTutorial()
                    Else
                        DeltaFormsManager.ShowDialogWindow(My.Resources.Tutorial_SetLSP_Step0, "", DeltaDialogTypeEnum.OK, False, "", MessageTypeEnum.Info)
                    End If
            End Select

        End If

    End Sub


    Private Sub TutorialStateChanged(sender As Tutorial, isEnabled As Boolean)

        ' isEnabled True means a tutorial has started, so the window hides. Hidden keeps its
        ' layout space, unlike Collapsed.
        If Not isEnabled Then
            Me.Visibility = Visibility.Visible
        Else
            Me.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub TutorialsWindow_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Removing the handler stops the global event from keeping a reference to, and calling
        ' into, a closed window.
        RemoveHandler Globals.DeltaEvents.TutorialStateChanged, AddressOf TutorialStateChanged
    End Sub

    Private Sub brdNext_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Each click moves both carousels by one offset unit so their positions stay equal.
        carouselListBox1.ScrollInfo.SetVerticalOffset(carouselListBox1.ScrollInfo.VerticalOffset + 1)
        CarousellBottom.ScrollInfo.SetVerticalOffset(CarousellBottom.ScrollInfo.VerticalOffset + 1)
    End Sub

    Private Sub brdPrev_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        carouselListBox1.ScrollInfo.SetVerticalOffset(carouselListBox1.ScrollInfo.VerticalOffset - 1)
        CarousellBottom.ScrollInfo.SetVerticalOffset(CarousellBottom.ScrollInfo.VerticalOffset - 1)
    End Sub
End Class


''' <summary>
''' Item shown in the carousels. Type identifies which tutorial the item stands for.
''' </summary>
Public Class TutorialCarousel
    Public Property Index As Double
    Public Property Name As String
    Public Property Description As String
    Public Property Type As TutorialType
End Class
