' Reads an Excel workbook through late-bound COM automation and pulls number-like values out of a
' chosen column into lists and ListViews. AddFilesToList starts a hidden Excel instance and opens
' the workbook, and every other method relies on it through the shared oXL field. getcolum sets
' the shared oActiveSheet that every column reader uses. Column choices arrive as strings such as
' "Column 3 - Phone", and each reader intersects that column with the sheet's used range. Close
' quits Excel and releases the COM objects, so it must be called last.
Imports System.Text.RegularExpressions

Public Class GetSheets

    ''' <summary>
    ''' A cleaned value must be longer than this many characters, so with 4 the shortest accepted
    ''' value has five characters.
    ''' </summary>
    Public Const noLength As Integer = 4
    Private sheetNames As New List(Of String)
    Private columname As New List(Of String)
    Private columdata As New List(Of String)
    ''' <summary>
    ''' Set by AddFilesToList and used by every method except Close, which checks it to decide
    ''' whether anything needs releasing.
    ''' </summary>
    Dim oXL As Object = Nothing
    Dim oWB As Object = Nothing
    Dim oFileName As String
    Dim oActiveSheet As Object
    Dim oRange As Object
    Dim oUsedRange As Object


    Public Function AddFilesToList(ByVal filename As String) As List(Of String)


        oFileName = filename

        'Create an instance of Microsoft Excel
        oXL = CreateObject("Excel.Application")
        'prevent Excel from being visible
        oXL.Visible = False
        'Open the workbook for automation
        oWB = oXL.Workbooks.Open(oFileName)
        'List the worksheets, marking those without data
        For Each sheet As Object In oWB.Worksheets
            oUsedRange = sheet.UsedRange
            ' CountA counts non-empty cells, so a sheet whose used range holds only blank
            ' formatted cells is listed with " (Empty)".
            If oXL.WorksheetFunction.CountA(oUsedRange) > 0 Then
                sheetNames.Add(sheet.Name)
            Else
                sheetNames.Add(sheet.Name & " (Empty)")
            End If
        Next
        ' sheetNames is a field and is not cleared here, so a second call appends to the earlier
        ' names.
        Return sheetNames

    End Function


    ''' <summary>
    ''' Drops the range and sheet references before closing the workbook and quitting Excel. The two
    ''' garbage-collector calls let leftover COM wrappers be finalized so Excel can exit.
    ''' </summary>
    Public Sub Close()

        'release resources
        If oXL IsNot Nothing Then
            oRange = Nothing
            oActiveSheet = Nothing
            'close the workbook and release it
            oWB.Close()
            oWB = Nothing
            'quit the application and release it
            oXL.Quit()
            If System.Runtime.InteropServices.Marshal.IsComObject(oXL) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oXL)
            oXL = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End If

    End Sub

    ''' <summary>
    ''' UsedRange.Column is the first used column, so a used range starting at column 3 with 4
    ''' columns gives a last column of 3 + 4 - 1 = 6. Each non-empty column is listed with its first
    ''' cell as header, and this text is what the column readers later parse.
    ''' </summary>
    Public Function getcolum(ByVal sheetname As String) As List(Of String)
        Dim colums As New List(Of String)
        'set the active worksheet
        oActiveSheet = oXL.Worksheets(sheetname)

        For col As Integer = 1 To oActiveSheet.UsedRange.Column + oActiveSheet.UsedRange.Columns.Count - 1
            If oXL.WorksheetFunction.CountA(oActiveSheet.Columns(col)) > 0 Then
                ' "Column " is seven characters, so Mid(..., 8) in the readers starts at the
                ' number, and Val stops at the following space: "Column 12 - Phone" gives 12.
                colums.Add("Column " & col & " - " & oActiveSheet.Columns(col).cells(1).Value)
            End If
        Next

        Return colums
    End Function

    ''' <summary>
    ''' Cells(n) on a single-column range counts from the range's top, so if the used range starts
    ''' at sheet row 3, index 1 is row 3.
    ''' </summary>
    Public Function getcolumdata(ByVal columname As String, ByVal fromVal As Int64, ByVal toVal As Int64) As List(Of String)
        Dim columdata As New List(Of String)

        Dim rows As Int64 = 0
        Try
            With columname
                Dim columnNumber As Integer = CInt(Val(Mid(columname, 8)))
                If columname = "" Then
                    MsgBox("Please choose column for Mobile Numbers!")
                    Exit Function
                End If
                Dim UsedRange As Object = oActiveSheet.UsedRange()
                ' Intersecting with the used range limits the whole column to rows that hold data,
                ' so the empty rows below are never visited.
                oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), UsedRange)
            End With
            For rows = fromVal To toVal
                'Set the data
                columdata.Add(oRange.Cells(rows).Value)
            Next
            oRange = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Any error is shown, ends the loop and returns the values read so far.
        Return columdata

    End Function

    ''' <summary>
    ''' Builds the same used-part column range as the readers and returns it without reading it.
    ''' After an error it returns Nothing.
    ''' </summary>
    Public Function getRange(ByVal columns As String) As Object
        Try
            With columns
                Dim columnNumber As Integer = CInt(Val(Mid(columns, 8)))
                If columns = "" Then
                    MsgBox("Please choose column for Mobile Numbers!")
                    Exit Function
                End If
                Dim UsedRange As Object = oActiveSheet.UsedRange()
                oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), UsedRange)
            End With
            getRange = oRange

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Only columns(0) is read. A cell is accepted when its cleaned value is numeric and longer
    ''' than noLength. When ch is True, each accepted number is also added to unique once.
    ''' </summary>
    Public Sub getcolumdata(ByRef lvw As ListView, ByRef lblCounter As Label, ByVal columns As List(Of String), ByRef unique As List(Of String), ByVal ch As Boolean)

        Try
            With columns(0)
                Dim columnNumber As Integer = CInt(Val(Mid(columns(0), 8)))
                If columns(0) = "" Then
                    MsgBox("Please choose column for Mobile Numbers!")
                    Exit Sub
                End If
                Dim UsedRange As Object = oActiveSheet.UsedRange()
                oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), UsedRange)

            End With
            Dim intCount = oRange.Rows.Count
            Dim itemsInBatch = 0
            Dim Total As Integer = intCount
            Dim batchSize As Integer = Total
            ' Items are added in batches of about a hundredth of the row count, so the list and
            ' counter refresh about a hundred times. For example, 2500 rows give a batchSize of
            ' 25. With 100 rows or fewer, there is a single batch.
            If Total > 100 Then
                batchSize = Math.Floor(Total / 100)
            End If
            Dim batch As New List(Of ListViewItem)
            Dim batches As Integer = 0


            For Each data In oRange

                Dim number As String = Convert.ToString(data.Value)
                ' Apostrophes, hyphens, dots and spaces are stripped before the check, so "12-34
                ' 56" becomes "123456".
                number = Regex.Replace(number, "[\'\-\.\ ]+", "")
                If Len(number) > noLength And IsNumeric(number) Then

                    If ch = True Then
                        If Not unique.Contains(number) Then
                            unique.Add(number)
                        End If
                    End If

                    batch.Add(New ListViewItem(number))
                    ' itemsInBatch is reset whenever the batch is cleared, so it indexes the item
                    ' just added. The empty subitem fills the second ListView column.
                    batch(itemsInBatch).SubItems.Add("")
                    itemsInBatch = itemsInBatch + 1


                    If itemsInBatch = batchSize Then
                        lvw.Items.AddRange(batch.ToArray)
                        itemsInBatch = 0
                        lblCounter.Text = lvw.Items.Count
                        batches = batches + 1
                        batch.Clear()
                        If batches = 99 Then
                            ' After 99 batches, batchSize becomes the remaining row count: for
                            ' 2500 rows, 2500 - 25 * 99 = 25.
                            batchSize = intCount - (batchSize * 99)
                            batch = New List(Of ListViewItem)
                        End If
                        Application.DoEvents()
                    End If

                End If
            Next
            ' Flushes the last partial batch, which the size check inside the loop never reaches.
            lvw.Items.AddRange(batch.ToArray)
            lblCounter.Text = lvw.Items.Count
            oRange = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The number column is columns(columnscount). Each "&lt;FIELD n&gt;" in the message, with n
    ''' taken from keys, is filled from column n of the same row. Each accepted row goes to the
    ''' ListView with its message and to totalNumber. When ch is True, it also goes to unique, once
    ''' per distinct number.
    ''' </summary>
    Public Sub CreateCustomMessage(ByRef lvw As ListView, ByRef lblCounter As Label, ByVal columns As List(Of String), ByVal message As String, ByVal keys As List(Of Integer), ByVal subitem As List(Of String), ByVal columnscount As Integer, ByRef totalNumber As List(Of String), ByRef unique As List(Of iList), ByVal ch As Boolean, ByVal toVal As Integer, ByVal fromVal As Integer, ByVal demo As Boolean)

        Try

            With columns(columnscount)
                Dim columnNumber As Integer = CInt(Val(Mid(columns(columnscount), 8)))
                If columns(columnscount) = "" Then
                    MsgBox("Please choose column for Mobile Numbers!")
                    Exit Sub
                End If
                If demo = True Then
                    ' A message longer than 60 characters is cut to its first 61 before the fixed
                    ' footer is appended.
                    If message.Length > 60 Then
                        message = message.Remove(61)
                    End If
                    message &= " - DEMO Message via Bulk SMS Sender, visit http://FenleTro.com"
                End If

                Dim UsedRange As Object = oActiveSheet.UsedRange()
                oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), UsedRange)

                Dim intCount = oRange.Rows.Count
                ' When the requested rows don't cover the whole used column, the range is rebuilt
                ' from sheet rows fromVal to toVal. For example, 10 and 20 select rows "10:20" of
                ' that column, which is 11 cells.
                If fromVal > 1 Or toVal < intCount Then
                    oRange = oActiveSheet.Range(CStr(fromVal) & ":" & CStr(toVal))
                    oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), oRange)
                    intCount = oRange.Rows.Count
                End If

                Dim rowsInBatch = 0
                Dim Total As Integer = intCount
                Dim batchSize As Integer = Total
                If Total > 100 Then
                    batchSize = Math.Floor(Total / 100)
                End If
                Dim batch As New List(Of ListViewItem)
                Dim batches As Integer = 0
                Dim msg As String = ""
                Dim keysstr As New List(Of String)
                ' The placeholder texts are built once before the loop, and keysstr(x) pairs with
                ' keys(x) by index.
                For Each key As Integer In keys
                    keysstr.Add("<FIELD " & key & ">")
                Next
                Dim TtlNumbers As New List(Of String)
                Dim itemsInBatch As Object = 0
                For Each data In oRange

                    Dim number As String = Convert.ToString(data.Value)

                    number = Regex.Replace(number, "[\'\-\.\ ]+", "")

                    If Len(number) > noLength And IsNumeric(number) Then
                        msg = message
                        For x = 0 To keys.Count - 1
                            ' Each "<FIELD n>" is replaced with the value at this row and column n
                            ' of the sheet.
                            msg = msg.Replace(keysstr(x), oActiveSheet.Columns(keys(x)).Cells(data.Row).Value)
                        Next

                        ' The raw cell text replaces the cleaned value, so "12 34 56" is listed
                        ' with its spaces although the check used "123456".
                        number = data.Value.ToString
                        batch.Add(New ListViewItem(number))
                        batch(itemsInBatch).SubItems.Add(msg)
                        itemsInBatch = itemsInBatch + 1
                        If ch = True Then
                            ' TtlNumbers tracks the numbers already seen, so a repeated number
                            ' keeps the message from its first row.
                            If Not TtlNumbers.Contains(number) Then
                                TtlNumbers.Add(number)
                                unique.Add(New iList(number, msg))
                            End If
                        End If

                        totalNumber.Add(number)
                        msg = Nothing

                    End If
                    ' rowsInBatch counts every row, accepted or not, so batch boundaries follow
                    ' sheet rows rather than accepted items.
                    rowsInBatch = rowsInBatch + 1
                    If rowsInBatch = batchSize Then
                        lvw.Items.AddRange(batch.ToArray)
                        batch.Clear()
                        itemsInBatch = 0
                        lblCounter.Text = lvw.Items.Count
                        rowsInBatch = 0
                        batches = batches + 1
                        If batches = 99 Then
                            batchSize = intCount - (batchSize * 99)
                            batch = New List(Of ListViewItem)
                        End If
                    End If
                    Application.DoEvents()

                Next

                oRange = Nothing
            End With
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Joins every digit run, so "a1b23" gives "123". For an empty or all-space string, the
    ''' implicit return value stays Nothing.
    ''' </summary>
    Private Function GetNumberFrom(ByVal str As String) As String
        If str.Trim.Length > 0 Then
            Dim rgx As String = "[0-9]+"
            Dim matches As MatchCollection = Regex.Matches(str, rgx)
            For Each match As Match In matches
                GetNumberFrom += match.Value
            Next
        End If
        Return GetNumberFrom
    End Function

    ''' <summary>
    ''' Returns the row count of the chosen column's used part; a used range covering rows 2 to 51
    ''' gives 50. After an error it shows the message and returns 0.
    ''' </summary>
    Public Function getNumberOfData(ByVal columname As String) As Int64
        Dim rows As Int64 = 0
        Try
            With columname
                Dim columnNumber As Integer = CInt(Val(Mid(columname, 8)))
                If columname = "" Then
                    MsgBox("Please choose column for Mobile Numbers!")
                    Exit Function
                End If
                Dim UsedRange As Object = oActiveSheet.UsedRange()
                oRange = oXL.Intersect(oActiveSheet.Columns(columnNumber), UsedRange)
            End With
            rows = oRange.Rows.Count
            oRange = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return rows
    End Function

End Class
