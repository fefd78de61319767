' Stand-in for the quote service and the HTTP proxy in front of it. It listens on 127.0.0.1 as a proxy
' and answers the conduit's two CSV addresses from <data folder>/<SYMBOL>.csv, one line per trading day:
' yyyy-MM-dd,open,high,low,close,volume. Arguments: port, data folder, and optionally user:password,
' which the proxy then asks for with a 407.
Public Module QuoteServer
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Serve(listener, args(1), If(args.Length > 2, args(2), Nothing))
    End Sub

    ' Answers one request per connection, for as long as the listener runs.
    Public Sub Serve(ByVal listener As TcpListener, ByVal dataFolder As String, ByVal credentials As String)
        Dim wanted = "Proxy-Authorization: Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(If(credentials, "")))
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim requestLine = reader.ReadLine()
                Console.WriteLine(requestLine)
                Dim authorized = credentials Is Nothing
                Dim header = reader.ReadLine()
                Do While header <> ""
                    ' The header must match exactly, including the header name's case, though HTTP
                    ' treats header names as case-insensitive.
                    authorized = authorized OrElse header = wanted
                    header = reader.ReadLine()
                Loop
                Dim status = "200 OK", extra = "", body As String = Nothing
                If Not authorized Then
                    status = "407 Proxy Authentication Required"
                    extra = "Proxy-Authenticate: Basic realm=""quotes""" + vbCrLf
                Else
                    body = Answer(New Uri(requestLine.Split(" "c)(1)), dataFolder)
                    If body Is Nothing Then status = "404 Not Found"
                End If
                body = If(body, "")
                Dim writer As New StreamWriter(stream, New UTF8Encoding(False))
                writer.Write("HTTP/1.1 " + status + vbCrLf + extra + "Content-Type: text/csv" + vbCrLf + "Content-Length: " + body.Length.ToString + vbCrLf + "Connection: close" + vbCrLf + vbCrLf + body)
                writer.Flush()
            End Using
        Loop
    End Sub

    ' The CSV for a history or quote address, or Nothing for an unknown symbol or address.
    Private Function Answer(ByVal url As Uri, ByVal dataFolder As String) As String
        Dim query = url.Query.TrimStart("?"c).Split("&"c).Select(Function(pair) pair.Split("="c)).ToDictionary(Function(pair) pair(0), Function(pair) pair.ElementAtOrDefault(1))
        Dim dataFile = Path.Combine(dataFolder, query("s") + ".csv")
        If Not File.Exists(dataFile) Then Return Nothing
        Dim days = File.ReadAllLines(dataFile).Where(Function(line) line <> "").Select(Function(line) line.Split(","c)).OrderByDescending(Function(day) day(0)).ToList()
        Select Case url.Host + url.AbsolutePath
            Case "table.finance.yahoo.com/table.csv"
                Dim first = New Date(CInt(query("c")), CInt(query("a")) + 1, CInt(query("b"))).ToString("yyyy-MM-dd")
                Dim last = New Date(CInt(query("f")), CInt(query("d")) + 1, CInt(query("e"))).ToString("yyyy-MM-dd")
                ' Adj Close is copied from the close, day(4), so it never differs from Close in
                ' this stub, unlike Yahoo's history, where it is adjusted for splits and
                ' dividends.
                Return "Date,Open,High,Low,Close,Volume,Adj Close" + vbLf + String.Concat(days.Where(Function(day) day(0) >= first AndAlso day(0) <= last).Select(Function(day) String.Join(",", day) + "," + day(4) + vbLf))
            Case "finance.yahoo.com/d/quotes.csv"
                Dim latest = days(0)
                Dim before = If(days.Count > 1, days(1), latest)
                ' The trade time t1 is fixed at 4:00pm in this stub, whereas Yahoo reported the
                ' last trade's time.
                Dim fields As New Dictionary(Of String, String) From {
                    {"s", query("s")}, {"l1", latest(4)}, {"d1", Date.ParseExact(latest(0), "yyyy-MM-dd", Invariant).ToString("M/d/yyyy", Invariant)},
                    {"t1", "4:00pm"}, {"c1", (Decimal.Parse(latest(4), Invariant) - Decimal.Parse(before(4), Invariant)).ToString(Invariant)},
                    {"o", latest(1)}, {"h", latest(2)}, {"g", latest(3)}, {"v", latest(5)}}
                Return String.Join(",", Regex.Matches(query("f"), "[a-z]\d?").Cast(Of Match)().Select(Function(field) fields(field.Value))) + vbLf
        End Select
        Return Nothing
    End Function
End Module
