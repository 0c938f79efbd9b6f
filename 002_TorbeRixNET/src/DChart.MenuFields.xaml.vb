' Declares the menu item fields of a chart user control, grouped by menu: print, view, timeframe,
' chart style, price type, Y scale, options and help, plus a zoom combo editor and an undock/dock
' button. Each field is Friend, so any code in the same assembly can reach it. Each is also
' WithEvents, so any method with a Handles clause naming the field is attached to the object once
' it is assigned and detached when the field is replaced. Until a value is assigned, every field
' is Nothing and no such handler receives events.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Class DChart
    Inherits UserControl
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Properties"

#Region "toolbar"

    ''' <summary>
    ''' Two separate fields, so preview and direct printing can each have their own handler.
    ''' </summary>
    Friend WithEvents menuItem_PrintPreview As MenuItem
    Friend WithEvents menuItem_Print As MenuItem

#Region "View"

    ''' <summary>
    ''' A parent entry. The items after it are plain MenuItem fields, so WithEvents gives each one
    ''' its own Handles target.
    ''' </summary>
    Friend WithEvents menuItem_View As MenuItem

    Friend WithEvents menuItem_DrawingPanel As MenuItem

    Friend WithEvents menuItem_ObjectsTree As MenuItem

    Friend WithEvents menuItem_ObjectProperties As MenuItem

    Friend WithEvents menuItem_ZoomControl As MenuItem

    Friend WithEvents menuItem_InfoPanel As MenuItem

    Friend WithEvents menuItem_speedBar As MenuItem

#End Region

#Region "Timeframe"

    ''' <summary>
    ''' The parent item is followed by the base intervals from tick through month. The finer steps
    ''' are declared after them in groups.
    ''' </summary>
    Friend WithEvents menuItem_Interval As MenuItem
    Friend WithEvents menuItem_tick As MenuItem
    Friend WithEvents menuItem_1min As MenuItem
    Friend WithEvents menuItem_5min As MenuItem
    Friend WithEvents menuItem_30min As MenuItem
    Friend WithEvents menuItem_1hour As MenuItem
    Friend WithEvents menuItem_4hour As MenuItem
    Friend WithEvents menuItem_day As MenuItem
    Friend WithEvents menuItem_week As MenuItem
    Friend WithEvents menuItem_month As MenuItem

    ''' <summary>
    ''' menuItem_Extra1min is a separate object from menuItem_1min, so the same interval can appear
    ''' in two places with separate handlers. It heads the 2, 3 and 4 minute items.
    ''' </summary>
    Friend WithEvents menuItem_Extra1min As MenuItem
    Friend WithEvents menuItem_2min As MenuItem
    Friend WithEvents menuItem_3min As MenuItem
    Friend WithEvents menuItem_4min As MenuItem

    ''' <summary>
    ''' The same pattern as the minute group: an Extra entry repeating 5 minutes, then 10, 15 and
    ''' 20.
    ''' </summary>
    Friend WithEvents menuItem_Extra5min As MenuItem
    Friend WithEvents menuItem_10min As MenuItem
    Friend WithEvents menuItem_15min As MenuItem
    Friend WithEvents menuItem_20min As MenuItem

    ''' <summary>
    ''' Hour group: the Extra items repeat 1 and 4 hours alongside 2, 3, 8, 12 and 16.
    ''' </summary>
    Friend WithEvents menuItem_Extra1hour As MenuItem
    Friend WithEvents menuItem_2hour As MenuItem
    Friend WithEvents menuItem_3hour As MenuItem
    Friend WithEvents menuItem_Extra4hour As MenuItem
    Friend WithEvents menuItem_8hour As MenuItem
    Friend WithEvents menuItem_12hour As MenuItem
    Friend WithEvents menuItem_16hour As MenuItem

    ''' <summary>
    ''' Day group: an Extra 1 day entry, then 2, 3 and 4 days.
    ''' </summary>
    Friend WithEvents menuItem_Extra1day As MenuItem
    Friend WithEvents menuItem_2days As MenuItem
    Friend WithEvents menuItem_3days As MenuItem
    Friend WithEvents menuItem_4days As MenuItem


#End Region

#Region "Style"

    Friend WithEvents menuItem_Style As MenuItem
    Friend WithEvents menuItem_Candle As MenuItem
    Friend WithEvents menuItem_Line As MenuItem
    Friend WithEvents menuItem_Bar As MenuItem

#End Region

#Region "Price"

    Friend WithEvents menuItem_Type As MenuItem
    Friend WithEvents menuItem_Bid As MenuItem
    Friend WithEvents menuItem_Middle As MenuItem
    Friend WithEvents menuItem_Ask As MenuItem

#End Region

#Region "Y Scale"

    ''' <summary>
    ''' A parent item with three scaling choices: normal, logarithmic and square root.
    ''' </summary>
    Friend WithEvents menuItem_Scaling As MenuItem
    Friend WithEvents menuItem_Normal As MenuItem
    Friend WithEvents menuItem_Log As MenuItem
    Friend WithEvents menuItem_SquareRoot As MenuItem

