// TradingServer: a stand-in for the trading server that the client (002_TorbeRixNET) talks to and
// that can't be had here. It answers each request the client's code makes, in the format the
// client's parsers read (a 12-character header, the body, "*endp*"; "!" records, "#"/"*" fields,
// "." decimals, dd.MM.yyyy HH:mm:ss dates), computed from the requests and from in-memory state
// seeded by data.txt (users, instruments, liquidity providers, calendar, news).
// Start: dotnet run --project stubs/TradingServer -- <port>   (binds http://127.0.0.1:<port>/)
// Any path prefix before the page name is accepted; page names are the client's app.config URL_* values
// (the key without "URL_", plus ".asp"). Login request/reply: as the top of the client's clsLoginData.vb says.
// Formats that only these client classes read, answered in the plainest form they accept:
//   - Signals.asp (clsSignalsData): ?flg=A&sID=..&T&C&M&V&IC&N&S adds (sID=0) or edits, ?flg=R&sID= removes,
//     no flg lists; every reply is "*SIGNL(end)*" + "id#dispCode#T#price#C#M#note#S!"... + "*endp*" (the client looks the
//     instrument up by display code first).
//   - News.asp (clsNewsData): no params lists "*NEWS_(end)*id#date#title!..."; ?ID=<id> gives "*NEWSC(end)*id#date#title#text".
//   - GATOrders.asp (clsTimeOrdersData): "*ORDRS(end)*" + the 31-field order records of timed orders (&TS= cursor).
//   - Withdrawal.asp commands other than W=1/W=9 (frmWithdrawal): W=2 new bank account (N,C,BC,BN,S) -> *WNACC* new id,
//     W=3 edit (ID,N,C,BC,BN,S) -> *WUACC* id, W=4 delete (ID) -> *WDACC* 0, W=5 request (A=amount,AID=account) -> *WSREQ* OK,
//     W=7 cancel request (RID) -> *WCANC* OK.
//   - Master-account client user/password fields are encoded as the client's Util1.myCript encodes (MyCript).
//   - Chat: the operator of data.txt's chat line invites the user (an "x" quote signal) and answers on the N=4 poll.
// Not served: the old Level 2 pages (L2ARInst, L2GetOrd, L2NewOrd, L2ExecOrd, L2InstSpred, L2UpdateOrd; reachable only
// from frmTest, which nothing opens). Chart pages answer in the chart-designer stand-in's format
// (the top of stubs/ValraNorObject/ChartData.cs), with an empty body when the session is missing.
using System.Globalization;
using System.Net;
using System.Text;

class Instr
{
    public string Feed, Disp, Cur, Name, Days, Open, Close, Cat, Sub, Country;
    public long Id; public int Round, Kind, Tabs; public double Spread, Margin;
    public double Start, Mid, Bid, Ask, Hi, Lo, OpenPx, ClosePx; public DateTime Day; public string TS;
    public SortedDictionary<DateTime, double[]> Bars = new(); // one-minute bid candles since the start: open, high, low, close, ticks
}
class Acc { public string Cur, TS; public double Total, Debit, Credit; }
class AccOp { public long Id; public DateTime Date; public string Name, Cur, Note; public double Debit, Credit; }
class Pos { public long Id; public Instr I; public double Cnt, Avg, Stop, Limit, Win; public int Tr; public string TS; public DateTime Date; public long OpenOrd; public int OpenType; }
class Order
{
    public long Id, Hpi; public Instr I; public int Type, Valid, BS, Status, Mso; public double Cnt, P1, P2, Price, OldCnt, OldAvg;
    public DateTime Date, Place, ExecAt; public string TS; public bool Gat;
}
class CondNode { public long Id, Root, Parent, ExeId; public Instr I; public double P1, P2, Cnt; public int Type, BS, Status; public DateTime Date, Place; }
class L2Order { public long Id, Stp; public Instr I; public int Type, BS, Status; public double Cnt, Left, ReqPx, ExecPx; public DateTime Date, Place; public string TS; }
class L2Exec { public long Id, OrdId, Stp; public double Cnt, Px; public int BS; public DateTime Date; }
class Lsp { public long Id; public int LpSt, SpSt; }
class Signal { public long Id; public string Feed, Note; public int Cond, Repeat, Gap, Mail; public double Price; }
class WAcc { public long Id; public string Num, Cur, Code, Bank, Swift; }
class WReq { public long Id, AccId; public double Amount; public DateTime Date; public int Status; }
class Scheme { public long Id; public string Name, Descr; public bool Active; }
class Member { public long Scheme; public User Slave; public double Units; public int Priority; public bool Active; public string TS; }
class Chat { public long Id; public int Status, Said; public List<(long Id, DateTime Date, string Text)> Msgs = new(); }

class User
{
    public string Login, Psw, Name, Cur; public int AccType, Wrong; public long ClnId, AccSid; public double Balance;
    public Dictionary<string, string> Flags = new();
    public bool Locked, ChangePassword, Afr;
    public Dictionary<string, Acc> Accs = new(); public List<AccOp> Ops = new();
    public Dictionary<long, Pos> Roots = new(); public List<Pos> Logs = new(); public List<Order> Orders = new();
    public List<CondNode> Conds = new(); public Dictionary<long, Lsp> Lsps = new(); public Dictionary<long, int> Tabs = new();
    public List<L2Order> L2 = new(); public List<L2Exec> L2Execs = new(); public List<Signal> Signals = new();
    public List<WAcc> WAccs = new(); public List<WReq> WReqs = new(); public List<Scheme> Schemes = new(); public List<Member> Members = new();
    public Chat Chat;
    public string F(string k) => Flags.TryGetValue(k, out var v) ? v : "";
}
class Session
{
    public string Sid; public User U; public bool View, NewsSent;
    public bool Social, Invited; public DateTime Since = DateTime.Now;
    public Dictionary<string, (double, double)> Sent = new(); public List<string> Signals = new();
    public HashSet<long> L2Subs = new(); public Dictionary<long, HashSet<long>> L2Shown = new(); public int L2Col;
}

static class Program
{
    static readonly object StateLock = new();
    static readonly CultureInfo IC = CultureInfo.InvariantCulture;
    static readonly List<Instr> Instrs = new();
    static readonly List<User> Users = new();
    static readonly Dictionary<string, Session> Sessions = new();
    static readonly List<string[]> Lps = new(), ECal = new(), News = new();
    static readonly List<string[]> Chats = new(), Ads = new();
    static readonly Dictionary<string, string> Set = new();
    static long lastId = 1000, lastTicks;
    static readonly Random Rnd = new();
    static readonly DateTime Started = DateTime.Now;

    static long NewId() => ++lastId;
    static string Ts() { lastTicks = Math.Max(lastTicks + 1, DateTime.Now.Ticks); return lastTicks.ToString("D19"); }
    static string D(DateTime t) => t.ToString("dd.MM.yyyy HH:mm:ss", IC);
    static string N(double v) => Math.Round(v, 8).ToString("0.########", IC);
    static string P(double v, Instr i) => Math.Round(v, i.Round).ToString("F" + i.Round, IC);
    static double Dbl(string s) => double.TryParse(s, NumberStyles.Float, IC, out var v) ? v : 0;
    static long Lng(string s) => long.TryParse(s, out var v) ? v : 0;
    static int FxUnit => (int)Dbl(Set["fxUnit"]);
    static double Pip(Instr i) => Math.Pow(10, -(i.Kind is 2 or 4 or 5 && i.Round > 0 ? i.Round - 1 : i.Round));
    static double Units(Instr i, double cnt) => i.Kind is 2 or 4 ? cnt * FxUnit : cnt;
    static string Fr(string h, string body) => h + body + "*endp*";

