''' <summary>
''' Logs the client in to the trading server, Globals.oLoginData, and sets what the rest of the
''' program reads after login: the server URLs, the cookie container, oClnPrms and the data
''' holders.
''' </summary>
Public Class clsLoginData
    ''' <summary>
    ''' Index of the server tried: 0 the default, 1 the alternative server of the account type.
    ''' </summary>
    Public Property intServer As Integer
    Public Property TryingToLogin As Boolean
    ''' <summary>
    ''' The server's error reply of the last failed login, e.g. "!ERROR!ERRUSR".
    ''' </summary>
    Public Property errLogin As String = ""
    Public Property MarketMoveInterval As Double
    Public Property MarketMoveSpread As Double

    Public Function Login(ByVal userName As String, ByVal password As String, ByVal accType As AccountType,
                          ByVal viewAccountParam As String, ByVal loginType As LoginTypesEnum) As DTError
        ' SKELETON: issue 4
        Return DTError.ServerError
    End Function

    ''' <summary>
    ''' Logs in again with the last credentials, after the session was lost (isSessionLost) or the
    ''' server did not answer.
    ''' </summary>
    Public Function ReLogin(ByVal isSessionLost As Boolean) As DTError
        ' SKELETON: issue 4
        Return DTError.ServerError
    End Function
End Class
