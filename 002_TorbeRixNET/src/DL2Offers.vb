Imports System.Collections.ObjectModel
Imports TorbeRix.NET.clsDOMDepth
Imports DeltaTickHDObj

Public Class clsPendingResponce
    Public strResp As String = "" 'будущий ответ
    Public intParserCode As Integer = 0 'код команды
End Class

Public Class clsL2Offer 'Order
    Public strOrdID As String = ""
    Public strOrdDate As String = ""
    Public lngOrdCount As Long = 0
    Public dblOrdPrice As Double = 0
    Public intTop10Indx As Integer = 0 'индекс в списке из 10 лучших ордеров
    Public lngOrdAccsID As Long = 0
    Public lngOrdSTP As Long = 0

End Class

''' <summary>
''' Both sides of one instrument's book live here, with buy and sell lists kept separately.
''' </summary>
Public Class clsL2Offers

    Public strOrdInstrID As String = ""
    Public strInstrDispCode As String = ""          'StockCode (Ticker)
    Public intInstKind As Integer = 0               '1- futures 2- stock
    Public lngDSCountB As Long = 0
    Public lngDSCountS As Long = 0
    Public dblDSSpread As Double = 0
    ''' <summary>
    ''' Typed Long, so a fractional volume assigned here is rounded to a whole number.
    ''' </summary>
    Public dblDSBigBid As Long = 0 'максимальный объем покупки
    Public dblDSBigAsk As Double = 0 'максимальный объем продажи
    Public flgIsChange_S As Integer = 0 'было ли изменение в учасникак рынка 
    Public flgIsChange_B As Integer = 0 'было ли изменение в учасникак рынка 
    Public flgChngMarketPrice As Integer = 0
    Public dblOldPrice_S As Double = 0D
    Public dblOldPrice_B As Double = 0D
    Public lngMaxCnt_S As Long = 0 'макс объем
    Public lngMaxCnt_B As Long = 0 'макс объем

    Public InitOfferCnt_S As Long = 0 'изначальный объем в стакане
    Public InitOfferCnt_B As Long = 0 'изначальный объем в стакане

    Public flgForsedInitialization_B As Integer = 0 'были ли обнуления
    Public flgForsedInitialization_S As Integer = 0 'были ли обнуления

    Public collL2_BuyOffers As ObservableCollection(Of clsL2Offer) = New ObservableCollection(Of clsL2Offer)

    Public collL2_SellOffers As ObservableCollection(Of clsL2Offer) = New ObservableCollection(Of clsL2Offer)

    ''' <summary>
    ''' Returns the first offer in collection order whose strOrdID equals strKey, or Nothing
    ''' when none matches; the collection itself is left unchanged.
    ''' </summary>
    Public Function GetOfferItem(ByRef collAny As ObservableCollection(Of clsL2Offer), ByVal strKey As String) As clsL2Offer
        Dim query =
                From offer In collAny
                Where offer.strOrdID = strKey
                Select offer
        ' The query runs here and copies every match into a new collection, so the whole list
        ' is scanned even after the first hit.
        Dim res As ObservableCollection(Of clsL2Offer) = New ObservableCollection(Of clsL2Offer)(query)
        If res.Count = 0 Then Return Nothing
        Return res.Item(0)
    End Function
End Class
