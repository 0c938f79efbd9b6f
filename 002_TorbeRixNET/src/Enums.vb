' Declares the integer-backed enumerations shared by the application, from web page identifiers
' and account kinds to order sides and chart intervals; System.ComponentModel is imported for the
' Description attributes on ChartIntervals.
Imports System.ComponentModel

''' <summary>
''' The numbers are what CStr yields when a page ID is put into a request URL, as the instrument
''' information menu does, so renumbering a member changes the page requested.
''' </summary>
Public Enum ASP As Integer
    Reports = 1
    Analyses = 2
    Fees = 3
    Ecal = 4
    LiveHelp = 5
    Help = 6
    Chat = 7
    Payments = 8
    InstrInfo = 9
    NewsSubsc = 10
    CurrRelation = 11
    DepositDemo = 12
    DepositLive = 13
    OpenAccount = 14
    Level2 = 15
    CurrencyConverter = 16
    VideoTutorial = 17
    ECalEvent = 18
    GainersLosers = 19
    SupportResistance = 20
    InterestRates = 21
    ViewAccount = 22
End Enum

Public Enum AccountType As Integer
    Demo = 0
    Live = 1
End Enum

Public Enum BidAsk As Integer
    Bid = 0
    Ask = 1
End Enum

Public Enum BuySell As Integer
    ''' <summary>
    ''' Buy and Sell carry opposite signs, unlike the zero-based BidAsk and AccountType, so casting
    ''' a side to Integer gives 1 or -1.
    ''' </summary>
    Buy = 1
    Sell = -1
End Enum

Public Enum ChangePasswordDialogResult As Integer
    Err = -1
    Changed = 1
    NotChanged = 0
End Enum

''' <summary>
''' Only Tick and the minute members equal their length in minutes; hour1 is 21 and day1 is 31, so
''' take display text from Description and compute no duration from the value.
''' </summary>
Public Enum ChartIntervals As Integer
    <Description("Tick")>
    Tick = 0
    <Description("1 Min")>
    min1 = 1
    <Description("2 Min")>
    min2 = 2
    <Description("3 Min")>
    min3 = 3
    <Description("4 Min")>
    min4 = 4
    <Description("5 Min")>
    min5 = 5
    <Description("10 Min")>
    min10 = 10
    <Description("15 Min")>
    min15 = 15
    <Description("20 Min")>
    min20 = 20
    <Description("30 Min")>
    min30 = 30
    <Description("1 Hour")>
    hour1 = 21
    <Description("2 Hours")>
    hour2 = 22
    <Description("3 Hours")>
    hour3 = 23
    <Description("4 Hours")>
    hour4 = 24
    <Description("8 Hours")>
    hour8 = 28
    <Description("12 Hours")>
    hour12 = 212
    <Description("16 Hours")>
    hour16 = 216
    <Description("1 Day")>
    day1 = 31
    <Description("2 Days")>
    day2 = 32
    <Description("3 Days")>
    day3 = 33
    <Description("4 Days")>
    day4 = 34
    <Description("Week")>
    week = 41
    <Description("Month")>
    month = 51
End Enum

Public Enum ChatStatus As Integer
    Requested = 0
    Active = 1
    Inactive = 2
End Enum

Public Enum ConditionalOrdersFormViewMode As Integer
    OrdersTree = 0
    NewOrder = 1
    BaseOrders = 2
    PendingOrders = 3
End Enum
