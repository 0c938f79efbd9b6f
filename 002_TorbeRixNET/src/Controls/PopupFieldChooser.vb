' A toggle button that builds a column chooser when its template applies. It reads the FieldLayout
' from its parent's DataContext and adds a checkbox and label row per field into
' PART_ChooserItems. Each checkbox is bound two-way to its field's Visibility through a converter,
' so ticking it shows or hides the column. A click on PART_ChooserButtonOK unchecks the toggle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Imports Infragistics.Windows.DataPresenter

Namespace Controls
    <TemplatePart(Name:="PART_ChooserItems", Type:=GetType(StackPanel))> _
    <TemplatePart(Name:="PART_ChooserButtonOK", Type:=GetType(Button))> _
    Public Class PopupFieldChooser
        Inherits System.Windows.Controls.Primitives.ToggleButton

        Public Sub New()
            MyBase.New()

            ' Handles ClickEvent bubbling up from inside the template. The toggle's own click has
            ' a ToggleButton as its source, which is not a Button, so OnButtonClick ignores it.
            Me.AddHandler(ButtonBase.ClickEvent, _
                New System.Windows.RoutedEventHandler(AddressOf OnButtonClick))
        End Sub

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()

            ' find the data presenter
            Dim element As FrameworkElement = TryCast(Me.Parent, FrameworkElement)

            If Not element Is Nothing Then

                Dim layout As FieldLayout = TryCast(element.DataContext, FieldLayout)
                If Not layout Is Nothing Then
                    Dim itemsPanel As StackPanel = CType(Me.Template.FindName("PART_ChooserItems", Me), StackPanel)


                    If Not itemsPanel Is Nothing Then
                        For Each fieldItem As Field In layout.Fields
                            Dim dPanel = New DockPanel()

                            Dim chBox = New CheckBox() With {.VerticalAlignment = VerticalAlignment.Center}
                            Dim lbl = New Label() With {.Content = fieldItem.Label, .VerticalAlignment = VerticalAlignment.Center}

                            Dim b As New Binding With {.Source = fieldItem,
                                                       .Path = New PropertyPath("Visibility"),
                                                       .Mode = BindingMode.TwoWay}
                            b.Converter = New Converters.VisibilityToBoolean


                            ' A field that may never be hidden keeps its bound checkbox, which
                            ' still shows its state but is disabled.
                            If fieldItem.Settings.AllowHiding = Infragistics.Windows.DataPresenter.AllowFieldHiding.Never Then
                                chBox.IsEnabled = False
                            End If

                            chBox.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, b)

                            dPanel.Children.Add(chBox)
                            dPanel.Children.Add(lbl)
                            itemsPanel.Children.Add(dPanel)
                        Next fieldItem
                    End If
                End If
            End If
        End Sub

        Private Sub OnButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim b As Button = TryCast(e.OriginalSource, Button)

            If b IsNot Nothing Then
                ' Only the OK part resets IsChecked. Other buttons in the template pass through
                ' without effect.
                If b.Name = "PART_ChooserButtonOK" Then
                    Me.IsChecked = False
                End If
            End If
        End Sub
    End Class
End Namespace
