' Runs each job through the main window as a user does: fill in the inputs, click Start, and watch
' itemdata2 and the posts. The tests share the program's state, so they sit in one class and never
' run in parallel.
Public Class ExtractionTests
    Implements IDisposable

    ''' <summary>
    ''' Path of the CSV workbook the extraction reads; it lives in this test's own temporary folder
    ''' and is rewritten whenever a test changes cells while extraction runs.
    ''' </summary>
    Private ReadOnly workbook As String
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own window,
    ''' folder and database.
    ''' </summary>
    Private ReadOnly form As New frmExcel2Access

    Public Sub New()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        ' Records opens "itemdata.db" by a relative path, so moving the current directory here
        ' gives each test an empty database with no itemdata2.
        Environment.CurrentDirectory = folder
        workbook = IO.Path.Combine(folder, "book.csv")
        ' Under the header on row 1 these two rows are sheet rows 2 and 3, which matches the
        ' window's default range A2:F3.
        WriteBook("ABC,10,20,30,40,50", "XYZ,1.5,2.5,3.5,4.5,5.5")
        ' The extraction finds the workbook through this variable; the no-workbook test clears it.
        Environment.SetEnvironmentVariable("EXCEL_WORKBOOK", workbook)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stop, then wait until Start_ExtractClass is cleared, so the next test never starts while
        ' this test's worker is still running against shared state.
        form.btnStop.PerformClick()
        WaitFor(Function() Start_ExtractClass Is Nothing)
        form.Close()
        ' scon is not declared in this class; it is closed and cleared here so the next test does
        ' not reuse one left from this folder.
        If scon IsNot Nothing Then scon.Close()
        scon = Nothing
        ' Nothing restores the default culture for new threads after the test that sets de-DE.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
    End Sub

    Private Sub WriteBook(ByVal ParamArray rows() As String)
        ' The whole file is overwritten each time, so a later call replaces every row that the
        ' running extraction sees.
        IO.File.WriteAllLines(workbook, {"name,a,b,c,d,e"}.Concat(rows))
    End Sub

    ' Clicks Start with the window's range, A2:F3 with 2 rows and 6 columns unless the test set
    ' another, and the given settings.
    Private Sub StartExtraction(ByVal refreshTime As Integer, Optional ByVal url1 As String = "", Optional ByVal url2 As String = "", Optional ByVal post As Boolean = False)
        form.numRefreshTime.Value = refreshTime
        form.txtURL1.Text = url1
        form.txtURL2.Text = url2
        form.chkPost.Checked = post
        ' PerformClick runs the Start handler on this thread before returning.
        form.btnStart.PerformClick()
    End Sub

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        While Not condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            ' The window lives on this thread, so without DoEvents its timer, its handlers and any
            ' message box would never run while the test waits.
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ' The records of itemdata2 by item name, each as its columns; empty while the table is missing
    ' or locked.
    Private Function Records() As Dictionary(Of String, Object())
        Dim found As New Dictionary(Of String, Object())
        Try
            ' The columns come back as the name at 0, then a value and status pair for each of 15
            ' sheet columns, and UpdateRow at 31. For example, sheet column 16 (P) maps to 29 and
            ' 30.
            Using connection As New SQLiteConnection("Data Source=itemdata.db"), command As New SQLiteCommand("select " & part_query & ",UpdateRow from itemdata2", connection)
                connection.Open()
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        ' Rows are keyed by the name in column 0, and a repeated name keeps the
                        ' last row.
                        found(reader.GetString(0)) = row
                    End While
                End Using
            End Using
        Catch ex As SQLiteException
        End Try
        Return found
    End Function

    ' Waits for the first pass, which inserts both rows, then for the second, which leaves them clean.
    Private Function WaitForSecondPass() As Dictionary(Of String, Object())
        WaitFor(Function() Records().Count = 2)
        ' UpdateRow is 1 just after the first pass inserts a row, and 0 after a pass that finds
        ' nothing changed.
        WaitFor(Function() Records().Values.All(Function(r) CInt(r(31)) = 0))
        Return Records()
    End Function

    <Fact>
    Public Sub MainWindowOpensWithEveryInput()
        Assert.True(form.Visible)
        Assert.Equal(15, form.chkCols.CheckedItems.Count)
        Assert.Equal(5D, form.numCols.Minimum)
        Assert.Equal(16D, form.numCols.Maximum)
        Assert.Equal("Extraction stopped", form.lblStatus.Text)
    End Sub

    <Fact>
    Public Sub FirstPassStoresEveryRowAndNextPassLeavesThemClean()
        ' Post is on with no URL 1: nothing is posted and extraction goes on. The machine's
        ' culture writes 1.5 as "1,5".
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        StartExtraction(1000, post:=True)
        WaitFor(Function() Records().Count = 2)
        Dim first = Records()
        ' Take(11) is the name plus five value and status pairs. 1.5 must come back as 1.5, not
        ' 15, even though the thread culture writes it as "1,5".
        Assert.Equal(New Object() {"XYZ", 1.5, 2L, 2.5, 2L, 3.5, 2L, 4.5, 2L, 5.5, 2L}, first("XYZ").Take(11))
        Assert.Equal(10.0, first("ABC")(1))
        Assert.All(first.Values, Sub(r) Assert.Equal(1L, r(31)))
        ' k from 1 to 15 covers status indexes 2 to 30, so columns beyond the six in the range
        ' carry status 2 as well.
        Assert.All(first.Values, Sub(r) Assert.All(Enumerable.Range(1, 15), Sub(k) Assert.Equal(2L, r(2 * k))))
        WaitForSecondPass()
    End Sub

    <Fact>
    Public Sub ChangedCellsGetTheirStatusAndMarkTheRow()
        ' Sheet column 6 (e) is not watched.
        form.chkCols.SetItemChecked(4, False)
        StartExtraction(1000)
        WaitForSecondPass()
        WriteBook("ABC,10,25,20,40,50", "XYZ,1.5,2.5,3.5,4.5,9")
        WaitFor(Function() CInt(Records()("ABC")(31)) = 1)
        Dim changed = Records()
        ' Skip(3).Take(4) is the value and status of column b, then the value and status of column
        ' c.
        Assert.Equal(New Object() {25.0, 1L, 20.0, 0L}, changed("ABC").Skip(3).Take(4))
        ' The unwatched column e still stores its new value, but its status stays 2 and XYZ's
        ' UpdateRow stays 0.
        Assert.Equal(9.0, changed("XYZ")(9))
        Assert.Equal(2L, changed("XYZ")(10))
        Assert.Equal(0L, changed("XYZ")(31))
    End Sub

    <Fact>
    Public Sub TheLastOfSixteenColumnsIsComparedToo()
        ' Fifteen values plus the name make 16 columns, A to P, which is why the range ends at P3.
        Dim values As String = String.Join(",", Enumerable.Range(1, 15))
        WriteBook("ABC," & values, "XYZ," & values)
        form.txtEndRange.Text = "P3"
        form.numCols.Value = 16
        StartExtraction(500)
        Assert.Equal(2L, WaitForSecondPass()("ABC")(30))
        ' ",15" occurs only at the end of "1,2,...,15", so only sheet column 16 changes.
        WriteBook("ABC," & values.Replace(",15", ",99"), "XYZ," & values)
        WaitFor(Function() CInt(Records()("ABC")(31)) = 1)
        Assert.Equal(New Object() {99.0, 1L}, Records()("ABC").Skip(29).Take(2))
    End Sub

    <Fact>
    Public Sub FromTheSecondPassOnChangedRowsArePostedToBothUrls()
        Dim listener As New System.Net.HttpListener
        Dim port As Integer = New Random().Next(20000, 40000)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim posts As New Concurrent.ConcurrentQueue(Of String)
        Dim receiver As New Threading.Thread(
            Sub()
                Try
                    Do
                        ' GetContext blocks until a request arrives. Closing the listener in
                        ' Finally makes it throw, and the catch ends the thread.
                        Dim context = listener.GetContext()
                        Using reader As New IO.StreamReader(context.Request.InputStream)
                            ' An empty body leaves just the path and a space, such as "/a/ ".
                            posts.Enqueue(context.Request.Url.AbsolutePath & " " & reader.ReadToEnd())
                        End Using
                        context.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        receiver.Start()
        Try
            StartExtraction(500, "http://127.0.0.1:" & port & "/a/", "http://127.0.0.1:" & port & "/b/", True)
            ' The first pass posts nothing; the second posts an empty message, nothing having changed.
            WaitFor(Function() posts.Count >= 2)
            Assert.Equal({"/a/ ", "/b/ "}, posts.Take(2))
            WriteBook("ABC,10,20,30,40,50", "XYZ,1.5,2.5,3.5,4.5,7")
            WaitFor(Function() posts.Where(Function(p) p.Contains("XYZ")).Count() >= 2)
            Dim sent = posts.Where(Function(p) p.Contains("XYZ")).Take(2).ToArray()
            ' The posted line is the name, then value and status pairs: four unchanged pairs with
            ' status 2, the changed e with 7 and 1, then ten pairs " 0 2" for sheet columns 7 to
            ' 16.
            Dim line As String = "XYZ 1.5 2 2.5 2 3.5 2 4.5 2 7 1" & String.Concat(Enumerable.Repeat(" 0 2", 10)) & vbLf
            Assert.Equal({"/a/ " & line, "/b/ " & line}, sent)
            Assert.Equal(31, line.Trim().Split(" "c).Length)
        Finally
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FailedPostLeavesExtractionRunning()
        ' Port 9 on the loopback address is expected to refuse the connection, so every post
        ' fails.
        StartExtraction(500, "http://127.0.0.1:9/", post:=True)
        WaitForSecondPass()
        WriteBook("ABC,11,20,30,40,50", "XYZ,1.5,2.5,3.5,4.5,5.5")
        WaitFor(Function() Records()("ABC")(1) = 11.0)
        Assert.True(thr_ExtractClass.IsAlive)
    End Sub

    <Fact>
    Public Sub StatusLineShowsTheRateWhileRunningAndStoppedAfterStop()
        StartExtraction(200)
        ' About 300 passes a minute at 200 ms; the timer on the window updates the line.
        WaitFor(Function() form.lblStatus.Text.StartsWith("Extraction running: ") AndAlso Val(form.lblStatus.Text.Substring(20)) > 150)
        form.btnStop.PerformClick()
        Assert.Equal("Extraction stopped", form.lblStatus.Text)
    End Sub

    <Fact>
    Public Sub StopEndsTheWorkerAndStartMakesAFreshOne()
        StartExtraction(1000)
        WaitFor(Function() Records().Count = 2)
        Dim worker As Threading.Thread = thr_ExtractClass
        form.btnStop.PerformClick()
        ' Stop must clear both shared references and let the old thread end before Start is tried
        ' again.
        WaitFor(Function() Start_ExtractClass Is Nothing AndAlso thr_ExtractClass Is Nothing AndAlso Not worker.IsAlive)
        form.btnStart.PerformClick()
        Assert.NotNull(Start_ExtractClass)
        Assert.True(thr_ExtractClass.IsAlive)
    End Sub

    <Fact>
    Public Sub WithNoWorkbookOpenStartSaysSoAndDoesNotStart()
        Environment.SetEnvironmentVariable("EXCEL_WORKBOOK", Nothing)
        ' Closes the message box that Start shows.
        Dim boxes As New List(Of Windows.Forms.Form)
        ' This timer runs on this thread. Its ticks still fire inside the message box's modal
        ' loop, which is what lets the blocked PerformClick return.
        Dim closer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    ' Any open form other than the main window is taken to be
                                    ' Start's message box.
                                    boxes.AddRange(Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f IsNot form))
                                    boxes.ForEach(Sub(f) f.Close())
                                End Sub
        StartExtraction(200)
        closer.Stop()
        Assert.NotEmpty(boxes)
        Assert.Equal("Extraction stopped", form.lblStatus.Text)
        WaitFor(Function() Start_ExtractClass Is Nothing)
        ' No extraction ran, so itemdata2 was never created and Records returns nothing.
        Assert.Empty(Records())
    End Sub
End Class
