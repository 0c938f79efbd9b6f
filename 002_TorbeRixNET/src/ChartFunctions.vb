' Wires the chart window's toolbar and menu commands to the chart host held in odf and to the
' shared MenuItemsState. LoadDrawingToolBar builds one toggle button per drawing tool, and every
' one of them routes to drawingTool_Click. File commands first get a path from openFileName or
' saveFileName and then hand it to odf. Toolbar buttons and menu items that share a purpose make
' the same calls. Chart settings are written to MenuItemsState, and the scale and area changes are
' also pushed straight to odf.Designer. UpdateChartBidAskData switches between bid and ask data,
' and its route depends on whether the chart is a tick chart and on the instrument kind.
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports ValraNor.Finance
Imports ValraNor.Finance.Win
Imports ValraNor.Finance.Objects

Partial Public Class ChartWindow
    Inherits System.Windows.Controls.UserControl

#Region "Rules"


#End Region

#Region "Main"

    ''' <summary>
    ''' Builds the drawing toolbar: one arrow button first, then one button per entry of the tool
    ''' list, in list order. Each call adds a new set of buttons to WrapPanel_toolBar, so it should
    ''' run once per window.
    ''' </summary>
    Private Sub LoadDrawingToolBar()
        ' Create buttons for drawing tools
        '   This code is needed only once after load the application
        Dim iIdx As Integer
        ' Each ObjectInit holds a display name, the object type to create, an init name, a group
        ' name and an icon key. Some entries pass DBNull.Value.ToString in place of an init name.
        ' A trailing number appears on some entries and rises by 100, from 100 up to 1000.
        Dim mi = New ObservableCollection(Of ObjectInit)
        mi.Add(New ObjectInit("Vertical line", GetType(SingleLineObject), "Vertical", "Line", "VLine"))
        mi.Add(New ObjectInit("Horizontal line", GetType(SingleLineObject), "Horizontal", "Line", "HLine"))
        mi.Add(New ObjectInit("Segment", GetType(LineObject), DBNull.Value.ToString, "Line", "Segment", 100))
        mi.Add(New ObjectInit("Open end segment", GetType(LineObject), "InitOpenEnd", "Line", "Line1"))
        mi.Add(New ObjectInit("Line", GetType(LineObject), "InitOpen2", "Line", "Line2"))
        mi.Add(New ObjectInit("Arrow Line", GetType(LineObject), "InitArrowCap", "Line", "ArrowLine"))
        mi.Add(New ObjectInit("3 Segments Line", GetType(LineObject), "InitLine3", "Line", "Line3"))
        mi.Add(New ObjectInit("5 Segments Line", GetType(LineObject), "InitLine5", "Line", "Line5"))
        mi.Add(New ObjectInit("8 Segments Line", GetType(LineObject), "InitLine8", "Line", "Line8"))
        mi.Add(New ObjectInit("4 Segments Line", GetType(LineObject), "InitLine4", "Line", "Line4"))
        mi.Add(New ObjectInit("Linear Regression", GetType(LinearRegressionObject), "InitSingle", "LinearReg", "LRSingle", 200))
        mi.Add(New ObjectInit("Channel Linear Regression", GetType(LinearRegressionObject), "InitChannel", "LinearReg", "LRChannel"))
        mi.Add(New ObjectInit("Open Channel Linear Regression", GetType(LinearRegressionObject), "InitOpenChannel", "LinearReg", "LROChannel"))
        mi.Add(New ObjectInit("Asyn Channel Linear Regression", GetType(LinearRegressionObject), "InitAsynChannel", "LinearReg", "LRAChannel"))
        mi.Add(New ObjectInit("Std Channel", GetType(LinearRegressionObject), "InitStdChannel", "LinearReg", "LRSTD"))
        mi.Add(New ObjectInit("Std Error Channel", GetType(LinearRegressionObject), "InitStdErrorChannel", "LinearReg", "LRError"))
        mi.Add(New ObjectInit("Up Trend Channel", GetType(LinearRegressionObject), "InitUpTrend", "LinearReg", "LRUp"))
        mi.Add(New ObjectInit("Down Trend Channel", GetType(LinearRegressionObject), "InitDownTrend", "LinearReg", "LRDown"))
        mi.Add(New ObjectInit("Up/Down Trend Channel", GetType(LinearRegressionObject), "InitUpDownTrend", "LinearReg", "LRUpDown"))
        mi.Add(New ObjectInit("Price Line", GetType(PriceLineObject), DBNull.Value.ToString, "LineGroup", "PriceLine"))
        mi.Add(New ObjectInit("Fibonacci Line", GetType(FibonacciLineObject), "InitFibonacci", "LineGroup", "FibLine", 300))
        mi.Add(New ObjectInit("Percentage Line", GetType(FibonacciLineObject), "InitPercent", "LineGroup", "PercentLine"))
        mi.Add(New ObjectInit("Fibonacci Line A", GetType(FibonacciLineObject), "InitFibonacciA", "LineGroup", "FibLineA"))
        mi.Add(New ObjectInit("Percentage Line A", GetType(FibonacciLineObject), "InitPercentA", "LineGroup", "PercentLineA"))
        mi.Add(New ObjectInit("Speed line", GetType(FanObject), "Equal3", "Fan", "Fan3", 400))
        mi.Add(New ObjectInit("Speed line 4", GetType(FanObject), "Equal4", "Fan", "Fan4"))
        mi.Add(New ObjectInit("Fibonacci fan", GetType(FanObject), "Fibonacci", "Fan", "FanFib"))
        mi.Add(New ObjectInit("CycleCounterObject", GetType(CycleCounterObject), DBNull.Value.ToString, "Cycle", "CycleC"))
        mi.Add(New ObjectInit("Equal cycle line", GetType(CycleObject), "Equal", "Cycle", "CycleE", 500))
        mi.Add(New ObjectInit("Fabonacci cycle line", GetType(CycleObject), "FabonacciCycle", "Cycle", "CycleF"))
        mi.Add(New ObjectInit("Sqr cycle line", GetType(CycleObject), "Sqr", "Cycle", "CycleSqr"))
        mi.Add(New ObjectInit("Symmetry line", GetType(CycleObject), "Symmetry", "Cycle", "CycleSym"))
        mi.Add(New ObjectInit("Equal Channel", GetType(ChannelObject), "Equal", "Channel", "ChannelE", 600))
        mi.Add(New ObjectInit("Fibonacci Channel", GetType(ChannelObject), "Fibonacci", "Channel", "ChannelF"))
        mi.Add(New ObjectInit("Channels", GetType(ChannelObject), "Multi", "Channel", "ChannelM"))
        mi.Add(New ObjectInit("Grid", GetType(GridObject), DBNull.Value.ToString, "Channel", "ChannelGrid"))
        mi.Add(New ObjectInit("Cross Channel", GetType(CrossObject), DBNull.Value.ToString, "Channel", "ChannelCross"))
        mi.Add(New ObjectInit("Rectangle", GetType(RectangleObject), "Empty", "Shape", "Rect", 700))
        mi.Add(New ObjectInit("Price Rectangle", GetType(RectangleObject), "SnapPrice", "Shape", "RectPrice"))
        mi.Add(New ObjectInit("Band Rectangle", GetType(RectangleObject), "SnapBand", "Shape", "RectBand"))
        mi.Add(New ObjectInit("Round Rectangle", GetType(RectangleObject), "Round20", "Shape", "RectRound"))
        mi.Add(New ObjectInit("Triangle", GetType(TriangleObject), "Triangle", "Shape", "Traingle"))
        mi.Add(New ObjectInit("ParralleloGram", GetType(TriangleObject), "ParralleloGram", "Shape", "ParralleloGram"))
        mi.Add(New ObjectInit("Triangle", GetType(TriangleObject), "TriangleF", "Shape", "TraingleF"))
        mi.Add(New ObjectInit("ParralleloGram", GetType(TriangleObject), "ParralleloGramF", "Shape", "ParralleloGramF"))
        mi.Add(New ObjectInit("Label", GetType(LabelObject), "InitLabel", "Text", "TextL", 800))
        mi.Add(New ObjectInit("Price Label", GetType(LabelObject), "InitPriceLabel", "Text", "TextLP"))
        mi.Add(New ObjectInit("Price Date Label", GetType(LabelObject), "InitPriceDateLabel", "Text", "TextLPD"))
        mi.Add(New ObjectInit("Transparent Text", GetType(LabelObject), "InitTransparentText", "Text", "Text"))
        mi.Add(New ObjectInit("Fixed Image", GetType(ImageObject), "FixedImage", "Image", "ImgFix", 900))
        mi.Add(New ObjectInit("Resizable Image", GetType(ImageObject), "ResizableImage", "Image", "ImgResize"))
        mi.Add(New ObjectInit("Rotate Image", GetType(ImageObject), "RotateImage", "Image", "ImgRotate"))
        mi.Add(New ObjectInit("Sin Object", GetType(SinObject), DBNull.Value.ToString, "Circle", "Sin"))
        mi.Add(New ObjectInit("Fibonacci Circle", GetType(FibonacciCircleObject), DBNull.Value.ToString, "Circle", "CircleFib"))
        mi.Add(New ObjectInit("Multi Arc", GetType(MultiArcObject), DBNull.Value.ToString, "Circle", "CircleM"))
        mi.Add(New ObjectInit("Circle", GetType(CircleObject), "Empty", "Circle", "Circle"))
        mi.Add(New ObjectInit("Fill Circle", GetType(CircleObject), "Fill", "Circle", "CircleF"))
        mi.Add(New ObjectInit("Logarithmic Spiral", GetType(SpiralObject), "Logarithmic", "Circle", "SpiralL", 1000))
        mi.Add(New ObjectInit("Archimedes Spiral", GetType(SpiralObject), "Archimedes", "Circle", "SpiralA"))
        mi.Add(New ObjectInit("Parabolic Spiral", GetType(SpiralObject), "Parabolic", "Circle", "SpiralP"))
        mi.Add(New ObjectInit("Hyperbolic Spiral", GetType(SpiralObject), "Hyperbolic", "Circle", "SpiralH"))
        mi.Add(New ObjectInit("Lituus Spiral", GetType(SpiralObject), "Lituus", "Circle", "SpiralLi"))
        mi.Add(New ObjectInit("Ellpise", GetType(ArcObject), "Empty", "Circle", "Ellipse"))
        mi.Add(New ObjectInit("Fill Ellpise", GetType(ArcObject), "Fill", "Circle", "EllipseF"))
        ' Button side in pixels. Icons are drawn at iw - 8, so 16 px inside a 24 px button.
        Dim iw As Integer = 24

        ' The arrow button is built apart from the list. It is named with index 0 and is the only
        ' button whose Tag is Nothing.
        Dim gb As New Primitives.ToggleButton
        gb.Width = iw
        gb.Height = iw
        gb.Name = String.Format("tlb_drawingTool_{0}", 0)
        gb.Tag = Nothing
        gb.ToolTip = "Arrow"
        AddHandler gb.Click, AddressOf drawingTool_Click
        Dim im As New Image
        ' The arrow icon has a fixed name. The other icons take their file name from tm.Icon under
        ' the same relative folder.
        im.Source = New BitmapImage(New Uri(String.Format("..\DChart\Themes\ToolBarIcons\Arrow.gif"), UriKind.Relative))
        im.Width = iw - 8
        im.Height = iw - 8
        ' Nearest-neighbour scaling keeps the small GIF icons crisp instead of blurring them when
        ' they are resized.
        RenderOptions.SetBitmapScalingMode(im, BitmapScalingMode.NearestNeighbor)
        gb.Content = im
        Me.WrapPanel_toolBar.Children.Add(gb)
        ' Keeps a reference to the arrow button in arrowToggleButton so other code can reach it
        ' directly.
        arrowToggleButton = gb
        ' Numbering restarts at 1 after the arrow. For example, the first list entry ("Vertical
        ' line") becomes tlb_drawingTool_1 and the third ("Segment") becomes tlb_drawingTool_3.
        iIdx = 1
        For Each tm In mi
            If tm Is Nothing Then Continue For

            Dim bi As New Primitives.ToggleButton
            bi.Width = iw
            bi.Height = iw
            bi.Name = String.Format("tlb_drawingTool_{0}", iIdx.ToString)
            ' The Tag carries the whole ObjectInit, so the shared click handler can read which
            ' tool and init to use from the sender.
            bi.Tag = tm
            bi.ToolTip = tm.Name
            AddHandler bi.Click, AddressOf drawingTool_Click
            Dim img As New Image
            img.Source = New BitmapImage(New Uri(String.Format("..\DChart\Themes\ToolBarIcons\{0}.gif", tm.Icon), UriKind.Relative))
            img.Width = iw - 8
            img.Height = iw - 8
            RenderOptions.SetBitmapScalingMode(img, BitmapScalingMode.NearestNeighbor)
            bi.Content = img
            Me.WrapPanel_toolBar.Children.Add(bi)
            iIdx += 1
        Next
    End Sub

    ''' <summary>
    ''' Opens context help by starting a URL built from redirectASP, the ChartsAndGraphs help ID and
    ''' the current locale ID.
    ''' </summary>
    Private Sub HelpExecuted(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim idHelp As Help
        ' Name here is the control's own Name property. If it parses as a Help value, that value
        ' becomes FORMID; otherwise FORMID falls back to Help.ChartDefault.
        If [Enum].TryParse(Name, idHelp) Then
            System.Diagnostics.Process.Start(redirectASP & "ID=" & Help.ChartsAndGraphs & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & idHelp)
        Else
            System.Diagnostics.Process.Start(redirectASP & "ID=" & Help.ChartsAndGraphs & "&LCID=" & CurrentLangLocaleID & "&FORMID=" & Help.ChartDefault)
        End If
    End Sub

    ''' <summary>
    ''' Opens the overlay-indicator editor through odf.Designer.
    ''' </summary>
    Private Sub btn_overlayIndicators_Click(sender As Object, e As RoutedEventArgs)
        Me.odf.Designer.EditOverlay()
    End Sub

    Private Sub btn_formulaEditor_Click(sender As Object, e As RoutedEventArgs)
        odf.RunFormulaEditor()
    End Sub

    ''' <summary>
    ''' Toolbar twin of menuItem_OpenDrawing_Click. It asks for a .chw file and passes the chosen
    ''' path straight to odf.
    ''' </summary>
    Private Sub btn_openDrawing_Click(sender As Object, e As RoutedEventArgs)
        Dim fileName = openFileName(".chw", "Chart drawing(*.chw)|*.chw")
        ' invoke DChart to open drawing and annotations
        odf.UserOpenDrawing(fileName)
    End Sub

    Private Sub btn_saveDrawing_Click(sender As Object, e As RoutedEventArgs)
        Dim fileName = saveFileName(".chw", "Chart drawing(*.chw)|*.chw")
        ' invoke DChart to save drawing and annotations
        odf.UserSaveDrawing(fileName)
    End Sub

    Private Sub btn_saveScreenshot_Click(sender As Object, e As RoutedEventArgs)
        ' The filter offers five image formats with .png as the default extension.
        ' odf.SaveScreenshot receives whatever path comes back.
        Dim fileName = saveFileName(".png", "Bitmap (*.bmp)|*.bmp|Graphic Interchange Format (*.gif)|*.gif|Joint Photographic Expert Group (*.jpeg)|*.jpg|Tag Image File Format (*.tif)|*.tif|Portable Network Graphics (*.png)|*.png")
        odf.SaveScreenshot(fileName)
    End Sub

    ''' <summary>
    ''' Loads a chart skin (.chs) through odf. The filter also allows any file type.
    ''' </summary>
    Private Sub btn_openSkin_Click(sender As Object, e As RoutedEventArgs)
        Dim fileName = openFileName(".chs", "ChartSkin (*.chs)|*.chs|All files (*.*)|*.*")
        odf.OpenSkinFromFile(fileName)
    End Sub

    ''' <summary>
    ''' Saves the current skin to a user-chosen .chs file.
    ''' </summary>
    Private Sub btn_saveSkin_Click(sender As Object, e As RoutedEventArgs)
        Dim fileName = saveFileName(".chs", "ChartSkin (*.chs)|*.chs|All files (*.*)|*.*")
        odf.Skin_saveToUserFile(fileName)
    End Sub

    Private Sub btn_calculator_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Starts the system calculator. A failure is written to the error log and is not
            ' rethrown, so the click never propagates an exception.
            System.Diagnostics.Process.Start("Calc.exe")
        Catch ex As Exception
            Util1.WriteToErrorLog("Error while opening calculator : " + ex.Message)
        End Try
    End Sub

