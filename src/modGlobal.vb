Module modGlobal
    ' State shared by the main window and the extraction worker.
    Public ExtractFlag As Boolean
    Public Start_ExtractClass As ExtractData
    Public thr_ExtractClass As Thread
    Public C_Extract As ScriptUpdate

    ' The internal database, opened by frmExcel2Access.LoadComponent.
    Public scon As SQLiteConnection
    Public scom1, scom2 As SQLiteCommand
    Public sdr1 As SQLiteDataReader

    Public postmessage As String
    ' 1 plus twice the number of value columns, from 9 to 31.
    Public NoCols As Integer
    Public part_query As String = "itemname,value1,value1status,value2,value2status,value3,value3status,value4,value4status," & _
        "value5,value5status,value6,value6status,value7,value7status,value8,value8status,value9,value9status," & _
        "value10,value10status,value11,value11status,value12,value12status,value13,value13status," & _
        "value14,value14status,value15,value15status"

    ''' <summary>
    ''' The status of one cell: 2 when unchanged, 1 when the new value is higher, 0 when it is lower.
    ''' </summary>
    Public Function ZStatus(ByVal oldValue As Object, ByVal newValue As Object) As Integer
        If Val(newValue) = Val(oldValue) Then Return 2
        If Val(newValue) > Val(oldValue) Then Return 1
        Return 0
    End Function
End Module
