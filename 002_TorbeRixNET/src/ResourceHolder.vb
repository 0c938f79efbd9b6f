' Wraps one named skin brush so it can be bound and edited. Setting Color or Gradient stores the
' value, writes a brush into SkinManager.currentSkin under ResourceKey, and raises
' PropertyChanged. ResourceKey must be assigned before either setter runs, since both use it as
' the index. ResourceType and ResourceCategory derive a grouping purely from lowercase substrings
' of the key, so they always follow the current key and keep no state of their own.
Imports System.ComponentModel

Public Class ResourceHolder
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Key into SkinManager.currentSkin, and the only input to the type and category
    ''' classification.
    ''' </summary>
    Private _ResourceKey As String
    Public Property ResourceKey() As String
        Get
            Return _ResourceKey
        End Get
        Set(ByVal value As String)
            _ResourceKey = value
        End Set
    End Property
    Private _color As Windows.Media.Color
    Public Property Color() As Windows.Media.Color
        Get
            Return _color
        End Get
        Set(ByVal value As Windows.Media.Color)
            _color = value
            ' A new SolidColorBrush is built on each set, so it replaces whatever brush, including
            ' a gradient, was stored under this key before.
            SkinManager.currentSkin(ResourceKey) = New Windows.Media.SolidColorBrush() With {.Color = value}

            OnPropertyChanged("Color")
        End Set
    End Property

    Private _gradient As Windows.Media.LinearGradientBrush
    Public Property Gradient() As Windows.Media.LinearGradientBrush
        Get
            Return _gradient
        End Get
        Set(ByVal value As Windows.Media.LinearGradientBrush)
            _gradient = value
            ' Stores the given brush object itself under the key, so the skin entry and this
            ' holder refer to the same instance.
            SkinManager.currentSkin(ResourceKey) = _gradient
            OnPropertyChanged("Gradient")
        End Set
    End Property

    Public ReadOnly Property ResourceType() As ResourceHolderType
        Get
            ' Checks run in order and the first match wins, so a key containing both "background"
            ' and "border" counts as Background. A Nothing key throws here.
            If ResourceKey.ToLower.Contains("background") Then
                Return ResourceHolderType.Background
            ElseIf ResourceKey.ToLower.Contains("border") Then
                Return ResourceHolderType.BorderBrush
            ElseIf ResourceKey.ToLower.Contains("foreground") Then
                Return ResourceHolderType.Foreground
            Else
                Return ResourceHolderType.Other
            End If
        End Get
    End Property

    Public ReadOnly Property ResourceCategory As ResourceHolderCategory
        Get
            ' Order matters because later tests are substrings of earlier keys. For example,
            ' "MainMenuBackground" matches MainMenu before the general "menu" test, and
            ' "QuotePriceBorder" becomes Quote before PriceBox. Keys that match nothing fall
            ' through to Z.
            If ResourceKey.ToLower.Contains("mainmenu") Then
                Return ResourceHolderCategory.MainMenu
            ElseIf ResourceKey.ToLower.Contains("condorder")
                Return ResourceHolderCategory.ConditionalOrders
            ElseIf ResourceKey.ToLower.Contains("infopanel")
                Return ResourceHolderCategory.InfoPanel
            ElseIf ResourceKey.ToLower.Contains("labelpresenter")
                Return ResourceHolderCategory.LabelPresenter
            ElseIf ResourceKey.ToLower.Contains("myaccounts")
                Return ResourceHolderCategory.MyAccounts
            ElseIf ResourceKey.ToLower.Contains("neworder")
                Return ResourceHolderCategory.NewOrder
            ElseIf ResourceKey.ToLower.Contains("scrollbar")
                Return ResourceHolderCategory.ScrollBar
            ElseIf ResourceKey.ToLower.Contains("tabgrouppane") Or ResourceKey.ToLower.Contains("panetabitem") Or ResourceKey.ToLower.Contains("contentpane") 
                Return ResourceHolderCategory.Docking
            ElseIf ResourceKey.ToLower.Contains("quote")
                Return ResourceHolderCategory.Quote
            ElseIf ResourceKey.ToLower.Contains("price")
                Return ResourceHolderCategory.PriceBox
            ElseIf ResourceKey.ToLower.Contains("window")
                Return ResourceHolderCategory.Window
            ElseIf ResourceKey.ToLower.Contains("menu")
                Return ResourceHolderCategory.Menu
            ElseIf ResourceKey.ToLower.Contains("input")
                Return ResourceHolderCategory.Input
            ElseIf ResourceKey.ToLower.Contains("button")
                Return ResourceHolderCategory.Button
            ElseIf ResourceKey.ToLower.Contains("combobox")
                Return ResourceHolderCategory.ComboBox
            ElseIf ResourceKey.ToLower.Contains("checkbox")
                Return ResourceHolderCategory.CheckBox
            ElseIf ResourceKey.ToLower.Contains("grid")
                Return ResourceHolderCategory.Grid
            ElseIf ResourceKey.ToLower.Contains("tutorial")
                Return ResourceHolderCategory.Tutorial
            ElseIf ResourceKey.ToLower.Contains("upcomingevent")
                Return ResourceHolderCategory.UpcomingEvent
            Else
                Return ResourceHolderCategory.Z
            End If
        End Get
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event for the given property name. Exceptions thrown by handlers are caught here
    ''' and never reach the setter that called it.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try
    End Sub
End Class
