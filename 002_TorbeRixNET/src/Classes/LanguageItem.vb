' Holds a display entry that pairs a name, an icon path and a culture, and tells bound listeners
' when the name or icon path changes. A separate StringWriter subclass reports UTF-8 as its
' encoding.
Imports System.ComponentModel

Namespace Classes
	Public Class LanguageItem
		Implements INotifyPropertyChanged
        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Private _iconPath As String
        Public Property IconPath As String
            Get
                Return _iconPath
            End Get
            Set(value As String)
                _iconPath = value
                OnPropertyChanged("IconPath")
            End Set
        End Property

        ''' <summary>
        ''' Culture is set without raising PropertyChanged, so bindings to it do not refresh after a
        ''' change.
        ''' </summary>
        Private _Culture As Globalization.CultureInfo
        Public Property Culture As Globalization.CultureInfo
            Get
                Return _Culture
            End Get
            Set(value As Globalization.CultureInfo)
                _Culture = value
            End Set
        End Property

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises PropertyChanged for the given property name. An exception from any handler is
        ''' caught and discarded, so the setter that called this still completes.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal name As String)
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Catch ex As Exception

            End Try
        End Sub
    End Class
End Namespace

Namespace Classes
    Public Class Utf8StringWriter
        Inherits System.IO.StringWriter
        ''' <summary>
        ''' Writers that read this property, such as an XmlWriter built on this writer, declare
        ''' UTF-8 instead of the base StringWriter's UTF-16.
        ''' </summary>
        Public Overrides ReadOnly Property Encoding As System.Text.Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
End Namespace
