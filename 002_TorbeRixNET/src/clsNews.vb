''' <summary>
''' One news story. NewsContent stays empty until clsNewsData.GetNewsContent fills it.
''' </summary>
Public Class clsNews
    Inherits NotifyPropertyChangedBase

    Private _NewsID As Long
    ''' <summary>
    ''' Each setter stores the value and then raises PropertyChanged under the property's literal
    ''' name. Renaming a property without its string leaves bound views stale.
    ''' </summary>
    Public Property NewsID As Long
        Get
            Return _NewsID
        End Get
        Set(ByVal value As Long)
            _NewsID = value
            OnPropertyChanged("NewsID")
        End Set
    End Property

    Private _NewsDate As Date
    Public Property NewsDate As Date
        Get
            Return _NewsDate
        End Get
        Set(ByVal value As Date)
            _NewsDate = value
            OnPropertyChanged("NewsDate")
        End Set
    End Property

    ''' <summary>
    ''' This starts as String.Empty rather than Nothing, so bound text is blank, not null, before a
    ''' value arrives.
    ''' </summary>
    Private _Title As String = String.Empty
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
            OnPropertyChanged("Title")
        End Set
    End Property

    Private _NewsContent As String = String.Empty
    Public Property NewsContent As String
        Get
            Return _NewsContent
        End Get
        Set(ByVal value As String)
            ' Raising the change here lets a reader already showing the story pick up the text as
            ' soon as it is filled.
            _NewsContent = value
            OnPropertyChanged("NewsContent")
        End Set
    End Property
End Class
