Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Imports Infragistics.Windows.DataPresenter

Module Util1

    Public lngGetReqID_Seed As Long = 0

    Private strErrorLogs As String = "Errors.log"

    Private Assembly As New ApplicationServices.ApplicationBase

    ''' <summary>
    ''' Appends a timestamped entry, the current server and the message to Errors.log in the Logs
    ''' folder under the user's application data path, creating the folder if needed. Once the log
    ''' grows past 256000 bytes it is archived first and a fresh file is started. Returns True after
    ''' a successful write and False when opening or writing the file throws.
    ''' </summary>
    Public Function WriteToErrorLog(ByVal mssg As String) As Boolean

        ' Append flag passed to the StreamWriter. It stays True only when an existing log is under
        ' the size limit; otherwise it is cleared so the writer creates or truncates Errors.log.
        Dim size As Boolean = True
        Dim valid As Boolean
        Dim oStrWriter As IO.StreamWriter
        Dim newFile As String = String.Empty

        Dim directory As String = Globals.UserApplicationDataFolderPath & "\Logs"
        If Not System.IO.Directory.Exists(directory) Then System.IO.Directory.CreateDirectory(directory)

        If IO.File.Exists(directory & "\" & "Errors.log") Then

            Dim archivo As New System.IO.FileInfo(directory & "\" & "Errors.log")

            If archivo.Length > 256000 Then

                ' The archive name is built from day, month, year, hour, minute and second, none
                ' of them zero-padded.
                newFile = String.Format(directory & "\" & "Errors {0}-{1}-{2}  {3}-{4}-{5}.log", System.DateTime.Now.Day, System.DateTime.Now.Month, System.DateTime.Now.Year, System.DateTime.Now.Hour, System.DateTime.Now.Minute, System.DateTime.Now.Second)

                Try

                    IO.File.Copy(directory & "\" & "Errors.log", newFile)

                    IO.File.Delete(directory & "\" & "Errors.log")

                    ' After archiving, if more than three files are in Logs, the one with the
                    ' oldest last-write time is deleted, so each call removes at most one file.
                    If IO.Directory.GetFiles(directory).Length > 3 Then

                        Dim files() As String = IO.Directory.GetFiles(directory)
                        IO.File.Delete(files.OrderBy(Function(f) IO.File.GetLastWriteTime(f)).First())

                    End If

                    size = False

                Catch ex As Exception
                    ' A failed copy or delete still turns append off, so the following write
                    ' truncates Errors.log.
                    size = False
                End Try

            End If

        Else

            size = False

        End If

        Try

            oStrWriter = New IO.StreamWriter(directory & "\" & "Errors.log", size)
            oStrWriter.WriteLine(System.DateTime.Now.ToString)
            oStrWriter.WriteLine(String.Format("Current server: {0}", Globals.strURLServer))
            oStrWriter.WriteLine(mssg)
            oStrWriter.WriteLine("")
            oStrWriter.Close()
            oStrWriter = Nothing

        Catch ex As Exception
            valid = False
            Exit Function
        Finally
            If oStrWriter IsNot Nothing Then
                Try
                    oStrWriter.Close()
                Catch
                End Try
            End If
        End Try

        If (Err.Number <> 0) Then

            valid = False
            Err.Clear()

            Return False

        Else

            Return True

        End If

        Return valid

    End Function

    ''' <summary>
    ''' Intended as a dispatcher callback: setting Continue to False on the DispatcherFrame passed
    ''' in makes a Dispatcher.PushFrame loop running that frame return.
    ''' </summary>
    Public Function ExitFrame(ByVal f As Object) As Object
        CType(f, DispatcherFrame).[Continue] = False

        Return Nothing
    End Function

    ''' <summary>
    ''' Scans every open window of the application and reports whether a watch-quotes window for the
    ''' given feed code already exists.
    ''' </summary>
    Function IsWatchQuoteOpen(ByVal feedCode As String) As Boolean

        For Each w As Windows.Window In Windows.Application.Current.Windows

            Dim wnw As frmWatchQuotesWindow
            wnw = TryCast(w, frmWatchQuotesWindow)

            If wnw IsNot Nothing Then

                If wnw.Instrument.FeedCode = feedCode Then
                    Return True
                End If

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Besides reporting, it activates an add-instruments window it finds, bringing that window
    ''' forward.
    ''' </summary>
    Function IsAddRemoveInstrumentsFormOpen() As Boolean

        For Each w As Windows.Window In Windows.Application.Current.Windows

            If TypeOf w Is frmAddInstruments Then
                w.Activate()
                Return True
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Increments the shared module counter and returns it, converted to a string, as a request id.
    ''' Once the counter passes 8000000000000000000 it restarts at 1.
    ''' </summary>
    Public Function GetReqID() As String

        On Error Resume Next

        lngGetReqID_Seed += 1

        If lngGetReqID_Seed > 8000000000000000000 Then

            lngGetReqID_Seed = 1

        End If

        Return lngGetReqID_Seed

    End Function

    ''' <summary>
    ''' Returns the text of the enum field's DescriptionAttribute, or the constant's name when the
    ''' field has none.
    ''' </summary>
    Public Function EnumDescription(ByVal EnumConstant As [Enum]) As String

        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim aattr() As DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        If aattr.Length > 0 Then
            Return aattr(0).Description
        Else
            Return EnumConstant.ToString()
        End If

    End Function

    ''' <summary>
    ''' Sorts a Collection in place by copying it through a stable OrderBy, clearing it and
    ''' re-adding the items, so existing references to the same instance see the new order.
    ''' Exceptions are logged instead of being raised to the caller.
    ''' </summary>
    <Extension()> _
    Public Sub Sort(Of TSource, TKey)(ByVal source As System.Collections.ObjectModel.Collection(Of TSource), ByVal keySelector As Func(Of TSource, TKey))

        Try
            Dim sorted As List(Of TSource) = source.OrderBy(keySelector).ToList()
            source.Clear()
            For Each sortedItem As Object In sorted
                source.Add(CType(sortedItem, TSource))
            Next
        Catch ex As Exception
            WriteToErrorLog("Sort collection : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reverses myCript. It drops the trailing marker, reads the first two hex digits as the base
    ''' value, then turns each following group of four hex digits into one character. Any runtime
    ''' error, such as a malformed hex digit or an out-of-range character code, returns Nothing.
    ''' </summary>
    Public Function myDeCript(ByVal strExpr As String) As String

        On Error GoTo L0

        If strExpr = "" Then
            myDeCript = ""
            Exit Function
        End If

        strExpr = Mid(strExpr, 1, Len(strExpr) - 1)

        Dim A As Integer

        Dim L As Long

        Dim V() As String

        Dim i As Long

        Dim s As String

        Dim st As Integer

        Dim t As Integer

        st = CInt("&h" & Mid(strExpr, 1, 2))

        ' After the marker is removed the input holds 2 + 4n characters, so this sizes the array
        ' for n characters plus one spare slot that stays empty and adds nothing to the Join
        ' result.
        ReDim V((Len(strExpr) + 1) / 4 - 1)

        L = 0

        For i = 3 To Len(strExpr) Step 4

            A = CInt("&h" & Mid(strExpr, i, 2))

            ' The two hex pairs each carry 33 on top of their part, so adding them and subtracting
            ' 66 recovers the per-character sum. Example: base 28 (40) with pairs 5D (93) and 4F
            ' (79) gives 93+79-66 = 106.
            t = A + CInt("&h" & Mid(strExpr, i + 2, 2)) - 66

            ' Removes the base value and the position term ((i+1)\4) Mod 50, which equals
            ' myCript's L Mod 50. In the example, i = 3 gives 106-40-1 = 65, which is "A".
            t = t - st - ((i + 1) \ 4 Mod 50)

            V(L) = Chr(t)

            L = L + 1

        Next

        s = True

        myDeCript = Join(V, "")

        Exit Function

L0:

        If (Err.Number <> 0) Then

            Err.Clear()

            myDeCript = Nothing

        Else

            myDeCript = s

        End If

    End Function

    ''' <summary>
    ''' Encodes a string as hex text. A random base w between 23 and 105 is written as two hex
    ''' digits. Each character's sum st = w + (position Mod 50) + code is then split into a random
    ''' part f and st - f, and each part plus 33 is written as two hex digits. Because of Rnd, the
    ''' same input gives different output on each call.
    ''' </summary>
    Public Function myCript(ByVal strExpr As String) As String

        On Error GoTo L0

        Dim V() As String

        Dim i As Integer

        Dim L As Long

        Dim j As Long

        Dim s As String

        Dim f As Integer

        Dim st As Integer

        Dim w As Integer

        Dim t As String

        Dim n As Long

        n = Len(strExpr)

        Randomize()

        ReDim V(4 * n + 2)

        ' Placeholder in slot 0 so the hex digits start at index 1. Mid(t, 2) removes it, and a
        ' trailing "1" is appended, which myDeCript strips.
        V(0) = "A"

        w = Int((83 * Rnd() + 23))

        t = setLeadSymbol(Hex(w), "0", 2)

        V(1) = StringLeft(t, 1)

        V(2) = Mid(t, 2, 1)

        j = 3

        For L = 1 To n

            Dim x As String

            Dim r As Integer

            i = Asc(Mid(strExpr, L, 1))

            st = w + (L Mod 50) + i

            r = 15

            ' f is about half of st plus a random 1 to 16. Example: w = 40 and "A" (65) at
            ' position 1 give st = 106; if f = 60, the pairs are 5D (93) and 4F (79), and the
            ' output is "285D4F1".
            f = CInt(st \ 2 + (r * Rnd() + 1))

            x = Hex(33 + f)

            If 33 + f < 16 Then x = "0" & x

            V(j) = StringLeft(x, 1)

            V(j + 1) = Mid(x, 2, 1)

            x = Hex(33 + st - f)

            If 33 + st - f < 16 Then x = "0" & x

            V(j + 2) = StringLeft(x, 1)

            V(j + 3) = Mid(x, 2, 1)

            j = j + 4

        Next

        t = Join(V, "")

        myCript = CStr(Mid(t, 2)) & "1"

        Exit Function

L0:

        If (Err.Number <> 0) Then

            Err.Clear()

            myCript = Nothing

        Else

            myCript = s

        End If

    End Function


    ''' <summary>
    ''' Returns at most the first length characters of str; a shorter string is returned whole.
    ''' </summary>
    Public Function StringLeft(ByVal str As String, ByVal length As Integer)

        Return str.Substring(0, Math.Min(str.Length, length))

    End Function

    ''' <summary>
    ''' Left-pads s with smbl up to fillen characters, so ("A", "0", 2) gives "0A". Strings already
    ''' at least fillen long are returned unchanged.
    ''' </summary>
    Public Function setLeadSymbol(ByVal s As String, ByVal smbl As String, ByVal fillen As Integer) As String

        On Error Resume Next

        Dim tmp As String

        If Len(s) < fillen Then

            tmp = Space(fillen - Len(s))

            tmp = Replace(tmp, " ", smbl)

            setLeadSymbol = tmp & s

            Exit Function

        End If

        setLeadSymbol = s

    End Function

    ''' <summary>
    ''' Maps a numeric cancellation reason code to a localized message; several messages are
    ''' formatted with the company display name. Unlisted codes fall through to the generic
    ''' cancellation message.
    ''' </summary>
    Public Function CancelationReasons(ByVal reasonID As Long) As String

        Select Case reasonID

            Case 0, 20002 : Return My.Resources.OrderCancelledByClient
            Case 1, 101, 124 : Return My.Resources.NotEnoughMargin
            Case 119 : Return String.Format(My.Resources.MarketMooved, Globals.Company.DisplayName)


            Case 2, 3, 102, 103, 104, 120, 121, 131, 141, 152, 145, 221, 223, 224, 241, 231, 232, 233, 234, 235, 5224, 5231 : Return My.Resources.IncorrectData
            Case 105, 106, 107, 104, 108, 111, 113, 114, 116, 117, 118, 139, 222, 20005, 20001, 20004, 20003 : Return String.Format(My.Resources.InstrumentNotTraded, Globals.Company.DisplayName)
            Case 122, 123, 430 : Return My.Resources.PositionClosed
            Case Else : Return String.Format(My.Resources.CancelledByQuarara, Globals.Company.DisplayName)

        End Select

    End Function

    ''' <summary>
    ''' Capitalizes only the first character, so "eur" becomes "Eur"; null or empty input gives an
    ''' empty string.
    ''' </summary>
    Public Function UppercaseFirstChar(ByVal s As String) As String

        If String.IsNullOrEmpty(s) Then Return String.Empty

        Return Char.ToUpper(s.Chars(0)) & s.Substring(1)

    End Function

    ''' <summary>
    ''' For shares, indices and futures, compares the percentage difference relative to price2 with
    ''' the user's threshold: 102 against 100 is 2%. For forex kinds, compares the absolute
    ''' difference with ChangeForex times spread. A zero price, another kind or an exception returns
    ''' the default, False.
    ''' </summary>
    Public Function IsBigChange(ByVal price1 As Double, ByVal price2 As Double, ByVal kind As InstrumentKind, Optional ByVal spread As Double = 1I) As Boolean

        Try

            If price1 = 0 Or price2 = 0 Then

                Exit Function

            End If

            Select Case kind

                Case InstrumentKind.Shares : Return (Math.Abs(price1 - price2) / price2 * 100) > Globals.UserSettings.MarketMoveSettings.ChangeShares
                Case InstrumentKind.Indices : Return (Math.Abs(price1 - price2) / price2 * 100) > Globals.UserSettings.MarketMoveSettings.ChangeIndices
                Case InstrumentKind.Futures : Return (Math.Abs(price1 - price2) / price2 * 100) > Globals.UserSettings.MarketMoveSettings.ChangeFutures

                Case InstrumentKind.Majors, InstrumentKind.Crosses, InstrumentKind.Metals : Return Math.Abs(price1 - price2) > Globals.UserSettings.MarketMoveSettings.ChangeForex * spread

            End Select

        Catch ex As Exception
            WriteToErrorLog("IsBigChange error " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' A sell limit must be at least two original spreads above the bid, and a buy limit at least
    ''' two spreads below the ask. Example: a sell with bid 1.2000 and spread 0.0002 needs a price
    ''' of at least 1.2004.
    ''' </summary>
    Public Function CheckLimitPrice(ByVal side As BuySell, ByVal price As Double, ByVal bid As Double, ByVal ask As Double, ByVal originalSpread As Double) As Boolean

        Dim brokerOffers As Double = 2
        If side = BuySell.Sell Then

            If price < (bid + (brokerOffers * originalSpread)) Then
                Return False
            End If

        Else

            If price > (ask - (brokerOffers * originalSpread)) Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' A sell stop must be at least two original spreads below the bid, and a buy stop at least two
    ''' spreads above the ask. Example: a buy with ask 1.2002 and spread 0.0002 needs a price of at
    ''' least 1.2006.
    ''' </summary>
    Public Function CheckStopPrice(ByVal side As BuySell, ByVal price As Double, ByVal bid As Double, ByVal ask As Double, ByVal originalSpread As Double) As Boolean

        Dim brokerOffers As Double = 2
        If side = BuySell.Sell Then

            If price > (bid - (brokerOffers * originalSpread)) Then
                Return False
            End If

        Else

            If price < (ask + (brokerOffers * originalSpread)) Then
                Return False
            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Post-increment on the caller's variable: with i = 5 it returns 5 and leaves i at 6.
    ''' </summary>
    Public Function IPlusPlus(ByRef i As Integer) As Integer

        i = i + 1
        Return i - 1

    End Function
    ''' <summary>
    ''' Pre-increment on the caller's variable: with i = 5 it returns 6 and leaves i at 6.
    ''' </summary>
    Public Function PlusPlusI(ByRef i As Integer) As Integer
        i = i + 1
        Return i
    End Function


End Module
