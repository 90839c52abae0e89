' Example.exe WORKBOOK SHEET COLUMN [MESSAGE [FROM TO [demo]]]
' Lists the sheets of WORKBOOK, the columns of SHEET and the values of COLUMN, a label as
' getcolum gives it, such as "Column 2 - Mobile". With MESSAGE, loads COLUMN's numbers into a
' ListView and builds MESSAGE for each, its "<FIELD n>" filled from column n, on rows FROM to TO.
Module Example
    Sub Main(ByVal args As String())
        Dim sheets As New Excel_Import.GetSheets()
        Console.WriteLine("Sheets:")
        For Each name In sheets.AddFilesToList(args(0))
            Console.WriteLine(name)
        Next
        Console.WriteLine("Columns of " & args(1) & ":")
        Dim labels = sheets.getcolum(args(1))
        For Each label In labels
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
        If args.Length > 3 Then
            Dim columns As New List(Of String) From {args(2)}
            Dim list As New ListView(), counter As New Label(), unique As New List(Of String)
            sheets.getcolumdata(list, counter, columns, unique, True)
            Console.WriteLine("Numbers:")
            For Each item As ListViewItem In list.Items
                Console.WriteLine(item.Text)
            Next
            Console.WriteLine("Counter: " & counter.Text)
            Console.WriteLine("Unique: " & String.Join(", ", unique))

            Dim keys = labels.Select(Function(label) CInt(Val(Mid(label, 8)))).ToList()
            Dim fromVal = If(args.Length > 5, CInt(args(4)), 1)
            Dim toVal = If(args.Length > 5, CInt(args(5)), CInt(count))
            Dim messages As New ListView(), total As New List(Of String), pairs As New List(Of Excel_Import.iList)
            sheets.CreateCustomMessage(messages, counter, columns, args(3), keys, New List(Of String), 0, total, pairs, True, toVal, fromVal, args.Last() = "demo")
            Console.WriteLine("Messages:")
            For Each item As ListViewItem In messages.Items
                Console.WriteLine(item.Text & ": " & item.SubItems(1).Text)
            Next
            Console.WriteLine("Numbers in all: " & total.Count)
            Console.WriteLine("Unique:")
            For Each pair In pairs
                Console.WriteLine(pair.Number & ": " & pair.Message)
            Next
        End If
        sheets.Close()
    End Sub
End Module
