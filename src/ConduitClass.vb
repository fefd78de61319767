' Acts as a COM conduit that, when a preference value allows it, walks the portfolio database and,
' for each record marked for download, fetches daily price history and the current quote as CSV
' over HTTP and writes them into a second, history database. BeginProcess calls Main, which resets
' the shared state: the log writer, the two SortedLists, the lazily opened history adapter and the
' cached proxy credential. For each symbol, UpdateStockData first fills the lists from the history
' database through InitRecordSortList, then GetDataByCode and GetTodayDataByCode pack CSV lines
' into 47-byte records. Before each write they look up the date's existing record ID through
' GetRecordId, so a date already stored is written back under that ID. Errors are logged to the
' text file, and a failure on one symbol does not stop the loop over the others.
Imports PDStandardLib
Imports PDDirectLib
Imports System.IO
Imports System.Net
Imports System.Globalization

<ComClass(ConduitClass.ClassId, ConduitClass.InterfaceId, ConduitClass.EventsId)> _
Public Class ConduitClass
    Implements PDDirectLib.IPDClientNotify
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to locate and use this
    ' component.

    Public Const ClassId As String = "EBED85B8-296F-4692-9A51-F71E6404EC2C"
    Public Const InterfaceId As String = "B6D05AF3-C8C8-4FBB-8BF2-627D8CFA7CC5"
    Public Const EventsId As String = "219E455E-565A-418D-9A08-09ECBD0879D7"
