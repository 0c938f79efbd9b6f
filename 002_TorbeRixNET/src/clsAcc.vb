''' <summary>
''' Holds one account: key, currency, name, type codes, total, debit and credit. The name, currency
''' and total properties wrap public fields, so writes through either path stay in step. GetAccSaldo
''' multiplies the total by the value calc.GetFMMrktPrx returns for this account's oFM, and reports
''' errors through a ByRef parameter.
''' </summary>
Public Class clsAcc
    Public strAccKey As String = ""
    Public strCurrID_loc As String = ""
    Public dblTotal_loc As Double = 0
    Public strName_loc As String = ""
    Public intAccType As Integer = 0
    Public intTypeIK As Integer = 0

    Public strAccTS As String = ""

    ''' <summary>
    ''' Each account gets its own clsFullMatch instance, which GetAccSaldo passes to
    ''' calc.GetFMMrktPrx.
    ''' </summary>
    Public oFM As New Classes.clsFullMatch
    Public intHasChnged As Integer = 0

    Public Property strName() As String
        Get
            Return strName_loc
        End Get
        Set(ByVal value As String)
            strName_loc = value
        End Set
    End Property

    Public Property strCurrID() As String
        Get
            Return strCurrID_loc
        End Get
        Set(ByVal value As String)
            strCurrID_loc = value
        End Set
    End Property

    Public Property dblTotal() As Double
        Get
            Return dblTotal_loc
        End Get
        Set(ByVal value As Double)
            dblTotal_loc = value
        End Set
    End Property


#Region "Обекти наследени от Acc"
    Private dblDebit_loc As Double

    Public Property dblDebit() As Double
        Get
            Return dblDebit_loc
        End Get
        Set(ByVal value As Double)
            dblDebit_loc = value
        End Set
    End Property

    Private dblCredit_loc As Double

    Public Property dblCredit() As Double
        Get
            Return dblCredit_loc
        End Get
        Set(ByVal value As Double)
            dblCredit_loc = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Always 0; no field backs it.
    ''' </summary>
    Public ReadOnly Property Vnoski() As Double
        Get
            Return 0
        End Get
    End Property

    Public Function GetAccSaldo(ByRef Error_loc As DTError) As Double
        Dim dblSaldo As Double
        ' The error is reset first, then passed ByRef into calc.GetFMMrktPrx, which may overwrite
        ' it, so callers must inspect Error_loc after the call rather than trust the result alone.
        Error_loc = DTError.NoError
        ' Example: dblTotal 2.5 and a returned price of 1.2 give a balance of 3.0; a total of 0
        ' always gives 0.
        dblSaldo = dblTotal * calc.GetFMMrktPrx(Me.oFM, "BS", Error_loc)
        GetAccSaldo = dblSaldo
    End Function

End Class
