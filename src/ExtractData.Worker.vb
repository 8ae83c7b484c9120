' Polls a worksheet range in a loop, keeps one copy per item name of each sheet row in the SQLite
' table itemdata2, and can send the changed rows out as text. Each pass reads the whole range at
' once and compares selected columns with the values kept in prevValues from the last pass,
' through ZStatus. It then writes value and status pairs with an UPDATE or an INSERT, chosen by
' whether the item name is already stored. Next it selects rows whose UpdateRow is 1 and joins
' them into postmessage, one line each, padded to 31 fields. The class state it shares
' (ExtractFlag, first, prevValues, ColsList, NoCols, part_query and the connection scon) decides
' what each pass does. A pass with first = 1 seeds prevValues without comparing.
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Threading
Imports System.Data.SQLite

Partial Public Class ExtractData

    ''' <summary>
    ''' Runs its own loop and returns only after ExtractFlag is seen as False, so the caller must
    ''' not expect it to return after one pass. On the way out, on every exit path, it clears
    ''' Start_ExtractClass and thr_ExtractClass itself.
    ''' </summary>
    Sub retrivedata()
        ' Cells become text, and Val's numbers become SQL text, with '.' as the decimal point
        ' whatever the machine's culture, as Val and SQLite read them.
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' Each pass reads the sheet and writes every row to itemdata2. It then collects the
        ' records with UpdateRow=1, posts them if posting is on, and sleeps. Clearing ExtractFlag
        ' elsewhere ends the loop after the current pass, or at this check when it comes during
        ' the sleep.
        While ExtractFlag
            ' Any exception anywhere in a pass drops the rest of that pass. Rows already written
            ' to itemdata2, and prevValues already moved forward for those rows, stay as they are.
            ' The next pass then starts over from the first sheet row.
            Try
                ' LoadComponent is called at the start and again at the end of every pass that
                ' completes, so anything it refreshes sees the state both before and after the
                ' writes.
                MainMdiForm.LoadComponent()
                ' Declared inside the Try, so every pass starts with all 16 slots at zero. Slots 0
                ' to 14 carry the status for sheet columns 2 to 16, which is slot = column - 2.
                Dim flag(15) As Integer
                ' The bounds are only a placeholder, because the next line replaces the whole
                ' array. Excel's Range.Value returns a 1-based two-dimensional array for a
                ' multi-cell range, which is why rows and columns are indexed from 1 below.
                Dim data(300, 300)
                ' Emptied each pass, so the message holds only the lines built from this pass's
                ' select, never text left over from earlier passes.
                postmessage = ""
                ' One COM call per pass fetches the whole block, so every row in the pass sees the
                ' sheet as it was at one moment, not cell by cell.
                data = wsheet.Range(StartRange, EndRange).value
                ' rec is the same row index in data and in prevValues. Sheet row rec is therefore
                ' always compared with what the same position held on the last pass, whichever
                ' item name it carries now.
                For rec = 1 To RowsCnt
                    ' Reset for each row. It becomes True only when a compared column's status is
                    ' not 2, and it decides UpdateRow for a row that already exists in itemdata2.
                    dirty = False
                    ' Column 1 is the item name, the key for itemdata2. It is never compared and
                    ' never copied into prevValues.
                    rowValues(0) = data(rec, 1)
                    For field = 1 To ColsCnt
                        ' Column 1 was handled above, so only columns 2 to ColsCnt get here.
                        If field <> 1 Then
                            ' With first = 1 there is no comparison at all. Every column gets
                            ' status 2 and dirty stays False, so an existing row is written with
                            ' UpdateRow 0 on such a pass.
                            If first = 1 Then
                                rowValues(field - 1) = data(rec, field)
                                ' Status 2 is the same value the compare branch gives to
                                ' unselected columns. For example, field 5 sets flag(3), which the
                                ' write below stores as value4status.
                                flag(field - 2) = 2
                            Else
                                ' The current cell is copied into rowValues before the compare, so
                                ' the write below uses this pass's value whether or not the column
                                ' is compared.
                                rowValues(field - 1) = data(rec, field)
                                ' Sheet columns 2 to 16 are compared here, filling flag(0) to
                                ' flag(14).
                                Select Case field
                                    Case 2
                                        ' ColsList.Item(0) chooses whether column 2 is compared.
                                        ' When it is False, value1status is fixed at 2 and this
                                        ' column can never mark the row dirty.
                                        If ColsList.Item(0) = True Then
                                            ' ZStatus gets the previous and the current cell, in
                                            ' that order. Its result is kept as value1status, and
                                            ' only a result other than 2 counts as a change for
                                            ' the row.
                                            flag(0) = ZStatus(prevValues(rec, field), data(rec, field))
                                            ' The empty Then leaves dirty as it is, so one changed
                                            ' column is enough to mark the row. A later unchanged
                                            ' column cannot clear it.
                                            If flag(0) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            ' Unselected column: the stored status is always 2,
                                            ' whatever the cell did.
                                            flag(0) = 2
                                        End If

                                    Case 3
                                        ' Same pattern for column 3: ColsList.Item(1) gates it,
                                        ' and flag(1) becomes value2status.
                                        If ColsList.Item(1) = True Then
                                            ' A result other than 2 from this compare is what
                                            ' makes the row reported on this pass.
                                            flag(1) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(1) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            ' Unselected column 3 keeps value2status at 2.
                                            flag(1) = 2
                                        End If

                                    Case 4
                                        ' Column 4: ColsList.Item(2) gates it, and flag(2) becomes
                                        ' value3status.
                                        If ColsList.Item(2) = True Then
                                            flag(2) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(2) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(2) = 2
                                        End If

                                    Case 5
                                        ' Column 5: ColsList.Item(3) gates it, and flag(3) becomes
                                        ' value4status, which is the last pair written when NoCols
                                        ' is 9.
                                        If ColsList.Item(3) = True Then
                                            flag(3) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(3) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(3) = 2
                                        End If

                                    Case 6
                                        ' Column 6: ColsList.Item(4) gates it, and flag(4) becomes
                                        ' value5status.
                                        If ColsList.Item(4) = True Then
                                            flag(4) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(4) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(4) = 2
                                        End If

                                    Case 7
                                        ' Column 7: ColsList.Item(5) gates it, and flag(5) becomes
                                        ' value6status.
                                        If ColsList.Item(5) = True Then
                                            flag(5) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(5) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(5) = 2
                                        End If

                                    Case 8
                                        ' Column 8: ColsList.Item(6) gates it, and flag(6) becomes
                                        ' value7status.
                                        If ColsList.Item(6) = True Then
                                            flag(6) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(6) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(6) = 2
                                        End If

                                    Case 9
                                        ' Column 9: ColsList.Item(7) gates it, and flag(7) becomes
                                        ' value8status.
                                        If ColsList.Item(7) = True Then
                                            flag(7) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(7) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(7) = 2
                                        End If
                                    Case 10
                                        ' Column 10: ColsList.Item(8) gates it, and flag(8)
                                        ' becomes value9status.
                                        If ColsList.Item(8) = True Then
                                            flag(8) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(8) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(8) = 2
                                        End If

                                    Case 11
                                        ' Column 11: ColsList.Item(9) gates it, and flag(9)
                                        ' becomes value10status.
                                        If ColsList.Item(9) = True Then
                                            flag(9) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(9) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(9) = 2
                                        End If

                                    Case 12
                                        ' Column 12: ColsList.Item(10) gates it, and flag(10)
                                        ' becomes value11status.
                                        If ColsList.Item(10) = True Then
                                            flag(10) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(10) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(10) = 2
                                        End If

                                    Case 13
                                        ' Column 13: ColsList.Item(11) gates it, and flag(11)
                                        ' becomes value12status.
                                        If ColsList.Item(11) = True Then
                                            flag(11) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(11) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(11) = 2
                                        End If

                                    Case 14
                                        ' Column 14: ColsList.Item(12) gates it, and flag(12)
                                        ' becomes value13status.
                                        If ColsList.Item(12) = True Then
                                            flag(12) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(12) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(12) = 2
                                        End If

                                    Case 15
                                        ' Column 15: ColsList.Item(13) gates it, and flag(13)
                                        ' becomes value14status.
                                        If ColsList.Item(13) = True Then
                                            flag(13) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(13) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(13) = 2
                                        End If

                                    Case 16
                                        ' Column 16 is the last compared column. ColsList.Item(14)
                                        ' gates it, and flag(14) becomes value15status, which only
                                        ' the NoCols = 31 branches store.
                                        If ColsList.Item(14) = True Then
                                            flag(14) = ZStatus(prevValues(rec, field), data(rec, field))
                                            If flag(14) = 2 Then
                                            Else
                                                dirty = True
                                            End If
                                        Else
                                            flag(14) = 2
                                        End If
                                End Select
                            End If
                            ' Updated after the compare, so the next pass compares against this
                            ' pass's cell. For example, a cell that was 10 and is now 12 is
                            ' compared as (10, 12) now, and as (12, x) on the next pass. On a
                            ' first = 1 pass this line only seeds the values.
                            prevValues(rec, field) = data(rec, field)
                        End If
                    Next

                    '*************************************************************************************
                    'Finding the Data available for the item in the internal DB
                    'In this Internal DB we store the all Excel rows
                    scom1 = New SQLiteCommand("select " & part_query & " from itemdata2 where itemname=@itemname ", scon)
                    ' Excel gives Nothing for an empty cell, and If() turns it into an empty
                    ' string. All rows with an empty name cell therefore look up, and write to,
                    ' the same itemdata2 row.
                    scom1.Parameters.AddWithValue("@itemname", If(rowValues(0), ""))
                    ' The reader stays open while the UPDATE or INSERT for this row runs, and is
                    ' closed only after that write.
                    sdr1 = scom1.ExecuteReader
                    ' A row already stored under this name is updated. An unknown name gets a new
                    ' row through the INSERT branches in the Else part.
                    If sdr1.Read = True Then
                        ' A sheet name that appears twice finds the same stored row for both
                        ' occurrences. The later sheet row overwrites the earlier one, and its own
                        ' dirty decides UpdateRow.
                        If dirty = True Then
                            statusUpdate = 1
                        Else
                            statusUpdate = 0
                        End If
                        ' NoCols is 1 + 2 × k, where k is the number of value columns written.
                        ' Here 31 gives 15, so value1 to value15 and their statuses. Only the odd
                        ' values from 9 to 31 have a branch.
                        If NoCols = 31 Then
                            ' rowValues(i) goes to value i and flag(i - 1) to value i status. Val
                            ' keeps the leading number of text, so 12.5kg gives 12.5 and text with
                            ' no leading number gives 0. Only the item name is passed as a
                            ' parameter.
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                           ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                           ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                           ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & ",value11=" & Val(rowValues(11)) & ",value11status=" & Val(flag(10)) & ",value12=" & Val(rowValues(12)) & ",value12status=" & Val(flag(11)) & "" & _
                           ",value13=" & Val(rowValues(13)) & ",value13status=" & Val(flag(12)) & ",value14=" & Val(rowValues(14)) & ",value14status=" & Val(flag(13)) & ",value15=" & Val(rowValues(15)) & ",value15status=" & Val(flag(14)) & "" & _
                           ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 29 writes value1 to value14. value15 and value15status are not in
                        ' the SET list, so they keep whatever itemdata2 already held.
                        If NoCols = 29 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & ",value11=" & Val(rowValues(11)) & ",value11status=" & Val(flag(10)) & ",value12=" & Val(rowValues(12)) & ",value12status=" & Val(flag(11)) & "" & _
                         ",value13=" & Val(rowValues(13)) & ",value13status=" & Val(flag(12)) & ",value14=" & Val(rowValues(14)) & ",value14status=" & Val(flag(13)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 27 writes value1 to value13. The columns after it keep their
                        ' stored contents.
                        If NoCols = 27 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & ",value11=" & Val(rowValues(11)) & ",value11status=" & Val(flag(10)) & ",value12=" & Val(rowValues(12)) & ",value12status=" & Val(flag(11)) & "" & _
                         ",value13=" & Val(rowValues(13)) & ",value13status=" & Val(flag(12)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If

                        ' NoCols 25 writes value1 to value12 with their statuses.
                        If NoCols = 25 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & ",value11=" & Val(rowValues(11)) & ",value11status=" & Val(flag(10)) & ",value12=" & Val(rowValues(12)) & ",value12status=" & Val(flag(11)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 23 writes value1 to value11 with their statuses.
                        If NoCols = 23 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & ",value11=" & Val(rowValues(11)) & ",value11status=" & Val(flag(10)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 21 writes value1 to value10 with their statuses.
                        If NoCols = 21 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",value10=" & Val(rowValues(10)) & ",value10status=" & Val(flag(9)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 19 writes value1 to value9 with their statuses.
                        If NoCols = 19 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & ",value9=" & Val(rowValues(9)) & ",value9status=" & Val(flag(8)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 17 writes value1 to value8 with their statuses.
                        If NoCols = 17 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & ",value8=" & Val(rowValues(8)) & ",value8status=" & Val(flag(7)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 15 writes value1 to value7 with their statuses.
                        If NoCols = 15 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",value7=" & Val(rowValues(7)) & ",value7status=" & Val(flag(6)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 13 writes value1 to value6 with their statuses.
                        If NoCols = 13 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                         ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & ",value6=" & Val(rowValues(6)) & ",value6status=" & Val(flag(5)) & "" & _
                         ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 11 writes value1 to value5 with their statuses.
                        If NoCols = 11 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                        ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & ",value5=" & Val(rowValues(5)) & ",value5status=" & Val(flag(4)) & "" & _
                        ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                        ' NoCols 9 is the smallest case and writes value1 to value4 with their
                        ' statuses. This matches sheet columns 2 to 5.
                        If NoCols = 9 Then
                            scom2 = New SQLiteCommand("update itemdata2 set value1=" & Val(rowValues(1)) & ",value1status=" & Val(flag(0)) & ",value2=" & Val(rowValues(2)) & ",value2status=" & Val(flag(1)) & ",value3=" & Val(rowValues(3)) & ",value3status=" & Val(flag(2)) & "" & _
                        ",value4=" & Val(rowValues(4)) & ",value4status=" & Val(flag(3)) & "" & _
                        ",UpdateRow=" & Val(statusUpdate) & " where itemname=@itemname ", scon)
                        End If
                    Else
                        ' Every INSERT branch supplies 32 values: the item name, 15 value and
                        ' status pairs, and UpdateRow. Pairs beyond the NoCols count are padded as
                        ' value 0 and status 2. A new item is therefore always reported on the
                        ' pass that adds it, even when its row was not dirty.
                        If NoCols = 31 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                                "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                                "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                                "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                                "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                                "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                                "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                                "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                                "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                                "," & Val(rowValues(10)) & "," & Val(flag(9)) & "" & _
                                "," & Val(rowValues(11)) & "," & Val(flag(10)) & "" & _
                                "," & Val(rowValues(12)) & "," & Val(flag(11)) & "" & _
                                "," & Val(rowValues(13)) & "," & Val(flag(12)) & "" & _
                                "," & Val(rowValues(14)) & "," & Val(flag(13)) & "" & _
                                "," & Val(rowValues(15)) & "," & Val(flag(14)) & ",1)", scon)
                        End If
                        ' For 29, fourteen real pairs are followed by one padding pair 0,2 for the
                        ' fifteenth, and then UpdateRow 1.
                        If NoCols = 29 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                                "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                                "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                                "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                                "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                                "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                                "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                                "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                                "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                                "," & Val(rowValues(10)) & "," & Val(flag(9)) & "" & _
                                "," & Val(rowValues(11)) & "," & Val(flag(10)) & "" & _
                                "," & Val(rowValues(12)) & "," & Val(flag(11)) & "" & _
                                "," & Val(rowValues(13)) & "," & Val(flag(12)) & "" & _
                                "," & Val(rowValues(14)) & "," & Val(flag(13)) & ",0,2,1)", scon)
                        End If
                        ' For 27, thirteen real pairs are followed by two padding pairs. The real
                        ' pairs plus the padding pairs always add up to 15.
                        If NoCols = 27 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                                "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                                "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                                "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                                "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                                "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                                "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                                "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                                "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                                "," & Val(rowValues(10)) & "," & Val(flag(9)) & "" & _
                                "," & Val(rowValues(11)) & "," & Val(flag(10)) & "" & _
                                "," & Val(rowValues(12)) & "," & Val(flag(11)) & "" & _
                                "," & Val(rowValues(13)) & "," & Val(flag(12)) & ",0,2,0,2,1)", scon)
                        End If

                        ' For 25, twelve real pairs are followed by three padding pairs.
                        If NoCols = 25 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                                "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                                "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                                "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                                "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                                "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                                "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                                "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                                "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                                "," & Val(rowValues(10)) & "," & Val(flag(9)) & "" & _
                                "," & Val(rowValues(11)) & "," & Val(flag(10)) & "" & _
                                "," & Val(rowValues(12)) & "," & Val(flag(11)) & ",0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 23, eleven real pairs are followed by four padding pairs.
                        If NoCols = 23 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                               "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                               "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                               "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                               "," & Val(rowValues(10)) & "," & Val(flag(9)) & "" & _
                               "," & Val(rowValues(11)) & "," & Val(flag(10)) & ",0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 21, ten real pairs are followed by five padding pairs.
                        If NoCols = 21 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                               "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                               "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                               "," & Val(rowValues(9)) & "," & Val(flag(8)) & "" & _
                               "," & Val(rowValues(10)) & "," & Val(flag(9)) & ",0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 19, nine real pairs are followed by six padding pairs.
                        If NoCols = 19 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                               "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                               "," & Val(rowValues(8)) & "," & Val(flag(7)) & "" & _
                               "," & Val(rowValues(9)) & "," & Val(flag(8)) & ",0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 17, eight real pairs are followed by seven padding pairs.
                        If NoCols = 17 Then
                                scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                               "," & Val(rowValues(7)) & "," & Val(flag(6)) & "" & _
                               "," & Val(rowValues(8)) & "," & Val(flag(7)) & ",0,2,0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 15, seven real pairs are followed by eight padding pairs.
                        If NoCols = 15 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & "" & _
                               "," & Val(rowValues(7)) & "," & Val(flag(6)) & ",0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 13, six real pairs are followed by nine padding pairs.
                        If NoCols = 13 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & "" & _
                               "," & Val(rowValues(6)) & "," & Val(flag(5)) & ",0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 11, five real pairs are followed by ten padding pairs.
                        If NoCols = 11 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & "" & _
                               "," & Val(rowValues(5)) & "," & Val(flag(4)) & ",0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)
                        End If
                        ' For 9, four real pairs are followed by eleven padding pairs, giving 4 +
                        ' 11 = 15 pairs as in every other branch.
                        If NoCols = 9 Then
                            scom2 = New SQLiteCommand("insert into itemdata2(" & part_query & ",UpdateRow) values (@itemname," & Val(rowValues(1)) & "," & Val(flag(0)) & "" & _
                               "," & Val(rowValues(2)) & "," & Val(flag(1)) & "" & _
                               "," & Val(rowValues(3)) & "," & Val(flag(2)) & "" & _
                               "," & Val(rowValues(4)) & "," & Val(flag(3)) & ",0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,0,2,1)", scon)

                        End If


                    End If

                    ' The parameter is added here, once, because every branch above uses the same
                    ' @itemname placeholder in its WHERE clause or its first value.
                    scom2.Parameters.AddWithValue("@itemname", If(rowValues(0), ""))
                    ' There is one write per sheet row per pass. A row's status is stored before
                    ' any later row in the same pass is looked up, which is what makes duplicate
                    ' names resolve to the last occurrence.
                    scom2.ExecuteNonQuery()
                    ' The lookup reader is closed before the next row opens a new one on the same
                    ' connection.
                    sdr1.Close()
                Next
                ' Runs only after every sheet row has been written, so it sees this pass's
                ' statuses. A stored row whose name is no longer in the sheet keeps its old
                ' UpdateRow, and is still picked up here if that is 1. Rows come out in item name
                ' order.
                scom1 = New SQLiteCommand("select " & part_query & " from itemdata2 where UpdateRow=1 order by itemname", scon)
                sdr1 = scom1.ExecuteReader
                ' Each selected row adds exactly one line to postmessage.
                While sdr1.Read
                    '****************************************************************************
                    'This sections is handling only the changes made on selected rows
                    If NoCols = 31 Then
                        ' Item(0) is the item name, followed by the 30 value and status fields in
                        ' part_query order, all separated by single spaces. The line ends with a
                        ' line feed.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                            " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                            " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                            " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & sdr1.Item(21) & " " & sdr1.Item(22) & _
                            " " & sdr1.Item(23) & " " & sdr1.Item(24) & " " & sdr1.Item(25) & " " & sdr1.Item(26) & " " & sdr1.Item(27) & " " & sdr1.Item(28) & _
                            " " & sdr1.Item(29) & " " & sdr1.Item(30) & vbLf
                    End If
                    '****************************************************************************
                    'This sections is handling only the changes made on selected rows
                    If NoCols = 29 Then
                        ' For 29, the 29 fields read are followed by the text pair 0 2, which
                        ' gives 31 fields. This is the same padding the INSERT uses.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                            " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & sdr1.Item(21) & " " & sdr1.Item(22) & _
                           " " & sdr1.Item(23) & " " & sdr1.Item(24) & " " & sdr1.Item(25) & " " & sdr1.Item(26) & " " & sdr1.Item(27) & " " & sdr1.Item(28) & _
                           " " & "0" & " " & "2" & vbLf
                    End If

                    If NoCols = 27 Then
                        ' For 27, two 0 2 pairs pad 27 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                          " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                          " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                          " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & sdr1.Item(21) & " " & sdr1.Item(22) & _
                          " " & sdr1.Item(23) & " " & sdr1.Item(24) & " " & sdr1.Item(25) & " " & sdr1.Item(26) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If

                    If NoCols = 25 Then
                        ' For 25, three 0 2 pairs pad 25 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                          " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                          " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                          " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & sdr1.Item(21) & " " & sdr1.Item(22) & _
                          " " & sdr1.Item(23) & " " & sdr1.Item(24) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 23 Then
                        ' For 23, four 0 2 pairs pad 23 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                          " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                          " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                          " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & sdr1.Item(21) & " " & sdr1.Item(22) & _
                        " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 21 Then
                        ' For 21, five 0 2 pairs pad 21 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                           " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & sdr1.Item(19) & " " & sdr1.Item(20) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 19 Then
                        ' For 19, six 0 2 pairs pad 19 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                           " " & sdr1.Item(17) & " " & sdr1.Item(18) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 17 Then
                        ' For 17, seven 0 2 pairs pad 17 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & sdr1.Item(15) & " " & sdr1.Item(16) & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 15 Then
                        ' For 15, eight 0 2 pairs pad 15 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & sdr1.Item(13) & " " & sdr1.Item(14) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 13 Then
                        ' For 13, nine 0 2 pairs pad 13 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & sdr1.Item(11) & " " & sdr1.Item(12) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 11 Then
                        ' For 11, ten 0 2 pairs pad 11 fields up to 31.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & sdr1.Item(9) & " " & sdr1.Item(10) & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    If NoCols = 9 Then
                        ' For 9, eleven 0 2 pairs pad 9 fields up to 9 + 22 = 31, so the receiver
                        ' gets the same layout for every NoCols.
                        postmessage = postmessage & sdr1.Item(0) & " " & sdr1.Item(1) & " " & sdr1.Item(2) & " " & sdr1.Item(3) & " " & sdr1.Item(4) & _
                           " " & sdr1.Item(5) & " " & sdr1.Item(6) & " " & sdr1.Item(7) & " " & sdr1.Item(8) & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & _
                           " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & " " & "0" & " " & "2" & vbLf
                    End If
                    '***************************************************************************
                End While
                ' Closed before posting, so the reader is not held open while the request runs.
                sdr1.Close()
                ' Three conditions must all hold to send: ChkPost is on, URLs1 is not empty, and
                ' first is 0.
                If ChkPost = True Then
                    ' first is read here before it is cleared below. A pass with first = 1 builds
                    ' the message but never sends it.
                    If URLs1 <> "" And first = 0 Then
                        ' The whole batch of lines goes out in one call. With no UpdateRow = 1
                        ' rows, postmessage is still the empty string set at the start of the
                        ' pass.
                        MakeWebRequest(postmessage)
                    End If
                End If
                ' A new ScriptUpdate is created on every pass and kept in C_Extract. extract_rate
                ' runs before first is cleared, so first is still 1 at this call on a seeding
                ' pass.
                C_Extract = New ScriptUpdate()
                C_Extract.extract_rate()
                ' From here on, later passes compare columns through ZStatus instead of fixing
                ' every status at 2.
                first = 0
                ' Second LoadComponent call of the pass, made after all writes and the optional
                ' post.
                MainMdiForm.LoadComponent()
                ' When a stop has been requested, the shared references to this worker and its
                ' thread are dropped here by the worker itself, and it ends at once, so that a
                ' Start that follows cannot wake it again.
                If ExtractFlag = False Then
                    ' Cleared by the worker itself once it has finished a full pass. It needs no
                    ' other code to wait for it.
                    Start_ExtractClass = Nothing
                    thr_ExtractClass = Nothing
                    Exit While
                End If
                ' Thread.Sleep takes RefreshTime in milliseconds. With 1000, a new pass starts
                ' about one second after the previous one ends, so the real interval also includes
                ' the time the pass took.
                Thread.Sleep(RefreshTime)
            Catch ex As Exception
                ' After a failure the wait is a fixed 500 ms in place of RefreshTime. A pass that
                ' keeps failing is therefore retried about twice a second, plus the time it took
                ' to fail.
                Thread.Sleep(500)
                ' A stop requested while a pass was failing is honoured here, so an endless error
                ' cannot keep the loop alive once ExtractFlag is False.
                If ExtractFlag = False Then
                    Start_ExtractClass = Nothing
                    thr_ExtractClass = Nothing
                    Exit While
                End If
            End Try
        End While
        ' A stop that comes during the sleep ends the loop without a pass, so the references
        ' are dropped here too.
        Start_ExtractClass = Nothing
        ' Reached only when the While test itself finds ExtractFlag False. Both exits inside the
        ' loop have already cleared these references.
        thr_ExtractClass = Nothing
    End Sub
End Class
