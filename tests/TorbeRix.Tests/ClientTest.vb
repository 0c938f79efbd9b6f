Imports TorbeRix.NET

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: the base of the client's tests. Its shared constructor, which runs before a test
''' touches the client, installs the WPF shim, starts the server and starts the client as frmLogin
''' does: the page names of app.config, a demo login, then the instruments. Tests run one at a time,
''' each in a session of its own.
''' </summary>
Public MustInherit Class ClientTest
    Protected Shared ReadOnly Srv As Server
    Protected Const Order55 = "55#7#03.06.2024 10:00:00#03.06.2024 10:00:00#5#1#EURUSD#1000#1.09#B#2#1.09#0#2#0#N#0#EUR/USD#2#USD#Euro#5#0200#0#0#0#0#0#1#0#0"
    Protected Const LoginReply = "*LOGIN(end)*7#70#demo#Demo#E7#USD#1000#0#1#1#1#1#1#1#1#0#0#0#1#1#1#1#1#1#5#10#2#0#0#1#0#0#0#03.06.2024 09:00:00#03.06.2024 10:00:00#0!10000=25*100000000=20#10000=0.5*100000000=0.4!0#2=Bank=BNK=1000=1=5000000*endp*"

    ''' <summary>
    ''' This thread's context, as the program's UI thread has its dispatcher: while Until waits, the
    ''' client's worker completions run on this thread, between its checks. Else they run on the
    ''' thread pool as they come, for xunit waits for them when a test ends, and this thread then runs
    ''' none. A control of this thread takes them: on Mono, a WindowsFormsSynchronizationContext made
    ''' on another thread than the first to use WinForms runs nothing, and xunit runs the tests on
    ''' more than one thread.
    ''' </summary>
    Private NotInheritable Class UIContext
        Inherits Threading.SynchronizationContext
        Private ReadOnly Forms As New System.Windows.Forms.Control
        Public Waiting As Boolean

        Public Sub New()
            Forms.CreateControl()
        End Sub

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            SyncLock Me
                If Waiting Then Forms.BeginInvoke(d, state) Else MyBase.Post(d, state)
            End SyncLock
        End Sub
    End Class

    <ThreadStatic> Private Shared UI As UIContext

    Shared Sub New()
        WpfShim.Install()
        Srv = New Server
        UseUI()
        Start()
    End Sub

    ''' <summary>UI becomes this thread's context, which xunit's context for a test hands on to.</summary>
    Private Shared Sub UseUI()
        If UI Is Nothing Then UI = New UIContext
        Threading.SynchronizationContext.SetSynchronizationContext(UI)
    End Sub

    ' Apart from the constructors, which are compiled before they run: Mono would look for WPF first.
    Private Shared Sub Start()
        System.Net.ServicePointManager.DefaultConnectionLimit = 100
        Threading.ThreadPool.SetMinThreads(50, 50)
        For Each f In GetType(Globals).GetFields().Where(Function(x) x.Name.StartsWith("URL_"))
            f.SetValue(Nothing, f.Name.Substring(4) & ".asp")
        Next
        Globals.Company = New CompanyInfo With {.Name = "T", .DisplayName = "T", .defServerDemo = Srv.Url}
        Globals.UserApplicationDataFolderPath = IO.Path.Combine(IO.Path.GetTempPath(), "TorbeRix.Tests")
        Defaults()
        Globals.oInstData = New clsInstrData
        Globals.oLoginData = New clsLoginData
        Globals.oLoginData.Login("demo", "pw", AccountType.Demo, "", LoginTypesEnum.DT)
        Globals.oInstData.LoadInstruments()
    End Sub

    ''' <summary>Each test starts from the server's default replies and a new session.</summary>
    Protected Sub New()
        UseUI()
        NewSession()
    End Sub

    Private Shared Sub NewSession()
        Defaults()
        Globals.DeltaEvents = New EventsClass
        Globals.oLoginData.Login("demo", "pw", AccountType.Demo, "", LoginTypesEnum.DT)
        Until(Function() Globals.oAccData.Collection.Count > 0)
    End Sub

    Private Shared Sub Defaults()
        Srv.Replies.Clear()
        Srv.Delays.Clear()
        Srv.Replies("clnLogin") = LoginReply
        Srv.Replies("GInstr") = "*INSTR(end)*" & Instr("EURUSD", 1, "EUR/USD", "USD", 2) & "!*endp*"
        Srv.Replies("QCurr") = "*QUOTE(end)*0*EURUSD*b1.1*a1.1002[*endp*"
        Srv.Replies("clnAcc") = "*ACC__(end)*USD#10000#Main#1#1#0001#0#0*endp*"
        Srv.Replies("clnPos") = "*POS__(end)**endp*"
        Srv.Replies("ClnHpos") = "*HPOS_(end)**endp*"
        Srv.Replies("clnOrd") = "*ORDRS(end)**endp*"
        Srv.Replies("Signals") = "*SIGNL(end)**endp*"
        Srv.Replies("getECal") = "*ECCAL(end)**EMPTY**endp*"
    End Sub

    ''' <summary>Instruments loaded anew, so that their quote timer runs on this thread, and quoted.</summary>
    Protected Shared Function Quoted() As clsInstr
        Globals.oInstData = New clsInstrData
        Globals.oInstData.LoadInstruments()
        Dim eurusd = Globals.oInstData.GetInstrByFCode("EURUSD")
        Until(Function() eurusd.Bid > 0)
        Return eurusd
    End Function

    ''' <summary>One GInstr row: 28 "*"-fields, open on weekdays unless hours are given.</summary>
    Protected Shared Function Instr(feed$, id%, disp$, cur$, kind%, Optional open$ = "00:00:00", Optional close$ = "23:59:59", Optional ocmsID% = 0, Optional ocms$ = "0") As String
        Return String.Join("*", {feed, id, disp, "5", cur, kind, "0", feed, "", "1", "N", "0", "0", "1", open, close, "00:00:00", ocmsID, ocms, "N", "1", "0", "0", "1", "0", "0", "", "01.01.2030 00:00:00"})
    End Function

    ''' <summary>
    ''' A window of the client as its XAML builds it: its named elements first (the WPF and
    ''' Infragistics stand-ins, which do nothing; the client's own controls stay Nothing), then its
    ''' constructor.
    ''' </summary>
    Protected Shared Function Open(Of T)(ParamArray args() As Object) As T
        Dim window = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T))
        For Each f In GetType(T).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                Where(Function(x) x.IsDefined(GetType(Runtime.CompilerServices.AccessedThroughPropertyAttribute), False) AndAlso Not x.FieldType.Assembly.GlobalAssemblyCache AndAlso x.FieldType.Assembly IsNot GetType(Globals).Assembly)
            f.SetValue(window, Activator.CreateInstance(f.FieldType))
        Next
        GetType(T).GetConstructor(args.Select(Function(a) a.GetType()).ToArray()).Invoke(window, args)
        Return window
    End Function

    ''' <summary>Runs a private method of a window, as a click on its control or its start would.</summary>
    Protected Shared Function Run(window As Object, method$, ParamArray args() As Object) As Object
        Return window.GetType().GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(window, args)
    End Function

    ''' <summary>
    ''' Waits up to 20 s for what a worker or timer does, pumping this thread's timers and the
    ''' completions that come meanwhile.
    ''' </summary>
    Protected Shared Function Until(done As Func(Of Boolean)) As Boolean
        UI.Waiting = True
        Try
            Dim watch = Stopwatch.StartNew()
            While Not done() AndAlso watch.ElapsedMilliseconds <= 20000
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
        Finally
            SyncLock UI
                UI.Waiting = False
            End SyncLock
            System.Windows.Forms.Application.DoEvents() ' the completions that came with the last check
        End Try
        Return done()
    End Function
End Class