    // The protocol's salted encoding of credentials (the client's Util1.myCript/myDeCript): a random salt w (23..105) as two
    // hex digits, then two hex bytes a character, 33 + f and 33 + st - f (st = w + position mod 50 + code, f = st \ 2 + 1..16),
    // then "1". MyDeCript gives null for what is not in that form.
    static string MyCript(string s)
    {
        int w = Rnd.Next(23, 106);
        var sb = new StringBuilder(w.ToString("X2"));
        for (int l = 1; l <= s.Length; l++)
        {
            int st = w + l % 50 + s[l - 1], f = st / 2 + Rnd.Next(1, 17);
            sb.Append((33 + f).ToString("X2")).Append((33 + st - f).ToString("X2"));
        }
        return sb.Append('1').ToString();
    }
    static string MyDeCript(string s)
    {
        try
        {
            var sb = new StringBuilder();
            int w = Convert.ToInt32(s[..2], 16);
            for (int i = 2, l = 1; i + 4 < s.Length; i += 4, l++)
                sb.Append((char)(Convert.ToInt32(s.Substring(i, 2), 16) + Convert.ToInt32(s.Substring(i + 2, 2), 16) - 66 - w - l % 50));
            return sb.ToString();
        }
        catch (Exception) { return null; }
    }

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 8088;
        Load(Path.Combine(AppContext.BaseDirectory, "data.txt"));
        var http = new HttpListener();
        http.Prefixes.Add($"http://127.0.0.1:{port}/");
        http.Start();
        Console.WriteLine($"TradingServer stand-in on http://127.0.0.1:{port}/ ({Users.Count} users, {Instrs.Count} instruments)");
        new Timer(_ => { lock (StateLock) Tick(); }, null, 500, 500);
        while (true)
        {
            var ctx = http.GetContext();
            ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
        }
    }

    static void Load(string file)
    {
        foreach (var line in File.ReadAllLines(file))
        {
            if (line.Trim() == "" || line.StartsWith('#')) continue;
            var f = line.Split('|');
            switch (f[0])
            {
                case "set": Set[f[1]] = f[2]; break;
                case "lp": Lps.Add(f); break;
                case "ecal": ECal.Add(f); break;
                case "news": News.Add(f); break;
                case "chat": Chats.Add(f); break;
                case "ad": Ads.Add(f); break;
                case "instr":
                    var i = new Instr
                    {
                        Feed = f[1], Id = Lng(f[2]), Disp = f[3], Round = int.Parse(f[4]), Cur = f[5], Kind = int.Parse(f[6]),
                        Spread = Dbl(f[7]), Name = f[8], Margin = Dbl(f[9]), Mid = Dbl(f[10]), Days = f[11], Open = f[12],
                        Close = f[13], Tabs = int.Parse(f[14]), Cat = f[15], Sub = f[16], Country = f[17], TS = Ts(), Day = DateTime.Today
                    };
                    i.Start = i.OpenPx = i.ClosePx = i.Mid; Quote(i); i.Hi = i.Ask; i.Lo = i.Bid;
                    Instrs.Add(i); break;
                case "user":
                    var u = new User
                    {
                        Login = f[1], Psw = f[2], Name = f[3], Cur = f[4], AccType = int.Parse(f[5]), ClnId = Lng(f[6]), AccSid = Lng(f[7]), Balance = Dbl(f[8])
                    };
                    foreach (var kv in f[9].Split(',', StringSplitOptions.RemoveEmptyEntries)) u.Flags[kv.Split('=')[0]] = kv.Split('=')[1];
                    u.ChangePassword = u.F("changePassword") == "1"; u.Afr = u.F("afr") == "1";
                    Users.Add(u); break;
                case "wacc":
                    Users.First(x => x.Login == f[1]).WAccs.Add(new WAcc { Id = NewId(), Num = f[2], Cur = f[3], Code = f[4], Bank = f[5], Swift = f[6] }); break;
            }
        }
        foreach (var u in Users)
        {
            foreach (var i in Instrs) if (i.Tabs != 0) u.Tabs[i.Id] = i.Tabs;
            Book(u, u.Cur, u.Balance, "Deposit", "Opening balance");
        }
    }

    // ---------------------------------------------------------------- HTTP
    static void Serve(HttpListenerContext ctx)
    {
        string reply;
        try
        {
            string raw = ctx.Request.RawUrl ?? "/", query = "";
            int qm = raw.IndexOf('?');
            if (qm >= 0) { query = raw[(qm + 1)..]; raw = raw[..qm]; }
            string page = Uri.UnescapeDataString(raw[(raw.LastIndexOf('/') + 1)..]);
            int amp = page.IndexOf('&');
            if (amp >= 0) { query = page[(amp + 1)..] + (query == "" ? "" : "&" + query); page = page[..amp]; }
            var q = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var kv in query.Split('&', StringSplitOptions.RemoveEmptyEntries))
            {
                int e = kv.IndexOf('=');
                q[e < 0 ? kv : kv[..e]] = e < 0 ? "" : Uri.UnescapeDataString(kv[(e + 1)..]);
            }
            lock (StateLock) reply = Handle(ctx, page, q);
            Console.WriteLine($"{page}?{query} -> {(reply.Length > 160 ? reply[..160] + "..." : reply)}");
        }
        catch (Exception ex) { reply = "*ERROR*" + ex.Message; Console.WriteLine(ex); }
        var bytes = Encoding.UTF8.GetBytes(reply ?? "");
        ctx.Response.StatusCode = reply == null ? 404 : 200;
        ctx.Response.ContentType = "text/plain; charset=utf-8";
        ctx.Response.OutputStream.Write(bytes);
        ctx.Response.Close();
    }

    static string Q(Dictionary<string, string> q, string k) => q.TryGetValue(k, out var v) ? v : "";

    // The reply header of each page (it also frames the *ERR:L* session-lost body).
    static string Head(string page, Dictionary<string, string> q) => page switch
    {
        "GInstr.asp" => "*INSTR(end)*", "QCurr.asp" => "*QUOTE(end)*", "SaveInstTab.asp" => "*SIT__(end)*",
        "GetRegSec.asp" => "*TREE_(end)*", "ARInstr.asp" => "*ARIW_(end)*", "clnAcc.asp" => "*ACC__(end)*",
        "ClnAccOper.asp" => "*ACCOP(end)*", "clnPos.asp" => "*POS__(end)*", "ClnHpos.asp" => "*HPOS_(end)*",
        "ReqLSP.asp" => "*LSP__(end)*", "MergeHPos.asp" => "*MHPOS(end)*",
        "clnOrd.asp" => "*ORDRS(end)*", "GATOrders.asp" => "*ORDRS(end)*",
        "NewOrder.asp" => "*NEWOR(end)*", "GATNewOrder.asp" => "*NEWGATOrd_*", "CancelOrder.asp" => "*CNSLO(end)*",
        "CancelGATOrder.asp" => "*CNSTO(end)*", "NewOrderRequote.asp" => "*NEWRE(end)*",
        "CondOrdrs.asp" => Q(q, "A") == "A" ? "*ACOND(end)*" : Q(q, "A") == "R" ? "*RCOND(end)*" : "*LCOND(end)*",
        "PosHistory.asp" => "*POSHI(end)*", "PosStat.asp" => "*POSTA(end)*", "getOpenPrices.asp" => "*OPENP(end)*",
        "ChangePsw.asp" => "*CHPSW(end)*", "AFR.asp" => "*AFR__(end)*", "getECal.asp" => "*ECCAL(end)*",
        "Chat.asp" => Q(q, "N") switch { "1" => "*CHATN(end)*", "2" => "*CHATS(end)*", "3" => "*CHATM(end)*", _ => "*CHATG(end)*" },
        "Withdrawal.asp" => Q(q, "W") switch
        {
            "1" => "*WLACC(end)*", "9" => "*WLREQ(end)*", "2" => "*WNACC(end)*", "3" => "*WUACC(end)*", "4" => "*WDACC(end)*",
            "5" => "*WSREQ(end)*", "7" => "*WCANC(end)*", _ => null
        },
        "MasterAccClients.asp" => "*MACLN(end)*",
        "Level2LP.asp" => Q(q, "R") == "1" ? "*L2UNS(end)*" : "*L2SUB(end)*", "Level2NewOrder.asp" => "*L2NOR(end)*",
        "CancelL2Order.asp" => "*CNSL2(end)*", "Level2Orders.asp" => Q(q, "C") == "1" ? "*L2CHK(end)*" : "*L2GOR(end)*",
        "Level2ExecOrders.asp" => "*L2EOR(end)*", "Signals.asp" => "*SIGNL(end)*",
        "News.asp" => q.ContainsKey("ID") ? "*NEWSC(end)*" : "*NEWS_(end)*",
        _ => null
    };

    static string Handle(HttpListenerContext ctx, string page, Dictionary<string, string> q)
    {
        if (page == "Startup.asp") return Lng(Q(q, "V")) < Lng(Set["minVersion"]) ? "0*This version is no longer supported.*" : "1**";
        if (page == "Redirect.asp") return "Page " + Q(q, "ID") + " of the trading-server stand-in.";
        if (page == "ForgotPsw.asp") return ForgotPsw(ctx);
        // The advertising panel's ads; AdvertisePanel reads the JSON array from its first "[" to its last "]", whatever surrounds it.
        if (page == "Advertise.asp")
            return "\n" + System.Text.Json.JsonSerializer.Serialize(Ads.Select(a => new { title = a[1], tagtitle = a[2], descr = a[3], cls = a[4], urlnet = a[5], addtype = a[6] })) + "\n";
        if (page is "MA_SlaveClnPos.asp" or "MA_SlaveClnAccounts.asp") return SlavePage(page, q);
        if (page == "clnLogin.asp") return Login(ctx, q);
        var cookie = ctx.Request.Cookies["SID"];
        Session s = cookie == null ? null : Sessions.GetValueOrDefault(cookie.Value);
        if (page is "DChart.asp" or "DChartHR.asp") return s == null ? "" : Chart(s.U, q, page);
        string h = Head(page, q);
        if (h == null) return null;
        if (s == null)
            return Fr(h, h is "*LCOND(end)*" or "*ACOND(end)*" or "*RCOND(end)*" ? "ERR:L" : "*ERR:L*");
        var u = s.U;
        bool write = page is "NewOrder.asp" or "GATNewOrder.asp" or "ChangePsw.asp" or "Level2NewOrder.asp"
            || page == "Chat.asp" && Q(q, "N") == "3" || page == "Withdrawal.asp" && Q(q, "W") is not ("1" or "9");
        if (s.View && write) return Fr(h, "*ERRORVA*");
        return Fr(h, page switch
        {
            "GInstr.asp" => GInstr(u, q), "QCurr.asp" => Quotes(s, q), "SaveInstTab.asp" => SaveTabs(u, Q(q, "I")),
            "GetRegSec.asp" => RegSec(q), "ARInstr.asp" => AddRemove(u, q), "clnAcc.asp" => Accounts(u, Q(q, "TS")),
            "ClnAccOper.asp" => AccOps(u, q), "clnPos.asp" => Positions(u, Q(q, "TS")), "ClnHpos.asp" => HPositions(u, Q(q, "TS")),
            "ReqLSP.asp" => ReqLsp(u, q), "MergeHPos.asp" => Merge(u, q), "clnOrd.asp" => OrdersList(u, q),
            "GATOrders.asp" => string.Concat(u.Orders.Where(o => o.Gat && string.CompareOrdinal(o.TS, Q(q, "TS")) > 0).Select(o => Rec(u, o) + "!")),
            "NewOrder.asp" or "GATNewOrder.asp" => NewOrder(u, q, page == "GATNewOrder.asp"),
            "CancelOrder.asp" or "CancelGATOrder.asp" => Cancel(u, Lng(Q(q, "OID")), page == "CancelGATOrder.asp"),
            "NewOrderRequote.asp" => Requote(u, Lng(Q(q, "OI"))), "CondOrdrs.asp" => Cond(u, q),
            "PosHistory.asp" => PosHistory(u, q), "PosStat.asp" => PosStat(u, q), "getOpenPrices.asp" => OpenPrices(q),
            "ChangePsw.asp" => ChangePsw(s, q), "AFR.asp" => Afr(u, q), "getECal.asp" => ECalendar(),
            "Chat.asp" => ChatPage(u, q), "Withdrawal.asp" => Withdrawal(u, q), "MasterAccClients.asp" => Master(u, q),
            "Level2LP.asp" => Level2(s, q), "Level2NewOrder.asp" => L2New(u, q), "CancelL2Order.asp" => L2Cancel(u, Lng(Q(q, "OID"))),
            "Level2Orders.asp" => L2Orders(u, q), "Level2ExecOrders.asp" => L2ExecList(u, Lng(Q(q, "OI"))),
            "Signals.asp" => Signals(u, q), "News.asp" => NewsPage(q),
            _ => ""
        });
    }

    // ---------------------------------------------------------------- chart data (stubs/ValraNorObject/ChartData.cs)
    // Candles before the server's start are a seeded random walk ending at the data file's price (the same candles on
    // every request); from the start on they are built from the one-minute bars of the moving quotes.
    static int Mins(int it) => it switch { 4 => 240, 24 => 1440, 7 => 10080, 33 => 43200, _ => it };
    static DateTime CandleStart(DateTime t, int it) => it switch
    {
        24 => t.Date, 7 => t.Date.AddDays(-(((int)t.DayOfWeek + 6) % 7)), 33 => new DateTime(t.Year, t.Month, 1),
        _ => t.Date.AddMinutes(Math.Floor(t.TimeOfDay.TotalMinutes / it) * it)
    };
    static DateTime Step(DateTime c, int it, int n) => it == 33 ? c.AddMonths(n) : c.AddMinutes(Mins(it) * n);

    static string Chart(User u, Dictionary<string, string> q, string page)
    {
        var lines = new List<string>();
        if (page == "DChartHR.asp")
        {
            if (Lng(Q(q, "CA")) != u.AccSid) return "";
            double cum = 0;
            foreach (var day in u.Ops.Where(o => o.Name == "Realized P/L").GroupBy(o => o.Date.Date))
            {
                double open = cum, hi = cum, lo = cum;
                foreach (var o in day) { cum += o.Debit - o.Credit; hi = Math.Max(hi, cum); lo = Math.Min(lo, cum); }
                lines.Add(string.Join(",", D(day.Key), N(open), N(hi), N(lo), N(cum), day.Count()));
            }
            return string.Join("\r\n", lines);
        }
        var i = Instrs.FirstOrDefault(x => x.Id == Lng(Q(q, "II")));
        if (i == null) return "";
        int it = (int)Lng(Q(q, "IT")) is var t && t is 1 or 5 or 30 or 60 or 4 or 24 or 7 or 33 ? t : 1;
        double add = Q(q, "BAdat") == "Ask" ? i.Spread : 0;
        DateTime first = CandleStart(Started, it), to = CandleStart(DateTime.Now, it), from;
        if (DateTime.TryParseExact(Q(q, "DT"), "dd.MM.yyyy", IC, DateTimeStyles.None, out var dt)) to = CandleStart(dt.AddDays(1).AddTicks(-1), it);
        if (DateTime.TryParseExact(Q(q, "DF"), "dd.MM.yyyy", IC, DateTimeStyles.None, out var df) && q.ContainsKey("DF") && !q.ContainsKey("DT"))
            from = CandleStart(df, it);
        else from = Step(to, it, -299);
        if (from < Step(to, it, -2000)) from = Step(to, it, -2000);
        var rnd = new Random((int)(i.Id * 100 + it));
        double close = i.Start, sigma = Math.Min(0.03, Pip(i) * Math.Sqrt(40.0 * Mins(it)) / i.Start);
        for (var c = Step(first, it, -1); c >= from; c = Step(c, it, -1))
        {
            double z = Math.Sqrt(-2 * Math.Log(1 - rnd.NextDouble())) * Math.Cos(2 * Math.PI * rnd.NextDouble());
            double open = close / Math.Exp(sigma * z), wick = sigma * Math.Abs(z) * close / 2;
            if (c <= to) lines.Add(string.Join(",", D(c), P(open + add, i), P(Math.Max(open, close) + wick + add, i), P(Math.Min(open, close) - wick + add, i), P(close + add, i), (int)(rnd.NextDouble() * 100)));
            close = open;
        }
        foreach (var g in i.Bars.GroupBy(b => CandleStart(b.Key, it)).Where(g => g.Key >= from && g.Key <= to))
            lines.Add(string.Join(",", D(g.Key), P(g.First().Value[0] + add, i), P(g.Max(b => b.Value[1]) + add, i), P(g.Min(b => b.Value[2]) + add, i),
                P(g.Last().Value[3] + add, i), N(g.Sum(b => b.Value[4]))));
        return string.Join("\r\n", lines);
    }

    // ---------------------------------------------------------------- login (clsLoginData.vb)
    static string Login(HttpListenerContext ctx, Dictionary<string, string> q)
    {
        const string H = "*LOGIN(end)*";
        bool social = Q(q, "LT") is not ("" or "0");  // a Facebook/Google login (LoginTypesEnum): U is the e-mail it gave
        var named = Users.Where(x => social ? x.F("mail") == Q(q, "U") : x.Login == Q(q, "U")).ToList();
        var u = named.FirstOrDefault(x => x.AccType.ToString() == Q(q, "AT"));
        if (u == null) return Fr(H, named.Count > 0 ? "!ERROR!NOPERMITION" : "!ERROR!ERRUSR");
        if (u.F("noPlatform") == "1") return Fr(H, "!ERROR!NOPERMITION");
        if (u.F("ip") != "" && u.F("ip") != ctx.Request.RemoteEndPoint.Address.ToString()) return Fr(H, "!ERROR!");
        if (u.Locked) return Fr(H, "!ERROR!ERRMAXTR");
        if (!social && Q(q, "P") != u.Psw) { u.Locked = ++u.Wrong >= 5; return Fr(H, "!ERROR!ERRPSW"); }
        u.Wrong = 0;
        var s = new Session { Sid = Guid.NewGuid().ToString("N"), U = u, View = Q(q, "VA") == "Y", Social = social };
        Sessions[s.Sid] = s;
        ctx.Response.Headers.Add("Set-Cookie", "SID=" + s.Sid + "; path=/");
        string b(bool v) => v ? "1" : "0";
        var now = D(DateTime.Now);
        // After the record, the Level 2 fees (data.txt) and the providers (a first "#" group the client skips, then
        // "*"-separated "="-fields), as the client's clsLevel2OrdersData.LoadL2Params reads them.
        return Fr(H, string.Join("#",
            u.ClnId, u.AccSid, u.Login, u.Name, "D" + u.ClnId, u.Cur, FxUnit, u.AccType,
            1, 1, 1, 1, 1, 1, 1, 0, 1, 0,
            1, 1, 1, 1, u.F("l2") == "1" ? 1 : 0, u.F("l2") == "1" ? 1 : 0,
            50, 20, 3, b(u.F("master") == "1"), 1, b(u.F("demoChat") == "1"), b(u.ChangePassword), 1, b(u.Afr),
            now, now, b(s.View)) + "!" + Set["l2Fees"] + "!0#" + string.Join("*", Providers.Select(p => string.Join("=", p))));
    }

    // ---------------------------------------------------------------- instruments and quotes
    static void Quote(Instr i)
    {
        i.Bid = Math.Round(i.Mid - i.Spread / 2, i.Round);
        i.Ask = Math.Round(i.Bid + i.Spread, i.Round);
    }

    static bool Open(Instr i, DateTime t)
    {
        string now = t.ToString("HH:mm:ss", IC);
        bool inHours = string.CompareOrdinal(i.Open, now) <= 0 && string.CompareOrdinal(now, i.Close) <= 0;
        return inHours && (i.Days == "" ? t.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday) : i.Days.Contains(((int)t.DayOfWeek).ToString()));
    }

    // Market hours as the client reads them (clsInstr.IsMrktOpen, clsInstrData.ConvOCShex2OCSbyte): a 1440-byte minute
    // table, bit 2^(DayOfWeek+1), sent as "#count#hex#" runs.
    static string Ocms(Instr i)
    {
        if (i.Days == "") return "";
        var t = new byte[1440];
        int from = (int)TimeSpan.Parse(i.Open, IC).TotalMinutes, to = (int)TimeSpan.Parse(i.Close, IC).TotalMinutes;
        for (int m = from; m <= to && m < 1440; m++) foreach (var d in i.Days) t[m] |= (byte)(1 << (d - '0' + 1));
        var sb = new StringBuilder();
        for (int m = 0; m < 1440;)
        {
            int n = 1; while (m + n < 1440 && t[m + n] == t[m]) n++;
            sb.Append('#').Append(n).Append('#').Append(t[m].ToString("X2")).Append('#'); m += n;
        }
        return sb.ToString();
    }

    // The instruments a user holds (tab mask > 0) plus the FX pairs that convert every one of them to the user's currency.
    static List<Instr> Visible(User u)
    {
        var held = Instrs.Where(i => u.Tabs.ContainsKey(i.Id)).ToList();
        var need = new HashSet<Instr>(held);
        foreach (var cur in held.Select(i => i.Cur).Append(u.Cur).Distinct())
        {
            var direct = Instrs.FirstOrDefault(i => i.Disp == cur + "/" + u.Cur || i.Disp == u.Cur + "/" + cur);
            if (cur == u.Cur) continue;
            if (direct != null) { need.Add(direct); continue; }
            foreach (var c in new[] { cur, u.Cur })
                if (c != "USD") need.UnionWith(Instrs.Where(i => i.Kind is 2 or 4 && (i.Disp == c + "/USD" || i.Disp == "USD/" + c)).Take(1));
        }
        return Instrs.Where(need.Contains).ToList();
    }

    static string GInstr(User u, Dictionary<string, string> q)
    {
        var list = Visible(u);
        if (Q(q, "FR") == "1") { var want = Q(q, "ISS").Split('!'); list = list.Where(i => want.Contains(i.Feed)).ToList(); }
        return string.Concat(list.Select(i => string.Join("*", i.Feed, i.Id, i.Disp, i.Round, i.Cur, i.Kind, N(i.Spread), i.Name, "",
            N(i.Margin), "N", 0, 0, 1, i.Open, i.Close, "", i.Days == "" ? 0 : 1, Ocms(i), "N", u.Tabs.GetValueOrDefault(i.Id),
            0, 0, 1, 0, 0, i.Country, "") + "!"));
    }

    static string Quotes(Session s, Dictionary<string, string> q)
    {
        if (Q(q, "F") == "1") s.Sent.Clear();
        var recs = new List<string>();
        foreach (var i in Visible(s.U))
        {
            if (s.Sent.TryGetValue(i.Feed, out var last) && last == (i.Bid, i.Ask)) continue;
            s.Sent[i.Feed] = (i.Bid, i.Ask);
            var pos = Users.Select(x => x.Roots.GetValueOrDefault(i.Id)).Where(p => p != null && p.Cnt != 0).ToList();
            string buy = pos.Count == 0 ? "-1" : N(Math.Round(100.0 * pos.Count(p => p.Cnt > 0) / pos.Count));
            recs.Add(string.Join("*", "q", i.Feed, "b" + P(i.Bid, i), "a" + P(i.Ask, i), "l" + P(i.Lo, i), "h" + P(i.Hi, i),
                "o" + P(i.OpenPx, i), "c" + P(i.ClosePx, i), "t0", $"s{buy}#-1#{buy}#-1"));
        }
        var sig = new List<string> { "1" + D(DateTime.Now), "2" + D(DateTime.Now) };
        if (!s.NewsSent && News.Count > 0) { sig.Add("n1"); s.NewsSent = true; }
        var chat = Chats.FirstOrDefault(c => c[1] == s.U.Login);
        if (!s.Invited && chat != null && DateTime.Now >= s.Since.AddSeconds(Dbl(chat[2])))
        {
            s.Invited = true;  // the operator invites each session once, unless a chat is open
            if (s.U.Chat?.Status != 1) { s.U.Chat = new Chat { Id = NewId() }; sig.Add("x" + s.U.Chat.Id); }
        }
        sig.AddRange(s.Signals); s.Signals.Clear();
        if (s.L2Subs.Count > 0) sig.Add("f" + L2Feed(s, s.L2Subs));
        return string.Join("!", recs) + "[" + string.Join("*", sig);
    }

    static string SaveTabs(User u, string list)
    {
        foreach (var p in list.Split('!', StringSplitOptions.RemoveEmptyEntries))
        {
            var f = p.Split('-'); long id = Lng(f[0]); int mask = (int)Lng(f[1]);
            if (mask > 0) u.Tabs[id] = mask; else u.Tabs.Remove(id);
        }
        return "OK";
    }

    // The category tree as frmAddInstruments reads it: a root named by the kind (crosses under majors, 2), children
    // "header#type#" whose type the catalogue's field 6 names (here the subcategory).
    static string RegSec(Dictionary<string, string> q)
    {
        if (Q(q, "A") != "0") return string.Join("!", Instrs.Select(i => (i.Kind == 4 ? 2 : i.Kind) + "*" + i.Sub + "#" + i.Sub + "#").Distinct());
        return string.Join("!", Instrs.Where(i => string.CompareOrdinal(i.TS, Q(q, "TS")) > 0).Select(i =>
            string.Join("*", i.Id, i.Disp, i.Kind, i.Name, i.Sub, i.Cat, i.Sub, i.TS, i.Feed, 1, i.Name + " " + i.Feed)));
    }

    static string AddRemove(User u, Dictionary<string, string> q)
    {
        SaveTabs(u, Q(q, "IndxT"));
        var code = Q(q, "iCode").Split('!');
        int mask = (int)Lng(code[0]);
        var res = new List<string>();
        foreach (var id in code.Length > 1 ? code[1].Split('*', StringSplitOptions.RemoveEmptyEntries) : Array.Empty<string>())
        {
            var i = Instrs.FirstOrDefault(x => x.Id == Lng(id));
            if (Q(q, "flg") == "A")
            {
                if (i == null) { res.Add(id + "#0"); continue; }
                u.Tabs[i.Id] = u.Tabs.GetValueOrDefault(i.Id) | mask; res.Add(i.Feed + "#1");
            }
            else { u.Tabs.Remove(Lng(id)); res.Add(id + "#-1"); }
        }
        return string.Join("!", res);
    }

    // ---------------------------------------------------------------- accounts
    static void Book(User u, string cur, double amount, string name, string note)
    {
        if (!u.Accs.TryGetValue(cur, out var a)) u.Accs[cur] = a = new Acc { Cur = cur };
        a.Total = Math.Round(a.Total + amount, 2);
        // As the client reads an account: field 6 (debit) the deposits, field 7 (credit) the withdrawals; P/L only in the total.
        if (name != "Realized P/L") { if (amount >= 0) a.Debit = Math.Round(a.Debit + amount, 2); else a.Credit = Math.Round(a.Credit - amount, 2); }
        a.TS = Ts();
        u.Ops.Add(new AccOp { Id = NewId(), Date = DateTime.Now, Name = name, Cur = cur, Note = note, Debit = Math.Max(amount, 0), Credit = Math.Max(-amount, 0) });
    }

    static string Accounts(User u, string ts) => string.Join("!", u.Accs.Values.Where(a => string.CompareOrdinal(a.TS, ts) > 0)
        .Select(a => string.Join("#", a.Cur, N(a.Total), "Trading account " + a.Cur, 1, 1, a.TS, N(a.Debit), N(a.Credit))));

    static string AccOps(User u, Dictionary<string, string> q)
    {
        DateTime.TryParseExact(Q(q, "DF"), "dd.MM.yyyy", IC, DateTimeStyles.None, out var from);
        if (!DateTime.TryParseExact(Q(q, "DT"), "dd.MM.yyyy", IC, DateTimeStyles.None, out var to)) to = DateTime.MaxValue.Date;
        return string.Join("!", u.Ops.Where(o => o.Date.Date >= from && o.Date.Date <= to && (Q(q, "AC") == "" || o.Cur == Q(q, "AC")))
            .Select(o => string.Join("#", o.Id, D(o.Date), o.Name, N(o.Debit), N(o.Credit), o.Cur, o.Note)));
    }

    // ---------------------------------------------------------------- positions
    static Pos Root(User u, Instr i)
    {
        if (!u.Roots.TryGetValue(i.Id, out var p)) u.Roots[i.Id] = p = new Pos { Id = NewId(), I = i, TS = Ts() };
        return p;
    }

    // Trailing pips travel in the client's unit; for kinds other than 2 and 4 the client divides the server's value by
    // 10^pipRound (clsPositionsData.ParsPos), so they are sent multiplied by it.
    static long TrOut(Pos p) => p.I.Kind is 2 or 4 ? p.Tr : (long)(p.Tr * Math.Round(1 / Pip(p.I)));

    static string Positions(User u, string ts) => string.Join("!", u.Roots.Values
        .Where(p => string.CompareOrdinal(p.TS, ts) > 0 && (ts != "" || p.Cnt != 0)).Select(p => string.Join("#",
            p.I.Id, p.I.Feed, N(p.Cnt), N(p.Avg), N(Math.Round(p.Cnt * ((p.Cnt > 0 ? p.I.Bid : p.I.Ask) - p.Avg), 2)), 0, p.I.Cur,
            N(Math.Round(p.Win, 2)), N(p.Stop), N(p.Limit), p.Id, TrOut(p), p.TS, 0, 0, 0)));

    static string HPositions(User u, string ts) => string.Join("!", u.Logs
        .Where(p => string.CompareOrdinal(p.TS, ts) > 0 && (ts != "" || p.Cnt != 0)).Select(p => string.Join("#",
            p.Id, p.I.Id, p.I.Feed, N(p.Cnt), N(p.Avg), 0, 0, N(p.Stop), N(p.Limit), TrOut(p), p.I.Cur, D(p.Date), p.TS, p.OpenOrd, p.OpenType)));

    // Signals wait in each session of the user for its next quote poll (a session that no longer polls keeps at most 1000).
    static void Push(User u, string signal) { foreach (var s in Sessions.Values.Where(x => x.U == u && x.Signals.Count < 1000)) s.Signals.Add(signal); }

    // Books a fill of qty (signed) at px: closes opposite logical positions (hpi first, then oldest), opens the rest as a
    // new logical position, recomputes the instrument's root position and books the realized P/L.
    static void Fill(User u, Instr i, double qty, double px, long ordId, int type, long hpi, out double oldCnt, out double oldAvg)
    {
        var root = Root(u, i);
        oldCnt = root.Cnt; oldAvg = root.Avg;
        double pl = 0;
        foreach (var l in u.Logs.Where(l => l.I == i && l.Cnt != 0).OrderBy(l => l.Id == hpi ? 0 : 1).ThenBy(l => l.Id).ToList())
        {
            if (qty == 0 || Math.Sign(l.Cnt) == Math.Sign(qty)) continue;
            double c = Math.Min(Math.Abs(qty), Math.Abs(l.Cnt)) * Math.Sign(l.Cnt);
            pl += c * (px - l.Avg);
            l.Cnt = Math.Round(l.Cnt - c, 8); qty = Math.Round(qty + c, 8); l.TS = Ts();
            if (l.Cnt == 0) { l.Stop = l.Limit = 0; l.Tr = 0; }
        }
        if (qty != 0) u.Logs.Add(new Pos { Id = NewId(), I = i, Cnt = qty, Avg = px, Date = DateTime.Now, TS = Ts(), OpenOrd = ordId, OpenType = type });
        Recalc(u, root);
        root.Win += pl;
        if (pl != 0) Book(u, i.Cur, Math.Round(pl, 2), "Realized P/L", i.Disp + " order " + ordId);
    }

    static void Recalc(User u, Pos root)
    {
        var live = u.Logs.Where(l => l.I == root.I && l.Cnt != 0).ToList();
        root.Cnt = Math.Round(live.Sum(l => l.Cnt), 8);
        root.Avg = root.Cnt == 0 ? 0 : Math.Round(live.Sum(l => l.Cnt * l.Avg) / root.Cnt, root.I.Round + 2);
        if (root.Cnt == 0) { root.Stop = root.Limit = 0; root.Tr = 0; }
        root.TS = Ts();
    }

    static string ReqLsp(User u, Dictionary<string, string> q)
    {
        string cln = Q(q, "ClnRID");
        if (Lng(Q(q, "ROI")) > 0)
            return u.Lsps.TryGetValue(Lng(Q(q, "ROI")), out var done) ? $"{done.Id}!{done.LpSt}!{done.SpSt}!{cln}" : "*ERR:NOTFOUND*";
        long pi = Lng(Q(q, "PI")); int wp = (int)Lng(Q(q, "WP"));
        var p = Q(q, "RT") == "H" ? u.Logs.FirstOrDefault(l => l.Id == pi) : u.Roots.Values.FirstOrDefault(r => r.Id == pi);
        var r = new Lsp { Id = NewId() };
        u.Lsps[r.Id] = r;
        if (p == null || p.Cnt == 0) { r.LpSt = (wp & 1) != 0 ? 3 : 0; r.SpSt = (wp & 6) != 0 ? 3 : 0; return $"{r.Id}!{r.LpSt}!{r.SpSt}!{cln}"; }
        double lp = Dbl(Q(q, "LP")), sp = Dbl(Q(q, "SP")), mkt = p.Cnt > 0 ? p.I.Bid : p.I.Ask;
        bool lpOk = lp == 0 || (p.Cnt > 0 ? lp > mkt : lp < mkt), spOk = sp == 0 || (p.Cnt > 0 ? sp < mkt : sp > mkt);
        if ((wp & 1) != 0) { r.LpSt = lpOk ? 2 : 3; if (lpOk) p.Limit = lp; }
        if ((wp & 6) != 0) { r.SpSt = spOk ? 2 : 3; if (spOk) { p.Stop = sp; if ((wp & 4) != 0) p.Tr = (int)Lng(Q(q, "TR")); } }
        p.TS = Ts();
        return $"{r.Id}!{r.LpSt}!{r.SpSt}!{cln}";
    }

    static string Merge(User u, Dictionary<string, string> q)
    {
        var target = u.Logs.FirstOrDefault(l => l.Id == Lng(Q(q, "OID")) && l.Cnt != 0);
        if (target == null) return "*!*ERROR*position not found";
        foreach (var id in Q(q, "MID").Split('*', StringSplitOptions.RemoveEmptyEntries))
        {
            var l = u.Logs.FirstOrDefault(x => x.Id == Lng(id) && x.I == target.I && x.Cnt != 0 && Math.Sign(x.Cnt) == Math.Sign(target.Cnt));
            if (l == null || l == target) continue;
            target.Avg = (target.Cnt * target.Avg + l.Cnt * l.Avg) / (target.Cnt + l.Cnt);
            target.Cnt += l.Cnt; l.Cnt = 0; l.Stop = l.Limit = 0; l.TS = Ts();
        }
        target.TS = Ts(); Recalc(u, Root(u, target.I));
        return "*!*OK";
    }

    // ---------------------------------------------------------------- orders
    static string Rec(User u, Order o) => string.Join("#", o.Id, u.ClnId, D(o.Date), D(o.Place), o.Status, o.I.Id, o.I.Feed, N(o.Cnt),
        P(o.Status == 3 ? o.Price : o.P1 != 0 ? o.P1 : o.P2, o.I), o.BS > 0 ? "B" : "S", o.Valid, N(o.P1), N(o.P2), o.Type, 0, "N", 0,
        o.I.Disp, o.I.Kind, o.I.Cur, o.I.Name, o.I.Round, o.TS, 0, 0, o.Hpi, 0, 0, 1, N(o.OldCnt), N(o.OldAvg));

    static string OrdersList(User u, Dictionary<string, string> q)
    {
        var list = u.Orders.Where(o => !o.Gat);
        if (q.ContainsKey("GLO"))
        {
            list = list.Where(o => Q(q, "IID") == "" || o.I.Id == Lng(Q(q, "IID")));
            list = Q(q, "GLO") == "1" ? list.Where(o => o.Status is 1 or 2) : list.Where(o => o.Status == 3 && u.Logs.Any(l => l.OpenOrd == o.Id && l.Cnt != 0));
        }
        else
        {
            if (Lng(Q(q, "II")) > 0) list = list.Where(o => o.I.Id == Lng(Q(q, "II")));  // II=-1: all instruments
            if (Q(q, "ST") != "") list = list.Where(o => o.Status == Lng(Q(q, "ST")));
            list = list.Where(o => string.CompareOrdinal(o.TS, Q(q, "TS")) > 0);
        }
        return string.Concat(list.Select(o => Rec(u, o) + "!"));
    }

    static string NewOrder(User u, Dictionary<string, string> q, bool gat)
    {
        var i = Instrs.FirstOrDefault(x => x.Id == Lng(Q(q, "IID"))) ?? Instrs.FirstOrDefault(x => x.Disp == Q(q, "ICode"));
        int type = (int)Lng(Q(q, "Type")), bs = (int)Lng(Q(q, "BS"));
        if (i == null) return "*ERROR*unknown instrument";
        if (type is < 1 or > 4 || bs is not (1 or -1) || Dbl(Q(q, "Cnt")) <= 0) return "*ERROR*bad order";
        DateTime.TryParseExact(Q(q, "ED"), "dd.MM.yyyy HH:mm:ss", IC, DateTimeStyles.None, out var ed);
        if (!gat && !Open(i, DateTime.Now)) return "*ERROR*market closed";
        var o = new Order
        {
            Id = NewId(), I = i, Type = type, Valid = (int)Lng(Q(q, "Valid")), BS = bs, Cnt = Units(i, Dbl(Q(q, "Cnt"))), P1 = Dbl(Q(q, "Pr")),
            P2 = Dbl(Q(q, "Pr1")), Hpi = Lng(Q(q, "hpi")), Mso = (int)Lng(Q(q, "MSO")), Date = DateTime.Now, Place = DateTime.Now, Status = 1, Gat = gat, ExecAt = ed, TS = Ts()
        };
        u.Orders.Add(o);
        if (gat) o.Status = 2;
        else if (type == 1) Market(u, o);
        else { o.Status = 2; Push(u, $"s{o.Id}#2#13#{P(o.P1, i)}"); Push(u, "u1"); }
        return $"{o.Id}!{o.TS}!{Q(q, "ReqID")}";
    }

    // A market order fills at the current price unless that is worse than the price the client saw by more than slipPips:
    // then it is cancelled (a re-quote, auth 11) and NewOrderRequote can fill it at the new price.
    static void Market(User u, Order o)
    {
        double mkt = o.BS > 0 ? o.I.Ask : o.I.Bid, seen = o.P1 != 0 ? o.P1 : o.P2;
        if (seen > 0 && (mkt - seen) * o.BS > Dbl(Set["slipPips"]) * Pip(o.I))
        {
            o.Status = 4; o.TS = Ts(); Push(u, $"s{o.Id}#2#11#{P(mkt, o.I)}"); return;
        }
        Exec(u, o, mkt);
    }

    static void Exec(User u, Order o, double px)
    {
        Fill(u, o.I, o.BS * o.Cnt, px, o.Id, o.Type, o.Hpi, out o.OldCnt, out o.OldAvg);
        o.Status = 3; o.Price = px; o.Date = DateTime.Now; o.TS = Ts();
        Push(u, $"s{o.Id}#2#{(o.Type == 1 ? 12 : o.Type)}#{P(px, o.I)}"); Push(u, "u1");
        if (o.Mso is 1 or 3) Split(u, o, px);
    }

    // A master order (MSO 1, close-all 3) fills for the active scheme's members as the client's split preview computes it
    // (clsMasterAccountData.CalcSlavesOrderQty): the order's lots divided by the scheme's units, times each member's
    // units, the rest in priority order, each member taking at most its units of it.
    static void Split(User u, Order o, double px)
    {
        var sc = u.Schemes.FirstOrDefault(x => x.Active);
        var ms = u.Members.Where(m => sc != null && m.Scheme == sc.Id && m.Active && m.Units > 0).OrderBy(m => m.Priority).ToList();
        long n = (long)Math.Round(o.Cnt / Units(o.I, 1)), total = (long)Math.Round(ms.Sum(m => m.Units)), left = n;
        if (total <= 0) return;
        double rest = n - n / total * total;
        foreach (var m in ms)
        {
            if (left < 1) break;
            double share = n / total * m.Units + Math.Min(rest, m.Units);
            rest -= Math.Min(rest, m.Units);
            if (share <= 0) continue;
            var so = new Order { Id = NewId(), I = o.I, Type = 1, Valid = 1, BS = o.BS, Cnt = Units(o.I, share), Date = DateTime.Now, Place = DateTime.Now, Status = 1 };
            m.Slave.Orders.Add(so); Exec(m.Slave, so, px); left -= (long)share;
        }
    }

    static string Cancel(User u, long id, bool gat)
    {
        var o = u.Orders.FirstOrDefault(x => x.Id == id && x.Gat == gat && x.Status is 1 or 2);
        if (o == null) return "*ERROR(OrdeNotfound)*";
        o.Status = 4; o.Date = DateTime.Now; o.TS = Ts();
        foreach (var n in u.Conds.Where(n => n.Status == 1 && (n.Root == id && n.Parent == 0))) n.Status = 4;
        Push(u, "u1");
        return $"{o.Id}!{o.TS}!{o.Status}";
    }

    static string Requote(User u, long id)
    {
        var o = u.Orders.FirstOrDefault(x => x.Id == id && x.Type == 1 && x.Status == 4);
        if (o == null || !Open(o.I, DateTime.Now)) return "*ERROR*";
        Exec(u, o, o.BS > 0 ? o.I.Ask : o.I.Bid);
        return $"{o.Id}!{o.TS}";
    }

    // ---------------------------------------------------------------- conditional orders (order trees under a real order)
    static string Cond(User u, Dictionary<string, string> q)
    {
        var a = Q(q, "A");
        if (a == "A")
        {
            var byTree = new Dictionary<long, long>(); var res = new List<string>();
            foreach (var rec in Q(q, "L").Split('!', StringSplitOptions.RemoveEmptyEntries))
            {
                var f = rec.Split('*');
                long root = Lng(f[6]), parent = Lng(f[7]), tree = Lng(f[8]), ptree = Lng(f[9]);
                var i = Instrs.FirstOrDefault(x => x.Id == Lng(f[3]));
                if (i == null || !u.Orders.Any(o => o.Id == root)) { res.Add("-1#" + tree); continue; }
                if (parent == root || parent != 0 && !u.Conds.Any(n => n.Id == parent)) parent = 0;
                if (parent == 0 && byTree.TryGetValue(ptree, out var p)) parent = p;
                var node = new CondNode
                {
                    Id = NewId(), Root = root, Parent = parent, P1 = Dbl(f[0]), P2 = Dbl(f[1]), Cnt = Dbl(f[2]), I = i, Type = (int)Lng(f[4]),
                    BS = (int)Lng(f[5]), Status = 1, Date = DateTime.Now, Place = DateTime.Now
                };
                u.Conds.Add(node); byTree[tree] = node.Id; res.Add(node.Id + "#" + tree);
            }
            return "!" + string.Join("!", res);
        }
        if (a == "R")
        {
            var res = new List<string>();
            foreach (var rec in Q(q, "L").Split('!', StringSplitOptions.RemoveEmptyEntries))
            {
                var n = u.Conds.FirstOrDefault(x => x.Id == Lng(rec.Split('*').Last()));
                if (n == null) continue;
                if (n.ExeId != 0) Cancel(u, n.ExeId, false);
                u.Conds.Remove(n); res.Add(n.Id.ToString());
            }
            return "!" + string.Join("!", res);
        }
        long rootId = Lng(Q(q, "RID"));
        if (rootId == 0 && q.ContainsKey("CID")) rootId = u.Conds.FirstOrDefault(n => n.Id == Lng(Q(q, "CID")))?.Root ?? 0;
        if (q.ContainsKey("UID"))
        {
            long id = Lng(Q(q, "UID"));
            rootId = u.Orders.Any(o => o.Id == id && u.Conds.Any(n => n.Root == id)) ? id : u.Conds.FirstOrDefault(n => n.Id == id || n.ExeId == id)?.Root ?? id;
        }
        if (Q(q, "BPO") == "1")
            rootId = u.Conds.Where(n => u.Orders.Any(o => o.Id == n.Root && o.I.Id == Lng(Q(q, "IID")))).Select(n => n.Root).DefaultIfEmpty(0).Max();
        var ro = u.Orders.FirstOrDefault(o => o.Id == rootId);
        if (ro == null) return "";
        var recs = new List<string> { string.Join("#", "x", ro.Id, N(ro.P1), N(ro.P2), ro.Status, D(ro.Date), D(ro.Place), ro.Type, ro.BS, 0, N(ro.Cnt), ro.I.Id, ro.Id, ro.Id, ro.I.Disp, 1) };
        recs.AddRange(u.Conds.Where(n => n.Root == rootId).Select(n => string.Join("#", "x", n.Id, N(n.P1), N(n.P2), n.Status, D(n.Date), D(n.Place),
            n.Type, n.BS, n.Parent, N(n.Cnt), n.I.Id, n.ExeId, n.Root, n.I.Disp, 1)));
        return "!" + string.Join("!", recs);
    }

    // ---------------------------------------------------------------- history and statistics
    static string PosHistory(User u, Dictionary<string, string> q)
    {
        var i = Instrs.FirstOrDefault(x => x.Id == Lng(Q(q, "IID")));
        var root = i == null ? null : u.Roots.GetValueOrDefault(i.Id);
        string tail = $"{N(root?.Win ?? 0)}!{N(root?.Cnt ?? 0)}!{N(root?.Avg ?? 0)}";
        var done = u.Orders.Where(o => o.I == i && o.Status == 3).OrderByDescending(o => o.TS)
            .Select(o => string.Join("*", N(o.Cnt), o.Id, o.BS > 0 ? "B" : "S", N(o.Price), D(o.Date), 0, o.TS)).ToList();
        if (Q(q, "F") != "1" || done.Count == 0) return "1!0!" + tail;
        return string.Join("!", done) + "!2!0!" + tail;
    }

    static string PosStat(User u, Dictionary<string, string> q)
    {
        var done = u.Orders.Where(o => o.Status == 3).ToList();
        if (q.ContainsKey("daily"))
            done = done.Where(o => o.Date >= DateTime.Today.AddDays(1 - Lng(Q(q, "daily")))).ToList();
        string kinds = string.Concat(done.GroupBy(o => o.I.Kind).Select(g => g.Count() + "#" + g.Key + "!"));
        if (!q.ContainsKey("daily"))
            return string.Concat(done.Where(o => string.CompareOrdinal(o.TS, Q(q, "TS")) > 0).GroupBy(o => o.I).Select(g => string.Join("#",
                g.Key.Id, g.Key.Feed, g.Key.Disp, N(g.Sum(o => o.Cnt * o.Price)), g.Key.Cur, N(Math.Round(u.Roots.GetValueOrDefault(g.Key.Id)?.Win ?? 0, 2)),
                g.Max(o => o.TS), g.Key.Kind, g.Key.Cur, 0) + "!")) + "}" + kinds;
        return string.Concat(done.OrderBy(o => o.I.Id).ThenBy(o => o.TS).Select(o => string.Join("#", o.I.Id, o.I.Feed, o.I.Disp, o.I.Kind, o.I.Cur, 0, "",
            N(o.Cnt * o.Price), N(o.Price), 0, N(o.BS * o.Cnt), N(o.Price), o.TS) + "!")) + "}" + kinds + "}";
    }

    static string OpenPrices(Dictionary<string, string> q) => string.Concat(Q(q, "IC").Split(',', StringSplitOptions.RemoveEmptyEntries)
        .Select(id => Instrs.FirstOrDefault(i => i.Id == Lng(id))).Where(i => i != null)
        .Select(i => string.Join("*", i.Id, i.Feed, P(i.OpenPx - i.Spread / 2, i), P(i.OpenPx + i.Spread / 2, i), i.Round) + "!"));

    // ---------------------------------------------------------------- password, rollover, calendar, chat, news, signals
    // A social login's session has no password of the user's to check (frmChangePassword sends what it has).
    static string ChangePsw(Session s, Dictionary<string, string> q)
    {
        string oP = MyDeCript(Q(q, "oP")), nP = MyDeCript(Q(q, "nP"));
        if (string.IsNullOrEmpty(nP) || oP == nP) return "*ERROR*";
        if (!s.Social && oP != s.U.Psw) return "*ERROR*wrong password";
        s.U.Psw = nP; s.U.ChangePassword = false;
        return "*NOERROR*";
    }

    // frmForgotPassword's form POST (accType demo/original, userName, email): the JSON it reads, from the user's e-mail.
    static string ForgotPsw(HttpListenerContext ctx)
    {
        var f = System.Web.HttpUtility.ParseQueryString(new StreamReader(ctx.Request.InputStream).ReadToEnd());
        var u = Users.FirstOrDefault(x => x.Login == f["userName"] && x.AccType == (f["accType"] == "demo" ? 0 : 1));
        bool ok = u != null && u.F("mail") != "" && string.Equals(u.F("mail"), f["email"], StringComparison.OrdinalIgnoreCase);
        return System.Text.Json.JsonSerializer.Serialize(new
        {
            success = ok, errMessage = ok ? "Your password was sent to " + u.F("mail") + "." : "The user name and e-mail address match no account."
        });
    }

    static string Afr(User u, Dictionary<string, string> q)
    {
        if (q.ContainsKey("ONF")) u.Afr = Q(q, "ONF") == "1";
        return u.Afr ? "1" : "0";
    }

    static string ECalendar() => ECal.Count == 0 ? "*EMPTY*" : string.Concat(ECal.Select(e => string.Join("#", e[1], e[2],
        D(DateTime.Today + TimeSpan.Parse(e[3], IC)), e[4], e[5], e[6], e[7], e[8]) + "!"));

    static string NewsPage(Dictionary<string, string> q)
    {
        string date(string[] n) => D(DateTime.Today + TimeSpan.Parse(n[2], IC));
        if (q.ContainsKey("ID")) { var n = News.FirstOrDefault(x => x[1] == Q(q, "ID")); return n == null ? "*ERROR*" : string.Join("#", n[1], date(n), n[3], n[4]); }
        return string.Concat(News.Select(n => string.Join("#", n[1], date(n), n[3]) + "!"));
    }

    static string ChatPage(User u, Dictionary<string, string> q)
    {
        switch (Q(q, "N"))
        {
            case "1": u.Chat = new Chat { Id = NewId() }; return u.Chat.Id.ToString();
            case "2": if (u.Chat == null || u.Chat.Id != Lng(Q(q, "cID"))) return "*NOTFOUND*"; if (u.Chat.Status == 0) u.Chat.Status = 1; return u.Chat.Status.ToString();
            case "3":
                if (u.Chat == null) return "*NOTFOUND*";
                var m = (NewId(), DateTime.Now, Q(q, "M"));
                u.Chat.Msgs.Add(m);
                if (m.Item3 == "[Exit]") u.Chat.Status = 2;
                return m.Item1 + "*" + D(m.Item2);
            default:
                if (u.Chat == null) return "*NOTFOUND*";
                // The operator's messages of data.txt: the first once the chat is open, each next after the user's next one.
                var ops = Chats.FirstOrDefault(c => c[1] == u.Login)?.Skip(3).ToList() ?? new();
                var said = new List<string>();
                while (u.Chat.Said <= u.Chat.Msgs.Count && u.Chat.Said < ops.Count)
                    said.Add(string.Join("*#*", NewId(), WebUtility.HtmlEncode(ops[u.Chat.Said++]), D(DateTime.Now)));
                return said.Count == 0 ? "*EMPTY*" : string.Join("!#!", said);
        }
    }

    static string Signals(User u, Dictionary<string, string> q)
    {
        var id = Lng(Q(q, "sID"));
        if (Q(q, "flg") == "R") u.Signals.RemoveAll(x => x.Id == id);
        if (Q(q, "flg") == "A")
        {
            var g = u.Signals.FirstOrDefault(x => x.Id == id && id != 0);
            if (g == null) u.Signals.Add(g = new Signal { Id = NewId() });
            g.Cond = (int)Lng(Q(q, "T")); g.Repeat = (int)Lng(Q(q, "C")); g.Gap = (int)Lng(Q(q, "M")); g.Price = Dbl(Q(q, "V"));
            g.Feed = Q(q, "IC"); g.Note = Q(q, "N").Replace("#", "").Replace("!", ""); g.Mail = (int)Lng(Q(q, "S"));
        }
        return string.Concat(u.Signals.Select(g => string.Join("#", g.Id, Instrs.FirstOrDefault(i => i.Feed == g.Feed)?.Disp ?? g.Feed, g.Cond, N(g.Price), g.Repeat, g.Gap, g.Note, g.Mail) + "!"));
    }

    // ---------------------------------------------------------------- withdrawals
    static string Withdrawal(User u, Dictionary<string, string> q)
    {
        switch (Q(q, "W"))
        {
            case "1": return string.Concat(u.WAccs.Select(a => string.Join("#", a.Id, a.Num, a.Cur, a.Code, a.Bank, a.Swift) + "!"));
            case "9":
                return string.Concat(u.WReqs.Select(r =>
                {
                    var a = u.WAccs.FirstOrDefault(x => x.Id == r.AccId);
                    return string.Join("#", r.Id, N(r.Amount), D(r.Date), r.Status, r.AccId, 0, "", a?.Num ?? "", a?.Cur ?? "", a?.Bank ?? "") + "!";
                }));
            case "2" or "3":
                var acc = Q(q, "W") == "2" ? new WAcc { Id = NewId() } : u.WAccs.FirstOrDefault(x => x.Id == Lng(Q(q, "ID")));
                if (acc == null) return "-1";
                if (!u.WAccs.Contains(acc)) u.WAccs.Add(acc);
                acc.Num = Q(q, "N"); acc.Cur = Q(q, "C"); acc.Code = Q(q, "BC"); acc.Bank = Q(q, "BN"); acc.Swift = Q(q, "S");
                return acc.Id.ToString();
            case "4": return u.WAccs.RemoveAll(x => x.Id == Lng(Q(q, "ID"))) > 0 ? "0" : "-1";
            case "5":
                if (!u.WAccs.Any(x => x.Id == Lng(Q(q, "AID"))) || Dbl(Q(q, "A")) <= 0) return "*ERROR*";
                u.WReqs.Add(new WReq { Id = NewId(), AccId = Lng(Q(q, "AID")), Amount = Dbl(Q(q, "A")), Date = DateTime.Now, Status = 1 });
                return "OK";
            default:
                var r = u.WReqs.FirstOrDefault(x => x.Id == Lng(Q(q, "RID")) && x.Status == 1);
                if (r == null) return "*ERROR*";
                r.Status = 3; return "OK";
        }
    }

    // ---------------------------------------------------------------- master accounts
    static string Master(User u, Dictionary<string, string> q)
    {
        if (u.F("master") != "1") return "*ERROR*";
        var slaves = Users.Where(x => x.F("masterOf") == u.Login).ToList();
        switch (Q(q, "WTD"))
        {
            case "6":
                var sc = u.Schemes.FirstOrDefault(x => x.Id == Lng(Q(q, "SID")));
                if (sc == null) u.Schemes.Add(sc = new Scheme { Id = NewId() });
                sc.Name = Q(q, "N"); sc.Descr = Q(q, "D") == "EMPTY" ? "" : Q(q, "D"); sc.Active = Q(q, "IA") == "Y";
                if (sc.Active) foreach (var o in u.Schemes.Where(x => x != sc)) o.Active = false;
                break;
            case "3": u.Schemes.RemoveAll(x => x.Id == Lng(Q(q, "SID"))); u.Members.RemoveAll(m => m.Scheme == Lng(Q(q, "SID"))); break;
            case "4" or "7":
                foreach (var rec in Q(q, "P").Split('!', StringSplitOptions.RemoveEmptyEntries))
                {
                    var f = rec.Split('*');
                    var slave = slaves.FirstOrDefault(x => x.AccSid == Lng(f[1]));
                    if (slave == null || !u.Schemes.Any(x => x.Id == Lng(f[0]))) continue;
                    var m = u.Members.FirstOrDefault(x => x.Scheme == Lng(f[0]) && x.Slave == slave);
                    if (Q(q, "WTD") == "7") { u.Members.Remove(m); continue; }
                    if (m == null) u.Members.Add(m = new Member { Scheme = Lng(f[0]), Slave = slave });
                    m.Units = Dbl(f[2]); m.Priority = (int)Lng(f[3]); m.Active = f[4] == "Y"; m.TS = Ts();
                }
                break;
        }
        string sec<T>(IEnumerable<T> items, Func<T, string> rec) { var r = string.Concat(items.Select(x => "x#" + rec(x) + "!")); return r == "" ? "EMPTY" : r; }
        return string.Join("*",
            sec(u.Schemes, x => string.Join("#", x.Id, x.Name, x.Active ? "Y" : "N", x.Descr)),
            sec(slaves, x => string.Join("#", x.ClnId, x.AccSid, "D" + x.ClnId, x.Name, x.Cur, 1, MyCript(x.Login), MyCript(x.Psw))),
            sec(u.Members, m => string.Join("#", m.Scheme, m.Slave.ClnId, m.Slave.AccSid, "D" + m.Slave.ClnId, m.Slave.Name, N(m.Units), m.Priority, m.TS, m.Slave.Cur, m.Active ? "Y" : "N")),
            u.Orders.Count(o => !o.Gat && o.Status is 1 or 2), u.Orders.Count(o => o.Gat && o.Status is 1 or 2),
            sec(slaves, x => string.Join("#", x.AccSid, N(x.Accs.GetValueOrDefault(x.Cur)?.Total ?? 0), D(DateTime.Now))));
    }

    // A slave's positions or accounts as the master's browser opens them (MasterAccountClientsView): the master signs in
    // with its client id, user name and password encoded (CID, CUN, CP); A is the slave's account. Plain text, as Redirect.asp.
    static string SlavePage(string page, Dictionary<string, string> q)
    {
        var m = Users.FirstOrDefault(x => x.F("master") == "1" && x.ClnId.ToString() == MyDeCript(Q(q, "CID")) && x.Login == MyDeCript(Q(q, "CUN")) && x.Psw == MyDeCript(Q(q, "CP")));
        var s = Users.FirstOrDefault(x => m != null && x.F("masterOf") == m.Login && x.AccSid == Lng(Q(q, "A")));
        if (s == null) return "No such account of yours.";
        return page == "MA_SlaveClnPos.asp"
            ? $"Positions of {s.Name} ({s.AccSid})\n" + string.Concat(s.Roots.Values.Where(p => p.Cnt != 0).Select(p => $"{p.I.Disp} {N(p.Cnt)} at {N(p.Avg)}\n"))
            : $"Accounts of {s.Name} ({s.AccSid})\n" + string.Concat(s.Accs.Values.Select(a => $"{a.Cur} total {N(a.Total)}, deposits {N(a.Debit)}, withdrawals {N(a.Credit)}\n"));
    }

    // ---------------------------------------------------------------- Level 2 (market depth)
    static double LpPx(Instr i, string[] lp, int bs) => bs > 0 ? i.Ask + Dbl(lp[7]) * Pip(i) : i.Bid - Dbl(lp[7]) * Pip(i);

    static List<string> Offers(Instr i)
    {
        var now = D(DateTime.Now); var res = new List<string>();
        foreach (var lp in Lps)
            foreach (var bs in new[] { -1, 1 })
                res.Add($"I{i.Id}#B{(bs > 0 ? "S" : "B")}#C{lp[8]}#P{P(LpPx(i, lp, bs), i)}#D{now}#O{900000000 + i.Id * 100 + Lng(lp[1]) * 2 + (bs > 0 ? 1 : 0)}#MA#A0#L{lp[1]}");
        foreach (var u in Users)
            foreach (var o in u.L2.Where(o => o.I == i && o.Status == 2))
                res.Add($"I{i.Id}#B{(o.BS > 0 ? "B" : "S")}#C{N(o.Left)}#P{P(o.ReqPx, i)}#D{D(o.Place)}#O{o.Id}#MA#A{u.AccSid}#L0");
        return res;
    }

    // "time{column{block{block..." with one "|"-separated block of offers per instrument; client orders no longer resting
    // are sent once with M=D.
    static string L2Feed(Session s, IEnumerable<long> ids)
    {
        var blocks = new List<string>();
        foreach (var i in Instrs.Where(x => ids.Contains(x.Id)))
        {
            var offers = Offers(i);
            var shown = s.L2Shown.TryGetValue(i.Id, out var sh) ? sh : s.L2Shown[i.Id] = new();
            var live = Users.SelectMany(u => u.L2).Where(o => o.I == i && o.Status == 2).Select(o => o.Id).ToHashSet();
            foreach (var id in shown.Where(x => !live.Contains(x)).ToList())
            {
                var o = Users.SelectMany(u => u.L2).First(x => x.Id == id);
                offers.Add($"I{i.Id}#B{(o.BS > 0 ? "B" : "S")}#O{id}#MD"); shown.Remove(id);
            }
            shown.UnionWith(live);
            blocks.Add(string.Join("|", offers));
        }
        return D(DateTime.Now) + "{" + ++s.L2Col + "{" + string.Join("{", blocks);
    }

    // The Level 2 providers (id, long name, short name, min qty, divisor, max qty): the dealer, the smart provider, the lp lines.
    static IEnumerable<string[]> Providers => new[] { new[] { "0", "Dealer", "DS", "1000", "1", "10000000" },
        new[] { "1", "Smart Provider", "SMART", "1000", "1", "10000000" } }.Concat(Lps.Select(lp => lp[1..7]));

    static string Level2(Session s, Dictionary<string, string> q)
    {
        var u = s.U;
        if (u.F("l2") != "1") return "*ERROR*";
        if (Q(q, "R") == "1") { s.L2Subs.Remove(Lng(Q(q, "ID"))); return "OK"; }
        if (q.ContainsKey("IDL")) foreach (var id in Q(q, "IDL").Split('*')) s.L2Subs.Add(Lng(id));
        if (!q.ContainsKey("ID")) { s.L2Shown.Clear(); return L2Feed(s, s.L2Subs); }
        var i = Instrs.FirstOrDefault(x => x.Id == Lng(Q(q, "ID")));
        if (i == null) return "*ERROR*";
        s.L2Subs.Add(i.Id); s.L2Shown.Remove(i.Id);
        string prov = string.Join("!", Providers.Select(p => string.Join("#", p)));
        return prov + "*x#1000000#1000000#" + N(i.Spread) + "*" + L2Feed(s, new[] { i.Id });
    }

    static void L2Fill(User u, L2Order o, double px)
    {
        Fill(u, o.I, o.BS * o.Left, px, o.Id, o.Type, 0, out _, out _);
        u.L2Execs.Add(new L2Exec { Id = NewId(), OrdId = o.Id, Cnt = o.Left, Px = px, BS = o.BS, Date = DateTime.Now, Stp = o.Stp });
        o.Left = 0; o.Status = 3; o.ExecPx = px; o.Date = DateTime.Now; o.TS = Ts();
        Push(u, $"s{o.Id}#5#0#{P(px, o.I)}");
    }

    static double BestLp(Instr i, int bs, long stp) => Lps.Where(lp => stp < 2 || Lng(lp[1]) == stp)
        .Select(lp => LpPx(i, lp, bs)).DefaultIfEmpty(bs > 0 ? i.Ask : i.Bid).Aggregate((a, b) => bs > 0 ? Math.Min(a, b) : Math.Max(a, b));

    static string L2New(User u, Dictionary<string, string> q)
    {
        var i = Instrs.FirstOrDefault(x => x.Id == Lng(Q(q, "I")));
        int type = (int)Lng(Q(q, "T")), bs = (int)Lng(Q(q, "BS"));
        if (u.F("l2") != "1" || i == null || type is not (1 or 2) || bs is not (1 or -1) || Dbl(Q(q, "C")) <= 0) return "*ERROR*";
        if (!Open(i, DateTime.Now)) return "*ERROR*market closed";
        var o = u.L2.FirstOrDefault(x => x.Id == Lng(Q(q, "O")) && x.Status == 2);
        if (o == null) u.L2.Add(o = new L2Order { Id = NewId(), I = i, Place = DateTime.Now });
        o.Type = type; o.BS = bs; o.Cnt = o.Left = Units(i, Dbl(Q(q, "C"))); o.ReqPx = Dbl(Q(q, "P")); o.Stp = Lng(Q(q, "STP"));
        o.Status = 2; o.Date = DateTime.Now; o.TS = Ts();
        double best = BestLp(i, bs, type == 1 ? o.Stp : 0);
        if (type == 1 || (best - o.ReqPx) * bs <= 0) L2Fill(u, o, best);
        return $"{o.Id}!{Q(q, "ReqID")}";
    }

    static string L2Cancel(User u, long id)
    {
        var o = u.L2.FirstOrDefault(x => x.Id == id && x.Status == 2);
        if (o == null) return "*ERROR*order not found";
        o.Status = 4; o.Date = DateTime.Now; o.TS = Ts();
        return $"{o.Id}!{o.TS}!{o.Status}";
    }

    static string L2Orders(User u, Dictionary<string, string> q)
    {
        var list = u.L2.Where(o => string.CompareOrdinal(o.TS, Q(q, "TS")) > 0);
        if (Q(q, "C") == "1") return string.Concat(list.Select(o => $"{o.Id}*{o.Status}*{N(o.ReqPx)}*{N(o.ExecPx)}*{o.TS}!"));
        return string.Concat(list.Select(o => string.Join("#", o.Id, u.ClnId, D(o.Date), D(o.Place), o.Status, o.I.Id, o.I.Feed, N(o.Cnt),
            N(o.Status == 3 ? o.ExecPx : o.ReqPx), o.BS > 0 ? "B" : "S", 2, N(o.ReqPx), N(o.Left), N(o.ExecPx), o.Type, 0, o.I.Disp, o.I.Kind,
            o.I.Cur, o.I.Name, o.I.Round, o.TS, o.Stp, 0) + "!"));
    }

    static string L2ExecList(User u, long ordId) => string.Concat(u.L2Execs.Where(e => e.OrdId == ordId)
        .Select(e => string.Join("#", e.Id, N(e.Cnt), N(e.Px), e.BS > 0 ? "B" : "S", D(e.Date), 0, e.Stp) + "!"));

    // ---------------------------------------------------------------- the market: prices move, pending orders trigger
    static void Tick()
    {
        var now = DateTime.Now;
        foreach (var i in Instrs)
        {
            if (i.Day != now.Date) { i.ClosePx = i.Mid; i.OpenPx = i.Mid; i.Day = now.Date; i.Hi = 0; i.Lo = double.MaxValue; }
            if (Open(i, now) && Rnd.Next(2) == 0) i.Mid = Math.Max(Pip(i), i.Mid + Rnd.Next(-1, 2) * Pip(i));
            Quote(i); i.Hi = Math.Max(i.Hi, i.Ask); i.Lo = Math.Min(i.Lo, i.Bid);
            var m = now.Date.AddMinutes((int)now.TimeOfDay.TotalMinutes);
            if (!i.Bars.TryGetValue(m, out var b)) i.Bars[m] = b = new[] { i.Bid, i.Bid, i.Bid, i.Bid, 0 };
            b[1] = Math.Max(b[1], i.Bid); b[2] = Math.Min(b[2], i.Bid); b[3] = i.Bid; b[4]++;
        }
        foreach (var u in Users)
        {
            foreach (var o in u.Orders.Where(o => o.Status == 2).ToList())
            {
                if (o.Valid == 1 && o.Place.Date < now.Date) { o.Status = 4; o.TS = Ts(); Push(u, $"s{o.Id}#2#14#0"); Push(u, "u1"); continue; }
                if (o.Gat && now < o.ExecAt || !Open(o.I, now)) continue;
                double mkt = o.BS > 0 ? o.I.Ask : o.I.Bid;
                bool hit = o.Type switch
                {
                    1 => true, 2 => (mkt - o.P1) * o.BS <= 0, 3 => (mkt - o.P1) * o.BS >= 0, _ => mkt >= o.P1 || mkt <= o.P2
                };
                if (hit) Exec(u, o, mkt);
            }
            foreach (var p in u.Roots.Values.Where(p => p.Cnt != 0 && (p.Stop > 0 || p.Limit > 0)).Concat(u.Logs.Where(l => l.Cnt != 0 && (l.Stop > 0 || l.Limit > 0))).ToList())
            {
                if (p.Cnt == 0 || !Open(p.I, now)) continue;
                double mkt = p.Cnt > 0 ? p.I.Bid : p.I.Ask, dir = Math.Sign(p.Cnt);
                if (!(p.Stop > 0 && (mkt - p.Stop) * dir <= 0 || p.Limit > 0 && (mkt - p.Limit) * dir >= 0)) continue;
                var o = new Order
                {
                    Id = NewId(), I = p.I, Type = 1, Valid = 1, BS = -(int)dir, Cnt = Math.Abs(p.Cnt), P2 = mkt, Date = now, Place = now,
                    Hpi = u.Logs.Contains(p) ? p.Id : 0, Status = 1
                };
                u.Orders.Add(o);
                if (o.Hpi == 0) foreach (var l in u.Logs.Where(l => l.I == p.I)) l.Stop = l.Limit = 0;
                Exec(u, o, mkt);
            }
            foreach (var o in u.L2.Where(o => o.Status == 2 && Open(o.I, now)).ToList())
            {
                double best = BestLp(o.I, o.BS, 0);
                if ((best - o.ReqPx) * o.BS <= 0) L2Fill(u, o, best);
            }
            foreach (var n in u.Conds.Where(n => n.Status is 1 or 2).ToList())
            {
                var parent = n.Parent == 0 ? u.Orders.FirstOrDefault(o => o.Id == n.Root) : u.Orders.FirstOrDefault(o => o.Id == u.Conds.FirstOrDefault(x => x.Id == n.Parent)?.ExeId);
                var exe = u.Orders.FirstOrDefault(o => o.Id == n.ExeId);
                if (exe != null) { n.Status = exe.Status; continue; }
                if (parent == null) continue;
                if (parent.Status == 4) { n.Status = 4; continue; }
                if (parent.Status != 3) continue;
                var a = new Order
                {
                    Id = NewId(), I = n.I, Type = n.Type, Valid = 2, BS = n.BS, Cnt = n.Cnt, P1 = n.P1, P2 = n.P2, Date = now, Place = now, Status = 2, TS = Ts()
                };
                u.Orders.Add(a); n.ExeId = a.Id; n.Status = 2;
                if (a.Type == 1) Exec(u, a, a.BS > 0 ? a.I.Ask : a.I.Bid); else { Push(u, $"s{a.Id}#2#13#{P(a.P1, a.I)}"); Push(u, "u1"); }
            }
        }
    }
}
