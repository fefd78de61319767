' Each test runs one sync through the conduit as the HotSync manager joins it, against the stand-in
' handheld in a fresh current directory and the quote service stand-in on a free loopback port.
Public Class ConduitTests
    Implements IDisposable
    ''' <summary>
    ''' Prices are formatted with this culture so they keep a dot even while
    ''' FirstSyncStoresTheYearsHistoryAndTodaysQuote runs under de-DE.
    ''' </summary>
    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly utility As New PDDirectLib.PDUtilityClass

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "Handheld"))
        Directory.CreateDirectory(Path.Combine(folder, "data"))
        ' The Handheld folder, the data folder and the conduit's log are all found from the
        ' current directory, which is process-wide.
        Directory.SetCurrentDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is left first, as Windows will not delete a process's current directory.
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(folder, True)
    End Sub

    Private Sub StartQuotes(ByVal credentials As String)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Serve loops forever, so it runs on a background thread that does not keep the test
        ' process alive.
        Dim server As New Thread(Sub() QuoteServer.QuoteServer.Serve(listener, Path.Combine(folder, "data"), credentials)) With {.IsBackground = True}
        server.Start()
        ' Requests that use the default proxy now reach the server, which reads the full address
        ' from the request line.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
    End Sub

    ' One portfolio record as UnPack reads it; a name of Nothing leaves the name out of the field mask.
    Private Function Holding(ByVal name As String, ByVal symbol As String, ByVal download As Short) As Byte()
        Dim record(99) As Byte
        ' The mask is little-endian while later numbers are big-endian; 192 is 128 plus 64, so bit
        ' 128 marks a name present.
        Dim at = utility.WORDToByteArray(record, 0, False, If(name Is Nothing, 64, 192))
        If name IsNot Nothing Then at = utility.BSTRToByteArray(record, at, name)
        at = utility.BSTRToByteArray(record, at, symbol)
        ' shares is 10; the 8 skipped bytes stay zero where StkDBRecordType's two Single prices
        ' come.
        at = utility.DWORDToByteArray(record, at, True, 10) + 8
        ' The returned offset is the used length: for Apple and AAPL, 2 + 6 + 5 + 4 + 8 + 2 gives
        ' 27 bytes.
        Return record.Take(utility.WORDToByteArray(record, at, True, download)).ToArray()
    End Function

    Private Shared Sub Handheld(ByVal online As Boolean, ParamArray holdings As Byte()())
        ' Only the last of the 242 bytes is set; a 0 there turns online updates off, as
        ' OnlineUpdatesOffDownloadsNothing checks.
        Dim preference(241) As Byte
        preference(241) = If(online, 1, 0)
        File.WriteAllText("Handheld/PGBS.0.pref", BitConverter.ToString(preference).Replace("-", ""))
        File.WriteAllLines("Handheld/StockAnalyserDB.db", {"PGBS DATA"}.Concat(holdings.Select(Function(record, i) (i + 1).ToString + " 0 0 " + BitConverter.ToString(record).Replace("-", ""))))
    End Sub

    ' Writes the quote service's days for a symbol, each the given number of days ago, and returns them.
    Private Shared Function Days(ByVal symbol As String, ByVal price As Integer, ParamArray daysAgo As Integer()) As String()
        ' Prices derive from price plus the day's age, so days never repeat: price 100 and 3 days
        ' ago give 103.25, 103.75, 103, 103.5 and volume 5003.
        Dim lines = daysAgo.Select(Function(ago) String.Format(Invariant, "{0:yyyy-MM-dd},{1}.25,{1}.75,{1},{1}.5,{2}", Date.Today.AddDays(-ago), price + ago, 5000 + ago)).ToArray()
        File.WriteAllLines(Path.Combine("data", symbol + ".csv"), lines)
        Return lines
    End Function

    Private Shared Function Sync() As String
        Dim conduit As PDDirectLib.IPDClientNotify = CreateObject("StockAnalyserConduit.ConduitClass")
        conduit.BeginProcess()
        Return File.ReadAllText("StockAnalyserConduitLog.txt")
    End Function

    ' StockAnalyserDB1 by unique ID, each record read at the offsets the conduit's comments give:
    ' "symbol,yyyy-MM-dd,open,high,low,close,volume,status".
    Private Shared Function Stored() As Dictionary(Of Integer, String)
        Dim lines = File.ReadAllLines("Handheld/StockAnalyserDB1.db")
        Assert.Equal("PGBS HIST", lines(0))
        Return lines.Skip(1).Select(Function(line) line.Split(" "c)).ToDictionary(Function(fields) CInt(fields(0)), Function(fields) Decode(fields(3)))
    End Function

    Private Shared Function Decode(ByVal hex As String) As String
        Assert.Equal(47 * 2, hex.Length)
        Dim record = Enumerable.Range(0, 47).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        ' Words are read big-endian; each dword's bytes are reversed so BitConverter, on a
        ' little-endian PC, reads the big-endian value.
        Dim word = Function(at As Integer) record(at) * 256 + record(at + 1)
        Dim dword = Function(at As Integer) record.Skip(at).Take(4).Reverse().ToArray()
        ' Symbol in bytes 0 to 15, zero-padded; date words at 16, 18 and 20; four Single prices
        ' from 22; volume at 38; status at 42, giving a Days line between symbol and status.
        Return String.Format(Invariant, "{0},{1:0000}-{2:00}-{3:00},{4},{5},{6},{7},{8},{9}", Text.Encoding.ASCII.GetString(record, 0, 16).TrimEnd(ChrW(0)),
            word(16), word(18), word(20), BitConverter.ToSingle(dword(22), 0), BitConverter.ToSingle(dword(26), 0),
            BitConverter.ToSingle(dword(30), 0), BitConverter.ToSingle(dword(34), 0), BitConverter.ToInt32(dword(38), 0), record(42))
    End Function

    <Fact>
    Public Sub OnlineUpdatesOffDownloadsNothing()
        Handheld(False, Holding("Apple", "AAPL", 1))
        Assert.Contains("Intenet synchronization option is turned off", Sync())
        Assert.False(File.Exists("Handheld/StockAnalyserDB1.db"))
    End Sub

    <Fact>
    Public Sub FirstSyncStoresTheYearsHistoryAndTodaysQuote()
        StartQuotes(Nothing)
        Handheld(True, Holding("Apple", "AAPL", 1), Holding("Intl", "IBM", 0))
        ' Of AAPL's days 400, 3, 2 and 0 days ago only the last three come back, and IBM, whose
        ' download is 0, stores nothing.
        Dim lines = Days("AAPL", 100, 400, 3, 2, 0)
        Days("IBM", 200, 0)
        ' On a PC whose locale writes decimals with a comma, the service's prices still read with a dot.
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Sync()
        Thread.CurrentThread.CurrentCulture = culture
        Assert.Equal({"AAPL," + lines(1) + ",0", "AAPL," + lines(2) + ",0", "AAPL," + lines(3) + ",1"}, Stored().Values.OrderBy(Function(record) record))
    End Sub

    <Fact>
    Public Sub NextSyncResumesFromTheLastStoredDay()
        StartQuotes(Nothing)
        Handheld(True, Holding("Apple", "AAPL", 1))
        Dim before = Days("AAPL", 100, 3, 2, 1)
        Sync()
        ' The new prices show which records change: the 3-day-old one keeps the first run's
        ' values, the 2- and 1-day-old ones are rewritten under their IDs, and today's is appended
        ' as ID 4.
        Dim after = Days("AAPL", 200, 3, 2, 1, 0)
        Sync()
        Dim records = Stored()
        Assert.Equal(4, records.Count)
        Assert.Equal("AAPL," + before(0) + ",0", records(3))
        Assert.Equal("AAPL," + after(1) + ",0", records(2))
        Assert.Equal("AAPL," + after(2) + ",0", records(1))
        Assert.Equal("AAPL," + after(3) + ",1", records(4))
    End Sub

    <Fact>
    Public Sub ProxySignInIsAskedOnceAndUsed()
        StartQuotes("user:secret")
        Handheld(True, Holding("Apple", "AAPL", 1), Holding("Microsoft", "MSFT", 1))
        Days("AAPL", 100, 0)
        Days("MSFT", 200, 0)
        Dim dialogs = 0
        ' A Windows Forms timer ticks only while this thread pumps messages, which during Sync
        ' happens inside the modal sign-in dialog's loop.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' ToList copies the open forms first, since clicking OK closes
                                   ' the form and changes the collection being walked.
                                   For Each form In Application.OpenForms.OfType(Of CredentialForm)().ToList()
                                       dialogs += 1
                                       form.userBox.Text = "user"
                                       form.passBox.Text = "secret"
                                       form.AcceptButton.PerformClick()
                                   Next
                               End Sub
        timer.Start()
        Sync()
        timer.Stop()
        ' Two holdings but one dialog: the sign-in given for the first download serves the second.
        Assert.Equal(1, dialogs)
        Assert.Equal(2, Stored().Count)
    End Sub

    <Fact>
    Public Sub FailuresAreLoggedAndTheRestIsWritten()
        StartQuotes(Nothing)
        Handheld(True, Holding("Nowhere", "NONE", 1), Holding("Apple", "AAPL", 1))
        Dim lines = Days("AAPL", 100, 2, 1, 0)
        ' An older day with n/a prices cannot be parsed, while NONE has no data file and draws a
        ' 404.
        File.AppendAllLines("data/AAPL.csv", {Date.Today.AddDays(-5).ToString("yyyy-MM-dd", Invariant) + ",n/a,n/a,n/a,n/a,0"})
        Dim log = Sync()
        Assert.Contains("Expection:System.Net.WebException", log)
        Assert.Contains("Expection:System.FormatException", log)
        Assert.Equal({"AAPL," + lines(0) + ",0", "AAPL," + lines(1) + ",0", "AAPL," + lines(2) + ",1"}, Stored().Values.OrderBy(Function(record) record))
    End Sub

    <Fact>
    Public Sub HoldingWithOnlyASymbolDownloadsThatSymbol()
        StartQuotes(Nothing)
        Handheld(True, Holding(Nothing, "MSFT", 1))
        Dim lines = Days("MSFT", 100, 0)
        Sync()
        Assert.Equal({"MSFT," + lines(0) + ",1"}, Stored().Values)
    End Sub

    <Fact>
    Public Sub MissingPreferenceIsLoggedAndTheSyncEnds()
        ' No handheld files exist, so reading the PGBS preference fails; the log still ends with
        ' the end message.
        Dim log = Sync()
        Assert.Contains("Expection:", log)
        Assert.EndsWith("Stock Analyser Conduit Ended" + Environment.NewLine, log)
    End Sub
End Class