#End Region

#Region "Options"

    Friend WithEvents menuItem_Options As MenuItem

    Friend WithEvents menuItem_Colours As MenuItem

    Friend WithEvents menuItem_Environment As MenuItem

    Friend WithEvents menuItem_LastDateOnly As MenuItem

    Friend WithEvents menuItem_YScaleLeft As MenuItem

    ''' <summary>
    ''' A parent item followed by nine items, one for each count from 1 to 9.
    ''' </summary>
    Friend WithEvents menuItem_IndicatorAreas As MenuItem

    Friend WithEvents menuItem_1Areas As MenuItem

    Friend WithEvents menuItem_2Areas As MenuItem

    Friend WithEvents menuItem_3Areas As MenuItem

    Friend WithEvents menuItem_4Areas As MenuItem

    Friend WithEvents menuItem_5Areas As MenuItem

    Friend WithEvents menuItem_6Areas As MenuItem

    Friend WithEvents menuItem_7Areas As MenuItem

    Friend WithEvents menuItem_8Areas As MenuItem

    Friend WithEvents menuItem_9Areas As MenuItem

    ''' <summary>
    ''' A parent item for the eight preset colour schemes below it.
    ''' </summary>
    Friend WithEvents menuItem_ReadySkins As MenuItem

    Friend WithEvents menuItem_Classic As MenuItem

    Friend WithEvents menuItem_GreenWhite As MenuItem

    Friend WithEvents menuItem_CyanGreen As MenuItem

    Friend WithEvents menuItem_OceanBlue As MenuItem

    Friend WithEvents menuItem_RedBlack As MenuItem

    Friend WithEvents menuItem_BlueRed As MenuItem

    Friend WithEvents menuItem_DarkGreen As MenuItem

    Friend WithEvents menuItem_DarkBlue As MenuItem

    Friend WithEvents menuItem_MoreOptions As MenuItem

    Friend WithEvents menuItem_DeleteCache As MenuItem

    Friend WithEvents menuItem_LimitStopPosition As MenuItem

    Friend WithEvents menuItem_ShowToDate As MenuItem

#End Region

#Region "Help"

    Friend WithEvents menuItem_Help As MenuItem

    Friend WithEvents menuItem_Manual As MenuItem

    Friend WithEvents menuItem_GoToTheWebsite As MenuItem

#End Region

#Region "Zoom"

    ''' <summary>
    ''' The only field in the Zoom region that is not a MenuItem. It is an editor control, but
    ''' WithEvents binds its events the same way.
    ''' </summary>
    Friend WithEvents XamComboEditor1 As Infragistics.Windows.Editors.XamComboEditor

    Friend WithEvents btnUndockDock As Controls.ImageButton

#End Region

#End Region

#End Region

End Class