#End Region
#Region "Public function"
    ''' <summary>
    ''' Maps the key symbol + year + "-" + month + "-" + day to a history record ID; the parts are
    ''' not zero padded, so month 3, day 5 gives a key ending in "-3-5". It is shared by GetRecordId
    ''' and every writer, and the readers only load it while it is empty.
    ''' </summary>
    Private dbRecordList As SortedList
    ''' <summary>
    ''' Maps each symbol to the newest date of its history records that carry status byte 0.
    ''' UpdateStockData uses this date as the start of the next history download.
    ''' </summary>
    Private dbSymbolList As SortedList
    ''' <summary>
    ''' History database adapter, opened or created on first use and then reused for every symbol in
    ''' one Main run.
    ''' </summary>
    Private pdDB1RecAdapter As PDStandardLib.PDRecordAdapter
    Private logFile As StreamWriter
    ''' <summary>
    ''' Proxy login captured after a proxy-authentication failure; it is reused for later history
    ''' requests until Main resets it.
    ''' </summary>
    Private credential As NetworkCredential
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Main()
        Dim attr As PDStandardLib.ERecordAttributes
        Dim currentDatabaseInstance As Integer
        Dim currentIdentifier As Integer
        Dim dbObj As PDStandardLib.PDRecordAdapter
        Dim recId As Object
        Dim recInfo As Object
        Dim recObj As PDDirectLib.PDUtility
        Dim systemAdapter As PDDirectLib.PDSystemAdapter
        Dim onlineUpdates As Short
        Dim preference As Object
        Dim syncPref As Integer
        Dim record As StkDBRecordType
        ' Opens the log at a relative path with append set to False, so each run replaces the
        ' previous log.
        logFile = New System.IO.StreamWriter("StockAnalyserConduitLog.txt", False)
        logFile.WriteLine(Date.Now.ToString + " Stock Analyser Conduit Started")
        dbRecordList = New SortedList()
        dbSymbolList = New SortedList()
        pdDB1RecAdapter = Nothing
        credential = Nothing
        Dim databaseQuery As PDDirectLib.PDDatabaseQuery = New PDDirectLib.PDDatabaseQueryClass
        Try
            systemAdapter = New PDDirectLib.PDSystemAdapterClass
            recObj = New PDDirectLib.PDUtilityClass
            preference = systemAdapter.ReadAppPreference("PGBS", 0, True, syncPref)

            ' Reads the WORD at offset 240 of the preference bytes; only the value 1 enables
            ' downloading.
            recObj.ByteArrayToWORD(preference, 240, True, onlineUpdates)

            If onlineUpdates = 1 Then
                dbObj = databaseQuery.OpenRecordDatabase("StockAnalyserDB", "PDDirect.PDRecordAdapter", CType(208, PDDirectLib.EAccessModes))
                dbObj.IterationIndex = 0
                ' Reads the first record before the loop; EOF is tested after each ReadNext, so
                ' the data from the read that sets EOF is never unpacked.
                recInfo = dbObj.ReadNext(currentIdentifier, recId, currentDatabaseInstance, attr)
                Do While (Not dbObj.EOF)
                    record = UnPack(recInfo)
                    ' Only portfolio records whose download field is 1 are fetched; all others are
                    ' skipped.
                    If record.download = 1 Then
                        UpdateStockData(record)
                    End If
                    recInfo = dbObj.ReadNext(currentIdentifier, recId, currentDatabaseInstance, attr)
                Loop
            Else
                logFile.WriteLine(Date.Now.ToString + " Intenet synchronization option is turned off in the user preference.")
            End If
        Catch ex As Exception
            logFile.WriteLine(Date.Now.ToString + " Expection:" + ex.ToString)
        End Try
        logFile.WriteLine(Date.Now.ToString + " Stock Analyser Conduit Ended")
        logFile.Close()
    End Sub

    Private Sub UpdateStockData(ByVal record As StkDBRecordType)
        Dim databaseQuery As PDDirectLib.PDDatabaseQuery
        Try
            databaseQuery = New PDDirectLib.PDDatabaseQueryClass
            ' If opening fails for any reason, the database is created with the same name and
            ' access mode instead.
            If pdDB1RecAdapter Is Nothing Then
                Try
                    pdDB1RecAdapter = databaseQuery.OpenRecordDatabase("StockAnalyserDB1", "PDDirect.PDRecordAdapter", CType(208, PDDirectLib.EAccessModes))
                Catch exc As Exception
                    pdDB1RecAdapter = databaseQuery.CreateRecordDatabase("StockAnalyserDB1", "PDDirect.PDRecordAdapter", "PGBS", "HIST", CType(208, PDDirectLib.EAccessModes), 0, 1, 0)
                End Try
            End If

            ' put data into record list
            InitRecordSortList(pdDB1RecAdapter)
            ' A symbol with stored history is re-fetched from its newest status-0 date, which is
            ' downloaded again and rewritten under its existing ID. An unseen symbol gets one year
            ' of history.
            If dbSymbolList.Contains(record.symbol) Then
                GetDataByCode(pdDB1RecAdapter, record.symbol, CDate(dbSymbolList.Item(record.symbol)), Date.Today)
            Else
                GetDataByCode(pdDB1RecAdapter, record.symbol, Date.Today.AddYears(-1), Date.Today)
            End If
            ' Runs after the history download, so a status-1 quote for today replaces any history
            ' row for the same date.
            GetTodayDataByCode(pdDB1RecAdapter, record.symbol)
        Catch ex As Exception
            logFile.WriteLine(Date.Now.ToString + " Expection:" + ex.ToString)
        End Try
    End Sub

    Private Sub InitRecordSortList(ByVal recordAdapter As PDStandardLib.PDRecordAdapter)
        Dim attr As PDStandardLib.ERecordAttributes
        Dim recUniqueID As Object
        Dim currDBInst As Integer
        Dim currIter As Integer
        Dim day As Short
        Dim dt As DateTime
        Dim dtt As DateTime
        Dim month As Short
        Dim len As Integer
        Dim name As String
        Dim newRec As Object
        Dim status As Byte
        Dim year As Short
        Dim recObj As PDDirectLib.PDUtility = New PDDirectLib.PDUtilityClass
        ' Scanning happens only when no keys are loaded, which in practice means once per Main
        ' run.
        If (dbRecordList.Count = 0) Then
            recordAdapter.IterationIndex = 0
            Try
                newRec = recordAdapter.ReadNext(currIter, recUniqueID, currDBInst, attr)

                Do While (Not recordAdapter.EOF)
                    len = 0
                    ' The symbol occupies bytes 0 to 15; len is then forced to 16 so the date
                    ' fields are read from fixed offsets whatever the string read returned.
                    len = recObj.ByteArrayToBSTR(newRec, len, 16, name)
                    len = 16
                    len = recObj.ByteArrayToWORD(newRec, len, True, year)
                    len = recObj.ByteArrayToWORD(newRec, len, True, month)
                    len = recObj.ByteArrayToWORD(newRec, len, True, day)

                    ' If each WORD read returns the next offset, len is 22 here, and len + 20 is
                    ' 42, the status byte that both writers set.
                    status = newRec(len + 20)

                    Try
                        ' A duplicate key makes SortedList.Add throw; the empty catch keeps the
                        ' first record ID seen for that symbol and date.
                        dbRecordList.Add(name + year.ToString + "-" + month.ToString + "-" + day.ToString, recUniqueID)
                    Catch ex As Exception

                    End Try

                    dtt = New System.DateTime(year, month, day)
                    dt = dtt
                    ' Only status-0 records update the newest date, so today's status-1 quote
                    ' never moves the start of the next history download.
                    If dbSymbolList.Contains(name) Then
                        dtt = dbSymbolList.Item(name)
                        If dt > dtt Then
                            If status = 0 Then
                                dbSymbolList(name) = New System.DateTime(year, month, day)
                            End If
                        End If
                    Else
                        If status = 0 Then
                            dbSymbolList.Add(name, New System.DateTime(year, month, day))
                        End If
                    End If

                    newRec = recordAdapter.ReadNext(currIter, recUniqueID, currDBInst, attr)
                Loop
            Catch ex As Exception
                ' Any read or date error stops the scan here, leaving both lists only partly
                ' filled for the rest of the run.
                logFile.WriteLine(Date.Now.ToString + " Expection:" + ex.ToString)
                Exit Sub
            End Try
        End If
    End Sub

    Private Sub GetDataByCode(ByVal recordAdapter As PDStandardLib.PDRecordAdapter, ByVal sStockCode As String, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime)
        Dim sContent As String
        Dim ci As CultureInfo = New CultureInfo("en-US")
        Dim proxy As WebProxy = Nothing
        logFile.WriteLine(Date.Now.ToString + " Start getting data of symbol " + sStockCode)
        proxy = GlobalProxySelection.Select
        ' Months are sent as Month - 1, so month 3 is sent as 2; days and years are sent
        ' unchanged.
        Dim url As String = "http://table.finance.yahoo.com/table.csv?s=" + sStockCode.ToString() + "&a=" + (dStartDate.Month - 1).ToString() + "&b=" + dStartDate.Day.ToString() + "&c=" + dStartDate.Year.ToString() + "&d=" + (dEndDate.Month - 1).ToString() + "&e=" + dEndDate.Day.ToString() + "&f=" + dEndDate.Year.ToString() + "&g=d&ignore=.csv"
        Dim req As WebRequest = WebRequest.Create(url)
        If Not proxy Is Nothing Then
            req.Proxy = proxy
        End If
        If Not credential Is Nothing Then
            ' The stored credential is attached to whatever proxy the request carries.
            req.Proxy.Credentials = credential
        End If
        Dim response As WebResponse
        Try
            response = req.GetResponse()
        Catch exception As WebException
            Dim e As WebException = exception
            Dim errorResponse As HttpWebResponse = CType(e.Response, HttpWebResponse)
            ' Only a 407 from the proxy prompts for a login. The retry is outside the Try, so a
            ' second failure propagates to UpdateStockData's handler, as does any other web error
            ' rethrown below.
            If errorResponse IsNot Nothing AndAlso errorResponse.StatusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                Dim cf As CredentialForm = New CredentialForm
                cf.ShowDialog()
                credential = New NetworkCredential(cf.userBox.Text, cf.passBox.Text)

                req = WebRequest.Create(url)
                req.Proxy = proxy
                req.Proxy.Credentials = credential
                response = req.GetResponse()
            Else
                Throw e
            End If
        End Try
        Dim read As StreamReader = New StreamReader(response.GetResponseStream())
        ' The first line is discarded as a header; the loop starts with the second line.
        sContent = read.ReadLine()
        sContent = read.ReadLine()
        ' Bounds 0 to 46 give 47 bytes: symbol at 0, year 16, month 18, day 20, open 22, high 26,
        ' low 30, close 34, volume 38, status 42. The same array is refilled for each CSV line.
        Dim recArray(46) As Byte
        Dim recObj As PDDirectLib.PDUtility = New PDDirectLib.PDUtilityClass
        While (sContent IsNot Nothing)
            Dim datas() As String = sContent.Split(","c)
            Try
                ' Symbols are cut to 15 characters so the string fits before the year at offset
                ' 16.
                If sStockCode.Length > 15 Then
                    recObj.BSTRToByteArray(recArray, 0, sStockCode.Substring(0, 15))
                Else
                    recObj.BSTRToByteArray(recArray, 0, sStockCode)
                End If

                Dim y As Short = Convert.ToDateTime(datas(0), ci).Year
                Dim start As Integer = 16
                recObj.WORDToByteArray(recArray, start, True, y)
                start = start + 2

                Dim m As Short = Convert.ToDateTime(datas(0), ci).Month
                recObj.WORDToByteArray(recArray, start, True, m)

                start = start + 2

                Dim d As Short = Convert.ToDateTime(datas(0), ci).Day
                recObj.WORDToByteArray(recArray, start, True, d)

                start = start + 2

                Dim op As Decimal = Convert.ToSingle(datas(1), ci)
                ' The value is narrowed to Single and its bit pattern is reinterpreted as Int32,
                ' so the DWORD holds the raw float bits that UnPack decodes with
                ' BitConverter.ToSingle.
                recObj.DWORDToByteArray(recArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(op)), 0))

                start = start + 4

                Dim hi As Decimal = Convert.ToSingle(datas(2), ci)
                recObj.DWORDToByteArray(recArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(hi)), 0))
                start = start + 4

                Dim lo As Decimal = Convert.ToSingle(datas(3), ci)
                recObj.DWORDToByteArray(recArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(lo)), 0))

                start = start + 4

                Dim cl As Decimal = Convert.ToSingle(datas(4), ci)
                recObj.DWORDToByteArray(recArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(cl)), 0))

                start = start + 4

                Dim vol As UInt32 = Convert.ToUInt32(datas(5))
                ' The UInt32 bits are passed on as Int32, so volumes above Int32.MaxValue keep
                ' their bit pattern instead of overflowing.
                recObj.DWORDToByteArray(recArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(vol), 0))
                start = start + 4

                ' Status 0 marks a history row; InitRecordSortList only uses these rows to find
                ' the resume date.
                recArray(start) = 0

                Dim recordId As Object = GetRecordId(recordAdapter, Convert.ToDateTime(datas(0), ci), sStockCode)
                recordAdapter.Write(recordId, 0, 0, recArray)

                Try
                    dbRecordList.Add(sStockCode + y.ToString + "-" + m.ToString + "-" + d.ToString, recordId)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                ' A malformed line is logged and skipped; the remaining lines are still processed.
                logFile.WriteLine(Date.Now.ToString + " Expection:" + ex.ToString)
            End Try
            sContent = read.ReadLine()
        End While
        response.Close()
        logFile.WriteLine(Date.Now.ToString + " End getting data of symbol " + sStockCode)
    End Sub

    Private Function UnPack(ByVal packedRecord As Object) As StkDBRecordType
        Dim fieldMask As Short
        Dim len As Integer = 0
        Dim recObj As PDDirectLib.PDUtility = New PDDirectLib.PDUtilityClass
        ' The leading WORD is a bit mask: bit 128 gates the name string and bit 64 gates the
        ' symbol string. Fields whose bit is clear keep their defaults.
        len = recObj.ByteArrayToWORD(packedRecord, len, False, fieldMask)

        Dim record As StkDBRecordType = New StkDBRecordType
        If (fieldMask And 128) > 0 Then
            len = recObj.ByteArrayToBSTR(packedRecord, len, 32767, record.name)
        End If

        If (fieldMask And 64) > 0 Then
            len = recObj.ByteArrayToBSTR(packedRecord, len, 32767, record.symbol)
        End If

        Dim tmpDownload As Short
        Dim tmpl As Integer
        ' Shares, price, market price and the download flag follow at fixed positions after the
        ' optional strings, each read at the offset returned by the previous read.
        len = recObj.ByteArrayToDWORD(packedRecord, len, True, tmpl)
        record.shares = Convert.ToUInt32(tmpl)

        len = recObj.ByteArrayToDWORD(packedRecord, len, True, tmpl)
        record.price = BitConverter.ToSingle(BitConverter.GetBytes(tmpl), 0)

        len = recObj.ByteArrayToDWORD(packedRecord, len, True, tmpl)
        record.market_price = BitConverter.ToSingle(BitConverter.GetBytes(tmpl), 0)

        len = recObj.ByteArrayToWORD(packedRecord, len, True, tmpDownload)
        record.download = tmpDownload

        Return record
    End Function

    Private Sub GetTodayDataByCode(ByVal recordAdapter As PDStandardLib.PDRecordAdapter, ByVal sStockCode As String)
        Dim sContent As String
        Dim ci As CultureInfo = New CultureInfo("en-US")
        Dim proxy As WebProxy = Nothing
        proxy = GlobalProxySelection.Select
        ' Unlike the history request, this one attaches no stored credential and has no retry on
        ' proxy authentication.
        Dim url As String = "http://finance.yahoo.com/d/quotes.csv?s=" + sStockCode + "&f=sl1d1t1c1ohgv&e=.csv"
        Dim req As WebRequest = WebRequest.Create(url)
        If Not proxy Is Nothing Then
            req.Proxy = proxy
        End If
        ' GetResponse sits outside the Try, so a failed request skips the Finally and propagates
        ' to UpdateStockData's handler.
        Dim response As WebResponse = req.GetResponse()
        Try
            Dim read As StreamReader = New StreamReader(response.GetResponseStream())
            sContent = read.ReadLine()
            Dim recArray(46) As Byte
            Dim myArray As Object
            myArray = recArray

            Dim recObj As PDDirectLib.PDUtility = New PDDirectLib.PDUtilityClass
            If sContent IsNot Nothing Then
                Dim data() As String = sContent.Split(","c)
                If sStockCode.Length > 15 Then
                    recObj.BSTRToByteArray(myArray, 0, sStockCode.Substring(0, 15))
                Else
                    recObj.BSTRToByteArray(myArray, 0, sStockCode)
                End If

                Dim y As Short = Convert.ToDateTime(data(2), ci).Year
                Dim start As Integer = 16
                recObj.WORDToByteArray(myArray, start, True, y)
                start = start + 2


                Dim m As Short = Convert.ToDateTime(data(2), ci).Month
                recObj.WORDToByteArray(myArray, start, True, m)

                start = start + 2

                Dim d As Short = Convert.ToDateTime(data(2), ci).Day
                recObj.WORDToByteArray(myArray, start, True, d)

                start = start + 2

                ' Field 1 is taken as the price; it is the fallback for any missing or unparsable
                ' high, low or close.
                Dim op As Decimal = Convert.ToSingle(data(1), ci)
                Dim hi As Decimal
                Dim lo As Decimal
                Dim cl As Decimal
                Try
                    hi = Convert.ToSingle(data(5), ci)
                Catch ex As Exception
                    hi = op
                End Try
                ' Values are written in the order high, low, close, then the field 1 price at
                ' offset 34, filling the same four slots from offset 22.
                recObj.DWORDToByteArray(myArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(hi)), 0))
                start = start + 4
                Try
                    lo = Convert.ToSingle(data(6), ci)
                Catch ex As Exception
                    lo = op
                End Try
                recObj.DWORDToByteArray(myArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(lo)), 0))

                start = start + 4
                Try
                    cl = Convert.ToSingle(data(7), ci)
                Catch ex As Exception
                    cl = op
                End Try
                recObj.DWORDToByteArray(myArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(cl)), 0))

                start = start + 4

                recObj.DWORDToByteArray(myArray, start, True, BitConverter.ToInt32(BitConverter.GetBytes(Convert.ToSingle(op)), 0))

                start = start + 4

                Dim vol As Int32
                Try
                    vol = Convert.ToInt32(data(8))
                Catch ex As Exception
                    ' A missing or unparsable volume is stored as 0 instead of failing the whole
                    ' quote.
                    vol = 0
                End Try
                recObj.DWORDToByteArray(myArray, start, True, vol)

                start = start + 4

                ' Status 1 marks today's quote, which InitRecordSortList leaves out of the resume
                ' date.
                myArray(start) = 1

                ' Reusing the ID for this date means a second run on the same day writes back the
                ' quote row stored by the first run.
                Dim recordId As Object = GetRecordId(recordAdapter, Convert.ToDateTime(data(2), ci), sStockCode)
                recordAdapter.Write(recordId, 0, 0, myArray)
                Try
                    dbRecordList.Add(sStockCode + y.ToString + "-" + m.ToString + "-" + d.ToString, recordId)
                Catch ex As Exception

                End Try
            End If
        Finally
            response.Close()
        End Try
    End Sub
    Private Function GetRecordId(ByVal recordAdapter As PDStandardLib.PDRecordAdapter, ByVal dDate As DateTime, ByVal sSymbol As String) As Object
        ' The key is built the same way as in every Add, without zero padding, so lookups match
        ' the stored keys.
        If dbRecordList.Contains(sSymbol + dDate.Year.ToString + "-" + dDate.Month.ToString + "-" + dDate.Day.ToString) Then
            Return dbRecordList.Item(sSymbol + dDate.Year.ToString + "-" + dDate.Month.ToString + "-" + dDate.Day.ToString)
        Else
            ' An unknown date yields VariantType.Empty, which the writers pass to Write in place
            ' of an existing record ID.
            Return VariantType.Empty
        End If
    End Function
    Public Function BeginProcess() As Boolean Implements PDDirectLib.IPDClientNotify.BeginProcess
        ' The function has no Return, so it yields False whatever Main does; Main logs its own
        ' exceptions.
        Main()
    End Function
    Public Function GetConduitInfo(ByVal infoType As PDDirectLib.EGetConduitInfo, ByVal dwCreatorId As Integer, ByVal dwUserId As Integer, ByVal bstrUserName As String) As Object Implements PDDirectLib.IPDClientNotify.GetConduitInfo

        ' Returns Nothing for every info type.
        Return Nothing
    End Function

    Public Sub CfgConduit(ByVal nCreatorId As Integer, ByVal nUserId As Integer, ByVal bstrUserName As String, ByVal bstrPathName As String, ByRef nSyncPerm As Integer, ByRef nSyncTemp As Integer, ByRef nSyncNew As Integer, ByRef nSyncPref As Integer)


    End Sub

    Public Sub ConfigureConduit(ByVal pPathName As String, ByVal pRegistry As String, ByRef nSyncPref As Integer, ByRef nSyncType As Integer)

    End Sub
#End Region

End Class
