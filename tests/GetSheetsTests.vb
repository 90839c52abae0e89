' The jobs of GetSheets, through the Excel stand-in, on data/book.xlsx: a sheet Contacts with
' Name, an empty column, Mobile and City; an empty sheet; a sheet Big with 250 rows of Mobile
' and Name under a header.
Public Class GetSheetsTests
    Private Shared ReadOnly Book As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "book.xlsx")

    Private Shared Function Open(ByVal sheet As String) As GetSheets
        Dim sheets As New GetSheets()
        sheets.AddFilesToList(Book)
        sheets.getcolum(sheet)
        Return sheets
    End Function

    ' Runs work and returns the text of each message box it shows, closing the box.
    Private Shared Function MessageBoxes(ByVal work As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       texts.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        work()
        timer.Dispose()
        Return texts
    End Function

    <Fact>
    Public Sub AddFilesToListListsEverySheetMarkingEmptyOnes()
        Dim sheets As New GetSheets()
        Assert.Equal({"Contacts", "Empty (Empty)", "Big"}, sheets.AddFilesToList(Book))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub GetcolumListsOnlyFilledColumns()
        Dim sheets As New GetSheets()
        sheets.AddFilesToList(Book)
        Assert.Equal({"Column 1 - Name", "Column 3 - Mobile", "Column 4 - City"}, sheets.getcolum("Contacts"))
        sheets.Close()
    End Sub

    <Fact>
    Public Sub ColumnValuesRangeAndRowCount()
        Dim sheets = Open("Contacts")
        Assert.Equal({"'072-123 4567", "072.555.1234", "12"}, sheets.getcolumdata("Column 3 - Mobile", 2, 4))
        Dim range = sheets.getRange("Column 3 - Mobile")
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
                                 End Sub)
        Assert.Equal(Enumerable.Repeat("Please choose column for Mobile Numbers!", 3), texts)
        sheets.Close()
    End Sub

    <Fact>
    Public Sub CloseEndsTheWorkbook()
        Dim sheets = Open("Contacts")
        sheets.Close()
        Assert.ThrowsAny(Of Exception)(Function() sheets.getcolum("Contacts"))
    End Sub
End Class
