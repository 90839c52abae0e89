' Example.exe WORKBOOK SHEET COLUMN [MESSAGE [FROM TO [demo]]]
' Lists the sheets of WORKBOOK, the columns of SHEET and the values of COLUMN, a label as
' getcolum gives it, such as "Column 2 - Mobile".
Module Example
    Sub Main(ByVal args As String())
        Dim sheets As New Excel_Import.GetSheets()
        Console.WriteLine("Sheets:")
        For Each name In sheets.AddFilesToList(args(0))
            Console.WriteLine(name)
        Next
        Console.WriteLine("Columns of " & args(1) & ":")
        For Each label In sheets.getcolum(args(1))
            Console.WriteLine(label)
        Next
        Dim count = sheets.getNumberOfData(args(2))
        Console.WriteLine("Rows: " & count)
        Dim range = sheets.getRange(args(2))
        Console.WriteLine("Range: first row " & range.Row & ", " & range.Rows.Count & " rows")
        Console.WriteLine("Values:")
        For Each value In sheets.getcolumdata(args(2), 1, count)
            Console.WriteLine(value)
        Next
        sheets.Close()
    End Sub
End Module
