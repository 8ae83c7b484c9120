''' <summary>
''' Builds a two-column settings window and starts an extraction worker on a background thread,
''' passing it the chosen cell range, refresh time, row and column counts, watched columns, two URLs
''' and the post option. The Start and Stop buttons and a one-second timer share their state with
''' the worker through the module's globals, chiefly ExtractFlag and Start_ExtractClass.
''' LoadComponent opens or creates the SQLite table the worker uses. The status line reports the
''' pass rate that ScriptUpdate records.
''' </summary>
Public Class frmExcel2Access
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtStartRange As New TextBox With {.Text = "A2"}
    Friend WithEvents txtEndRange As New TextBox With {.Text = "F3"}
    Friend WithEvents numRefreshTime As New NumericUpDown With {.Maximum = 3600000, .Value = 1000}
    Friend WithEvents numRows As New NumericUpDown With {.Minimum = 1, .Maximum = 300, .Value = 2}
    Friend WithEvents numCols As New NumericUpDown With {.Minimum = 5, .Maximum = 16, .Value = 6}
    Friend WithEvents chkCols As New CheckedListBox With {.Height = 120, .CheckOnClick = True}
    Friend WithEvents txtURL1 As New TextBox With {.Width = 300}
    Friend WithEvents txtURL2 As New TextBox With {.Width = 300}
    Friend WithEvents chkPost As New CheckBox With {.Text = "Post changed rows", .AutoSize = True}
    Friend WithEvents btnStart As New Button With {.Text = "Start"}
    Friend WithEvents btnStop As New Button With {.Text = "Stop"}
    Friend WithEvents lblStatus As New Label With {.AutoSize = True, .Text = "Extraction stopped"}
    Friend WithEvents tmrStatus As New System.Windows.Forms.Timer With {.Interval = 1000}

    Public Sub New()
        Text = "Save Data From Excel"
        AutoSize = True
        Dim layout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
        ' The watched columns are sheet columns 2 to 16, all watched at first.
        For k = 2 To 16
            chkCols.Items.Add("Column " & k, True)
        Next
        Dim inputs() As Object = {"Start cell", txtStartRange, "End cell", txtEndRange, "Refresh time (ms)", numRefreshTime,
            "Rows", numRows, "Columns", numCols, "Watched columns", chkCols, "URL 1", txtURL1, "URL 2", txtURL2,
            "", chkPost, btnStart, btnStop}
        For k = 0 To inputs.Length - 1 Step 2
            ' The array holds caption and control pairs, and each pair fills one row of the
            ' two-column layout. Strings become labels, the empty string becomes a blank label,
            ' and controls such as btnStart are added as they are.
            layout.Controls.Add(If(TypeOf inputs(k) Is Control, inputs(k), New Label With {.Text = inputs(k), .AutoSize = True}))
            layout.Controls.Add(inputs(k + 1))
        Next
        layout.Controls.Add(lblStatus)
        layout.SetColumnSpan(lblStatus, 2)
        Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Opens the internal database itemdata.db in the working folder, with its table itemdata2,
    ''' unless it is open already. The worker calls this on its own thread, so it touches no control.
    ''' </summary>
    Public Sub LoadComponent()
        ' An open connection is kept, so repeated calls create nothing twice.
        If scon IsNot Nothing AndAlso scon.State = ConnectionState.Open Then Return
        scon = New SQLiteConnection("Data Source=itemdata.db")
        scon.Open()
        Dim columns As String = "itemname TEXT"
        For k = 1 To 15
            ' Fifteen valueK and valueKstatus pairs are built in the same order as part_query.
            columns = columns & ",value" & k & " REAL,value" & k & "status INTEGER"
        Next
        Using create As New SQLiteCommand("create table if not exists itemdata2(" & columns & ",UpdateRow INTEGER)", scon)
            create.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub frmExcel2Access_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        tmrStatus.Start()
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        ' Start does nothing while a worker object exists, so no second thread is started.
        If Start_ExtractClass IsNot Nothing Then Return
        Dim watched As New ArrayList
        For k = 0 To 14
            ' Item k stands for sheet column k + 2.
            watched.Add(chkCols.GetItemChecked(k))
        Next
        ' For the default of 6 columns this gives 11, which is itemname plus five value and status
        ' pairs.
        NoCols = 2 * numCols.Value - 1
        ExtractFlag = True
        Start_ExtractClass = New ExtractData(txtStartRange.Text, txtEndRange.Text, numRefreshTime.Value, numRows.Value, numCols.Value, watched, txtURL1.Text, txtURL2.Text, chkPost.Checked)
        ' As a background thread, it does not keep the process alive after the window closes.
        thr_ExtractClass = New Thread(AddressOf Start_ExtractClass.retrivedata) With {.IsBackground = True}
        thr_ExtractClass.Start()
        ShowStatus()
    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        ExtractFlag = False
        ShowStatus()
    End Sub

    Private Sub tmrStatus_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrStatus.Tick
        ShowStatus()
    End Sub

    Friend Sub ShowStatus()
        If ExtractFlag Then
            ' ExtractRate stays 0 until extract_rate has run twice. For example, passes 1500 ms
            ' apart show 40.0.
            lblStatus.Text = "Extraction running: " & Format(ScriptUpdate.ExtractRate, "0.0") & " passes per minute"
        Else
            lblStatus.Text = "Extraction stopped"
        End If
    End Sub
End Class
