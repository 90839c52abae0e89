' The jobs of GetSheets, through the Excel stand-in, on data/book.xlsx: a sheet Contacts with
' Name, an empty column, Mobile and City; an empty sheet; a sheet Big with 250 rows of Mobile
' and Name under a header; a sheet Gaps with Mobile and Name in columns B and C, one Mobile blank.
Public Class GetSheetsTests
    ''' <summary>
    ''' The workbook is looked up in a data folder beside the test binaries, so book.xlsx must be
    ''' copied there with the build.
    ''' </summary>
    Private Shared ReadOnly Book As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "book.xlsx")

    ''' <summary>
    ''' Selects a sheet by calling getcolum after loading the workbook; the column labels that later
    ''' calls take refer to that sheet, and tests call getcolum again before reading another sheet.
    ''' </summary>
    Private Shared Function Open(ByVal sheet As String) As GetSheets
        Dim sheets As New GetSheets()
        sheets.AddFilesToList(Book)
        sheets.getcolum(sheet)
        Return sheets
    End Function

    ' Runs work and returns the text of each message box it shows, closing the box.
    Private Shared Function MessageBoxes(ByVal work As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' The Windows Forms timer ticks through the message loop, which a modal message box keeps
        ' running, so each tick can read and close the open boxes and let work go on past them.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The forms are copied to a list first because closing one
                                   ' removes it from OpenForms during the loop.
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       ' The text comes from a non-public instance field named
                                       ' msgbox_text on each open form's type.
                                       texts.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        work()
        ' Polling stops once work returns, so texts holds the boxes in the order they were shown.
        timer.Dispose()
        Return texts
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so these lists start empty per test but add up
    ''' across calls within one test.
    ''' </summary>
    Private ReadOnly counter As New Label(), unique As New List(Of String), total As New List(Of String), pairs As New List(Of iList)

    ' Loads a column into a ListView with getcolumdata; each item has an empty subitem.
    Private Function Numbers(ByVal sheets As GetSheets, ByVal column As String, ByVal ch As Boolean) As List(Of String)
        Dim list As New ListView()
        ' With ch True the loaded numbers are added to unique; with False unique is left as it is.
        sheets.getcolumdata(list, counter, New List(Of String) From {column}, unique, ch)
        Assert.All(list.Items.Cast(Of ListViewItem), Sub(item) Assert.Equal("", item.SubItems(1).Text))
        Return list.Items.Cast(Of ListViewItem).Select(Function(item) item.Text).ToList()
    End Function

    ' Builds messages with CreateCustomMessage, ch set, and lists the items as "number: message".
    Private Function CustomMessages(ByVal sheets As GetSheets, ByVal column As String, ByVal message As String, ByVal fromVal As Integer, ByVal toVal As Integer, Optional ByVal demo As Boolean = False) As List(Of String)
        Dim list As New ListView()
        ' Field keys 1, 2 and 4 are the fields a message may fill; toVal comes before fromVal in
        ' the argument order.
        sheets.CreateCustomMessage(list, counter, New List(Of String) From {column}, message, New List(Of Integer) From {1, 2, 4}, New List(Of String), 0, total, pairs, True, toVal, fromVal, demo)
        Return list.Items.Cast(Of ListViewItem).Select(Function(item) item.Text & ": " & item.SubItems(1).Text).ToList()
    End Function

    <Fact>
    Public Sub AddFilesToListListsEverySheetMarkingEmptyOnes()
        Dim sheets As New GetSheets()
        ' A sheet with no filled cell is listed with " (Empty)" after its name.
        Assert.Equal({"Contacts", "Empty (Empty)", "Big", "Gaps"}, sheets.AddFilesToList(Book))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub GetcolumListsOnlyFilledColumns()
        Dim sheets As New GetSheets()
        sheets.AddFilesToList(Book)
        ' Labels carry the sheet's own column numbers: the empty column 2 of Contacts is skipped,
        ' and Gaps starts at 2 because column A is empty.
        Assert.Equal({"Column 1 - Name", "Column 3 - Mobile", "Column 4 - City"}, sheets.getcolum("Contacts"))
        Assert.Equal({"Column 2 - Mobile", "Column 3 - Name"}, sheets.getcolum("Gaps"))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub ColumnValuesRangeAndRowCount()
        Dim sheets = Open("Contacts")
        ' Row 1 is the header, so rows 2 to 4 are the first three values; the number 12 comes back
        ' as the text "12".
        Assert.Equal({"'072-123 4567", "072.555.1234", "12"}, sheets.getcolumdata("Column 3 - Mobile", 2, 4))
        Dim range = sheets.getRange("Column 3 - Mobile")
        ' The range spans rows 1 to 7 of the column, header included, matching the count of 7.
        Assert.Equal({1, 7}, {range.Row, range.Rows.Count})
        Assert.Equal(7L, sheets.getNumberOfData("Column 3 - Mobile"))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub EmptyColumnLabelAsksForAColumnAndGivesNoResult()
        Dim sheets = Open("Contacts")
        Dim texts = MessageBoxes(Sub()
                                     Assert.Null(sheets.getcolumdata("", 1, 2))
                                     Assert.Null(sheets.getRange(""))
                                     Assert.Equal(0L, sheets.getNumberOfData(""))
                                     Assert.Empty(Numbers(sheets, "", True))
                                     Assert.Empty(CustomMessages(sheets, "", "Hi", 1, 7))
                                 End Sub)
        ' Each of the five calls shows the prompt once and yields Nothing, zero or no items.
        Assert.Equal(Enumerable.Repeat("Please choose column for Mobile Numbers!", 5), texts)
        sheets.Close()
    End Sub

    <Fact>
    Public Sub ColumnTheSheetLacksShowsTheError()
        Dim sheets = Open("Gaps")
        Dim texts = MessageBoxes(Sub()
                                     Assert.Empty(Numbers(sheets, "Column 4 - City", True))
                                     Assert.Empty(CustomMessages(sheets, "Column 4 - City", "Hi", 1, 4))
                                 End Sub)
        ' Gaps has no column 4; each call shows one box, whose text is not checked.
        Assert.Equal(2, texts.Count)
        sheets.Close()
    End Sub

    <Fact>
    Public Sub CloseEndsTheWorkbook()
        Dim sheets = Open("Contacts")
        sheets.Close()
        Assert.ThrowsAny(Of Exception)(Function() sheets.getcolum("Contacts"))
    End Sub

    <Fact>
    Public Sub GetcolumdataLoadsStrippedNumbersOnceIntoUnique()
        Dim sheets = Open("Contacts")
        ' Only digits are kept, so "'072-123 4567" loads as 0721234567; the header and 12 give no
        ' item, and counter matches the four items.
        Assert.Equal({"0721234567", "0725551234", "721234567", "0721234567"}, Numbers(sheets, "Column 3 - Mobile", True))
        Assert.Equal("4", counter.Text)
        Assert.Equal({"0721234567", "0725551234", "721234567"}, unique)
        unique.Clear()
        Numbers(sheets, "Column 3 - Mobile", False)
        Assert.Empty(unique)
        sheets.getcolum("Gaps")
        ' The blank Mobile cell in Gaps gives no item.
        Assert.Equal({"0721111111", "0722222222"}, Numbers(sheets, "Column 2 - Mobile", False))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub CreateCustomMessageFillsFieldsFromTheRow()
        Dim sheets = Open("Contacts")
        Dim expected = {"'072-123 4567: Hi Ann in Oslo", "072.555.1234: Hi Bob in Rome", "721234567: Hi Dee in Lima", "'072-123 4567: Hi Eve in Kyiv"}
        ' Each <FIELD n> takes column n of the same row, and the number is shown as stored; pairs
        ' keeps one entry per stripped number, so Eve's repeat of Ann's number is left out.
        Assert.Equal(expected, CustomMessages(sheets, "Column 3 - Mobile", "Hi <FIELD 1> in <FIELD 4>", 1, 7))
        Assert.Equal(expected.Select(Function(item) item.Split(":"c)(0)), total)
        Assert.Equal(expected.Take(3), pairs.Select(Function(pair) pair.Number & ": " & pair.Message))
        sheets.getcolum("Gaps")
        Assert.Equal({"072-111 1111: Hi", "072-222 2222: Hi"}, CustomMessages(sheets, "Column 2 - Mobile", "Hi", 1, 4))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub ColumnOfMoreThan100RowsLoadsInFull()
        Dim sheets = Open("Big")
        Assert.Equal(Enumerable.Range(1, 250).Select(Function(n) CStr(700000000 + n)), Numbers(sheets, "Column 1 - Mobile", False))
        Assert.Equal("250", counter.Text)
        ' Rows 2 to 251 hold the 250 numbers, so toVal 251 covers them all.
        Assert.Equal(250, CustomMessages(sheets, "Column 1 - Mobile", "Hi", 1, 251).Count)
        sheets.Close()
    End Sub

    <Fact>
    Public Sub RowWindowOnASheetThatIsNotTheFirst()
        Dim sheets = Open("Big")
        ' Row n holds 700000000 + n - 1, so rows 5 to 8 give the numbers ending 4 to 7.
        Assert.Equal({"700000004: Hi N4", "700000005: Hi N5", "700000006: Hi N6", "700000007: Hi N7"}, CustomMessages(sheets, "Column 1 - Mobile", "Hi <FIELD 2>", 5, 8))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub DemoCutsLongMessagesAndAppendsTheFooter()
        Dim sheets = Open("Contacts")
        ' Whatever demo adds after the message "Hi" is taken as the footer.
        Dim footer = CustomMessages(sheets, "Column 3 - Mobile", "Hi", 1, 7, True)(0).Substring("'072-123 4567: Hi".Length)
        Assert.StartsWith(" - DEMO ", footer)
        Dim text = New String("x"c, 70)
        ' A 70-character message is cut to its first 61 characters before the footer.
        Assert.Equal("'072-123 4567: " & text.Remove(61) & footer, CustomMessages(sheets, "Column 3 - Mobile", text, 1, 7, True)(0))
        sheets.Close()
    End Sub
End Class