#End Region

#Region "MenuChart.xaml.vb"

#Region "file"

    Private Sub menuItem_OpenDrawing_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_OpenDrawing.Click
        Dim fileName = openFileName(".chw", "Chart drawing(*.chw)|*.chw")
        ' invoke DChart to open drawing and annotations
        odf.UserOpenDrawing(fileName)
    End Sub

    Private Sub menuItem_SaveDrawing_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_SaveDrawing.Click
        Dim fileName = saveFileName(".chw", "Chart drawing(*.chw)|*.chw")
        ' invoke DChart to save drawing and annotations
        odf.UserSaveDrawing(fileName)
    End Sub

    ''' <summary>
    ''' Opens the ExportChart dialog over the loaded candle data. Any exception is logged with a
    ''' DChart.ExportGraphic prefix.
    ''' </summary>
    Private Sub menuItem_ExportGraphic_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_ExportGraphic.Click
        Try
            ' Without at least one data package there is no first or last date to pass, so the
            ' dialog is not shown.
            If odf.ddm.GetCDP.Count = 0 Then Return
            ' Passes the instrument, interval, current bid/ask state, the candles exported as
            ' text, and the dates of the first (index 0) and last packages as the export range.
            Dim ec As New ExportChart(Instrument, Interval, MenuItemsState.BidAskMiddle,
                                      odf.ddm.ExportCandlesDataAsString(),
                                      odf.ddm.GetCDP().GetDataPackage(0).Date, odf.ddm.GetCDP().GetLastPackage.Date)
            ec.ShowDialog()
        Catch ex As Exception
            Util1.WriteToErrorLog("DChart.ExportGraphic error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Menu twin of btn_saveScreenshot_Click, with the same filter and call.
    ''' </summary>
    Private Sub menuItem_SaveScreenshot_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_SaveScreenshot.Click
        Dim fileName = saveFileName(".png", "Bitmap (*.bmp)|*.bmp|Graphic Interchange Format (*.gif)|*.gif|Joint Photographic Expert Group (*.jpeg)|*.jpg|Tag Image File Format (*.tif)|*.tif|Portable Network Graphics (*.png)|*.png")
        odf.SaveScreenshot(fileName)
    End Sub

    Private Sub menuItem_SaveSkin_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_SaveSkin.Click
        Dim fileName = saveFileName(".chs", "ChartSkin (*.chs)|*.chs|All files (*.*)|*.*")
        odf.Skin_saveToUserFile(fileName)
    End Sub

    Private Sub menuItem_OpenSkin_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_OpenSkin.Click
        Dim fileName = openFileName(".chs", "ChartSkin (*.chs)|*.chs|All files (*.*)|*.*")
        odf.OpenSkinFromFile(fileName)
    End Sub

    ''' <summary>
    ''' Print and preview errors are shown to the user as the full exception text rather than
    ''' logged.
    ''' </summary>
    Private Sub menuItem_PrintPreview_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_PrintPreview.Click
        Try
            odf.Designer.PrintPreview()
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    Private Sub menuItem_Print_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Print.Click
        Try
            odf.Designer.Print()
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

#End Region

#Region "Chart"

    ''' <summary>
    ''' The chart style menu items only write ChartViewStyle into MenuItemsState. Unlike the scale
    ''' items below, they make no direct call on odf.Designer.
    ''' </summary>
    Private Sub menuItem_Candle_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Candle.Click
        MenuItemsState.ChartViewStyle = StockRenderType.Candles
    End Sub

    Private Sub menuItem_Line_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Line.Click
        MenuItemsState.ChartViewStyle = StockRenderType.Close
    End Sub

    Private Sub menuItem_Bar_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Bar.Click
        MenuItemsState.ChartViewStyle = StockRenderType.Bars
    End Sub


    ''' <summary>
    ''' The Bid and Ask items both call the same toggle. Which side is shown next depends on the
    ''' current BidAskMiddle value, not on which item was clicked.
    ''' </summary>
    Private Sub menuItem_Bid_Click(ByVal ender As Object, ByVal e As RoutedEventArgs)
        UpdateChartBidAskData()
    End Sub

    Private Sub menuItem_Middle_Click(ByVal ender As Object, ByVal e As RoutedEventArgs)


    End Sub

    Private Sub menuItem_Ask_Click(ByVal ender As Object, ByVal e As RoutedEventArgs)
        UpdateChartBidAskData()
    End Sub

    ''' <summary>
    ''' Set data for chart on click on chart menu item Bid or Ask
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateChartBidAskData()
        ' Errors are logged under Chart.UpdateChartData and swallowed, so a failed switch can
        ' leave the state already flipped.
        Try
            ' Tick charts only flip BidAskMiddle between Ask and Bid and then redraw through
            ' SetTickGraphic.
            If Me.IsTickChart Then
                If MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask Then
                    MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid
                ElseIf MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid Then
                    MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask
                End If
                ' SetTickGraphic runs even when the state was neither Ask nor Bid and so was not
                ' flipped.
                SetTickGraphic()
            Else
                ' With no instrument set, nothing changes on a non-tick chart.
                If Instrument IsNot Nothing Then
                    ' Instruments that are not indices, shares or futures switch through
                    ' odf.setBidChart or setAskChart, but only while dblClnSpread is not 1. All
                    ' others, or any instrument when the spread is 1, reload their data from the
                    ' server.
                    If Instrument.Kind <> TorbeRix.NET.InstrumentKind.Indices _
                        And Instrument.Kind <> TorbeRix.NET.InstrumentKind.Shares _
                        And Instrument.Kind <> TorbeRix.NET.InstrumentKind.Futures _
                        And Globals.oClnPrms.dblClnSpread <> 1 Then

                        ' This is a toggle. From Ask, the bid chart is set and the state becomes
                        ' Bid; from Bid, the ask chart is set and the state becomes Ask.
                        If MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask Then
                            odf.setBidChart()
                            MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid
                        ElseIf MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid Then
                            odf.setAskChart()
                            MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask
                        End If

                    Else
                        ' Reload path. The current data is first cached with SetSaveCache, then
                        ' the state flips in both MenuItemsState and odf.ddm before the points are
                        ' cleared and refilled from the cache.
                        If MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid Then
                            odf.SetSaveCache()
                            MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask
                            odf.ddm.bidAskState = DataProvider.BidAskState.Ask
                            odf.ddm.ClearAllPoints()
                            odf.ddm.LoadGraphicFromCache(odf.AppPath)
                            ' The Ask request adds BAdat=Ask to the query string. For example,
                            ' with lngInstrID 5 the URL reads
                            ' ...?II=5&IT=<GetIT>&BAdat=Ask&DF=<GenerateDF>. The Bid request below
                            ' is the same URL without BAdat.
                            SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=" & odf.ddm.GetIT() & "&BAdat=Ask&DF=" & odf.ddm.GenerateDF(), False)
                        ElseIf MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Ask Then
                            odf.SetSaveCache()
                            MenuItemsState.BidAskMiddle = DataProvider.BidAskState.Bid
                            odf.ddm.bidAskState = DataProvider.BidAskState.Bid
                            odf.ddm.ClearAllPoints()
                            odf.ddm.LoadGraphicFromCache(odf.AppPath)
                            ' The Bid request omits BAdat and is otherwise built the same way.
                            SetChartData(Globals.strURLServer & Globals.URL_DChart & "?II=" & Instrument.lngInstrID & "&IT=" & odf.ddm.GetIT() & "&DF=" & odf.ddm.GenerateDF(), False)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            Util1.WriteToErrorLog("Chart.UpdateChartData: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The scale type is stored in MenuItemsState and also applied to odf.Designer at once, so both
    ''' hold the same value.
    ''' </summary>
    Private Sub menuItem_Normal_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Normal.Click
        MenuItemsState.ScaleType = ScaleType.Normal
        odf.Designer.ScaleType = ScaleType.Normal
    End Sub

    Private Sub menuItem_Log_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Log.Click
        MenuItemsState.ScaleType = ScaleType.Log
        odf.Designer.ScaleType = ScaleType.Log
    End Sub

    Private Sub menuItem_SquareRoot_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_SquareRoot.Click
        MenuItemsState.ScaleType = ScaleType.Square
        odf.Designer.ScaleType = ScaleType.Square
    End Sub

#Region "Intervals"

    ''' <summary>
    ''' The menu item's Tag holds a ChartIntervals member name. A tag that does not parse
    ''' (case-sensitive) leaves the interval unchanged.
    ''' </summary>
    Private Sub menuItem_mainIntervals_Click(ByVal ender As Object, ByVal e As RoutedEventArgs)
        Dim mi = CType(ender, MenuItem)
        Dim intervalTag As String = CType(mi.Tag, String)
        Dim selectedInterval As ChartIntervals

        If [Enum].TryParse(Of ChartIntervals)(intervalTag, selectedInterval) Then
            ChangeInterval(selectedInterval, "")
        End If

        ' This cast requires odf to be a Windows Forms Form. Setting TopLevel to False keeps it a
        ' child window rather than a top-level one, and it runs even when the tag did not parse.
        CType(Me.odf, System.Windows.Forms.Form).TopLevel = False
    End Sub

    ''' <summary>
    ''' Same tag parsing as the main interval items. Afterwards odf.Designer.NeedRebind is always
    ''' called, whether or not the interval changed.
    ''' </summary>
    Private Sub menuItem_subIntervals_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mi = CType(sender, MenuItem)
        Dim intervalTag As String
        Dim selectedInterval As ChartIntervals
        Dim dateFormatFrom As String = ""

        intervalTag = CType(mi.Tag, String)

        If [Enum].TryParse(Of ChartIntervals)(intervalTag, selectedInterval) Then
            ChangeInterval(selectedInterval, "")
        End If

        odf.Designer.NeedRebind()
    End Sub

#End Region

#Region "Indicators"

    ''' <summary>
    ''' The Tag must hold an integer count of indicator areas. A non-numeric tag is ignored, while a
    ''' valid count is written to MenuItemsState and to Designer.AreaCount.
    ''' </summary>
    Private Sub menuItem_Areas_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mi = CType(sender, MenuItem)
        Dim number As Integer

        If Integer.TryParse(CStr(mi.Tag), number) Then
            MenuItemsState.NumberOfIndicators = number
            odf.Designer.AreaCount = number
        End If
    End Sub

    ''' <summary>
    ''' Public entry point that sets the area count in the same two places as the menu handler,
    ''' without going through a menu item.
    ''' </summary>
    Public Sub SetNumberOfIndicators(areaCount As Integer)
        MenuItemsState.NumberOfIndicators = areaCount
        odf.Designer.AreaCount = areaCount
    End Sub


#End Region

#Region "Parameters"

    Private Sub menuItem_Colours_Click(ByVal ender As Object, ByVal e As RoutedEventArgs) Handles menuItem_Colours.Click
        odf.ShowColors()
    End Sub

    ''' <summary>
    ''' Applies a ready-made skin by raising RaiseSetChartSkin on Globals.DeltaEvents with the
    ''' item's Tag as the skin name.
    ''' </summary>
    Private Sub menuItem_ReadySkin_Click(sender As Object, e As RoutedEventArgs)

        ' TryCast yields Nothing for a sender that is not a MenuItem, and the If below then skips
        ' the call.
        Dim selectedMenuItem = TryCast(sender, MenuItem)

        If selectedMenuItem IsNot Nothing Then
            Dim selectedSkin = CStr(selectedMenuItem.Tag)
            ' CStr of a missing Tag gives Nothing, so an item with no Tag raises no event.
            If selectedSkin IsNot Nothing Then
                Globals.DeltaEvents.RaiseSetChartSkin(selectedSkin.ToString())
            End If
        End If

    End Sub

#End Region

#End Region

#End Region

End Class
