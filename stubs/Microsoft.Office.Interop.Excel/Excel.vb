' Stand-in for Excel, a host program that is not rebuilt here. It holds only what ExtractData
' calls. The open workbook is the CSV file named by the environment variable EXCEL_WORKBOOK;
' there is no open workbook when that is unset or the file is missing.

<System.Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application
    Public Property Visible As Boolean

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Dim path As String = Environment.GetEnvironmentVariable("EXCEL_WORKBOOK")
            If path = "" OrElse Not System.IO.File.Exists(path) Then Return Nothing
            Return New Workbook With {.Application = Me, .ActiveSheet = New Worksheet With {.Path = path}}
        End Get
    End Property
End Class

Public Class Workbook
    Public Property Application As Application
    Public Property ActiveSheet As Object
End Class

Public Enum XlSheetVisibility
    xlSheetVisible = -1
End Enum

Public Class Worksheet
    Public Property Visible As XlSheetVisibility
    Friend Path As String

    Public ReadOnly Property Range(ByVal Cell1 As Object, ByVal Cell2 As Object) As Range
        Get
            Return New Range With {.Sheet = Me, .First = Cell1, .Last = Cell2}
        End Get
    End Property
End Class

Public Class Range
    Friend Sheet As Worksheet
    Friend First, Last As String

    ''' <summary>
    ''' Reads the file afresh and returns the cells as Excel does for a multi-cell range: a 1-based
    ''' two-dimensional array, numbers as Double, other text as String, empty cells as Nothing.
    ''' </summary>
    Public ReadOnly Property Value As Object
        Get
            Dim row1, col1, row2, col2 As Integer
            ParseCell(First, row1, col1)
            ParseCell(Last, row2, col2)
            Dim lines() As String = System.IO.File.ReadAllLines(Sheet.Path)
            Dim cells As Object(,) = Array.CreateInstance(GetType(Object), New Integer() {row2 - row1 + 1, col2 - col1 + 1}, New Integer() {1, 1})
            For r = row1 To Math.Min(row2, lines.Length)
                Dim fields() As String = lines(r - 1).Split(","c)
                For c = col1 To Math.Min(col2, fields.Length)
                    Dim number As Double
                    If fields(c - 1) = "" Then
                    ElseIf Double.TryParse(fields(c - 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                        cells(r - row1 + 1, c - col1 + 1) = number
                    Else
                        cells(r - row1 + 1, c - col1 + 1) = fields(c - 1)
                    End If
                Next
            Next
            Return cells
        End Get
    End Property

    ' Turns an A1 reference such as "B12" into its row and column numbers.
    Private Shared Sub ParseCell(ByVal cell As String, ByRef row As Integer, ByRef col As Integer)
        col = 0
        Dim k As Integer = 0
        While Char.IsLetter(cell(k))
            col = col * 26 + Asc(Char.ToUpper(cell(k))) - Asc("A") + 1
            k += 1
        End While
        row = CInt(cell.Substring(k))
    End Sub
End Class
