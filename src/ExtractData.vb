Partial Public Class ExtractData

    Private excelApp As Microsoft.Office.Interop.Excel.Application
    Private wbook As Microsoft.Office.Interop.Excel.Workbook
    Private wsheet As Microsoft.Office.Interop.Excel.Worksheet
    Private dirty As Boolean
    Private rowValues(20) As String
    Private prevValues(300, 300) As String
    Private first As Integer
    Private StartRange, EndRange As String
    Private statusUpdate As Integer
    Private RefreshTime As Integer

    Private RowsCnt As Integer
    Private ColsCnt As Integer
    Private ColsList As New System.Collections.ArrayList
    Private URLs1 As String
    Private URLs2 As String
    Private ChkPost As Boolean
    Private MainMdiForm As New frmExcel2Access

    Public Sub New(ByVal StrtRng As String, ByVal EndRng As String, ByVal RfrshTime As Integer, ByVal RowCnt As Integer, ByVal ColCnt As Integer, ByVal collist As ArrayList, ByVal url1 As String, ByVal url2 As String, ByVal ChPost As Boolean)

        Try
            StartRange = StrtRng
            EndRange = EndRng
            RefreshTime = RfrshTime
            RowsCnt = RowCnt
            ColsCnt = ColCnt
            ' Stores the caller's list itself, not a copy.
            ColsList = collist
            URLs1 = url1
            URLs2 = url2
            ChkPost = ChPost
            first = 1
            ' Attaches to the Excel instance already running instead of starting one. It throws
            ' when none is running, into the Catch below.
            Try
                excelApp = System.Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application")
            Catch ex As NotImplementedException
                ' Mono has no GetActiveObject; CreateObject finds the class by its ProgId there.
                excelApp = CreateObject("Excel.Application")
            End Try
            ' ActiveWorkbook is Nothing when no workbook is open, so the next line throws into the
            ' same Catch.
            wbook = excelApp.ActiveWorkbook
            wbook.Application.Visible = True
            wsheet = wbook.ActiveSheet
            wsheet.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVisible
        Catch ex As Exception
            ' With no workbook there is nothing to read: the user is told, and the cleared flag
            ' ends the worker before its first pass.
            ExtractFlag = False
            MsgBox("Excel is not running or has no open workbook, so extraction did not start." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the message as the body to URLs1, and to URLs2 too when it is set.
    ''' </summary>
    Private Sub MakeWebRequest(ByVal message As String)
        Using web As New System.Net.WebClient
            web.UploadString(URLs1, message)
            If URLs2 <> "" Then web.UploadString(URLs2, message)
        End Using
    End Sub

End Class
