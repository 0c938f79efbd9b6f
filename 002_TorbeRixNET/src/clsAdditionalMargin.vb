' Stores additional-margin tiers, each with a group ID, a quantity threshold and a margin add-on,
' in a collection that GetMargAdd searches and GetNewsItem looks up by group.
Imports System.Collections.ObjectModel
Imports System
Imports Microsoft.VisualBasic
Imports System.Web


Public Class clsAdditionalMargin
    Public GrpID As Integer
    Public Qty As Double
    Public MarginAdd As Double
    Public ClnMarginADDColletction As New ObservableCollectionEx(Of clsAdditionalMargin)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Passes the absolute sum to CurrConvert with "EUR", or "GBP" under spread betting. It then
    ''' scans the group's tiers from the largest Qty down and returns the add-on of the first tier
    ''' whose Qty is strictly below the result. With tiers of 10000 and 50000, a result of 30000
    ''' picks the 10000 tier. A result of exactly 10000 matches none and returns 0, as do a
    ''' non-positive result and any exception.
    ''' </summary>
    Public Function GetMargAdd(ByVal dblSum As Double, ByVal strInstrCurrencyID As String, ByVal GrpID As Integer) As Double
        Dim MargatAdd As Double
        Dim dblSumAccount As Double
        Dim intError As DTError = DTError.NoError
        Try
            MargatAdd = 0
            If Not Globals.Company.SpreadBetting Then
                dblSumAccount = CurrConvert(strInstrCurrencyID, Math.Abs(dblSum), "EUR", "BS", intError)
            Else
                dblSumAccount = CurrConvert(strInstrCurrencyID, Math.Abs(dblSum), "GBP", "BS", intError)
            End If

            If dblSumAccount <= 0 Then
                Return 0
            End If

            Dim rez = From marginGroup In ClnMarginADDColletction
                      Where (marginGroup.GrpID = GrpID)
                      Order By marginGroup.Qty Descending
                      Select marginGroup

            For Each mAddItem As clsAdditionalMargin In rez
                If mAddItem.Qty < dblSumAccount Then
                    MargatAdd = mAddItem.MarginAdd
                    Exit For
                End If
            Next

            Return MargatAdd


        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetNewsItem(ByVal grpID As Long) As clsAdditionalMargin

        Dim query = From amarg In ClnMarginADDColletction
    Where amarg.GrpID = grpID

        Dim result = New ObservableCollection(Of clsAdditionalMargin)(query)

        If result.Count = 0 Then
            Return Nothing
        End If

        Return result(0)
    End Function



End Class
