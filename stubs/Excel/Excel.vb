' Stands in for Microsoft Excel, the host program, which is not on these machines: the members
' that GetSheets calls through late binding, with Excel's meaning, on real workbooks read with
' ExcelDataReader. Cell values come as Excel gives them: Double, String, or Nothing when empty.

Public Class Application
    Friend Const MaxRows As Integer = 1048576, MaxColumns As Integer = 16384
    Friend Active As Workbook

    Public Property Visible As Boolean
    Public ReadOnly Property WorksheetFunction As New WorksheetFunction

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return New Workbooks(Me)
        End Get
    End Property

    ' The sheet of that name in the active workbook.
    Public ReadOnly Property Worksheets(ByVal name As String) As Worksheet
        Get
            Return Active.Worksheets.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ' The cells that both ranges hold, or Nothing; ranges of two sheets are an error.
    Public Function Intersect(ByVal a As Range, ByVal b As Range) As Range
        If a.Sheet IsNot b.Sheet Then Throw New ArgumentException("Intersect method of Application class failed")
        Dim top = Math.Max(a.Top, b.Top), left = Math.Max(a.Left, b.Left)
        Dim bottom = Math.Min(a.Bottom, b.Bottom), right = Math.Min(a.Right, b.Right)
        If top > bottom OrElse left > right Then Return Nothing
        Return New Range(a.Sheet, top, left, bottom, right)
    End Function

    Public Sub Quit()
        Active = Nothing
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly app As Application

    Friend Sub New(ByVal app As Application)
        Me.app = app
    End Sub

    Public Function Open(ByVal filename As String) As Workbook
        app.Active = New Workbook(filename)
        Return app.Active
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Worksheets As New List(Of Worksheet)

    Friend Sub New(ByVal filename As String)
        Using stream = IO.File.OpenRead(filename), reader = ExcelReaderFactory.CreateReader(stream)
            Do
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    For c = 0 To reader.FieldCount - 1
                        row(c) = reader.GetValue(c)
                    Next
                    rows.Add(row)
                End While
                Worksheets.Add(New Worksheet(reader.Name, rows))
            Loop While reader.NextResult()
        End Using
    End Sub

    Public Sub Close()
        Worksheets.Clear()
    End Sub
End Class

Public Class WorksheetFunction
    Public Function CountA(ByVal range As Range) As Double
        Return range.Filled().Count()
    End Function
End Class

Public Class Worksheet
    Public ReadOnly Property Name As String
    Friend ReadOnly Rows As List(Of Object())

    Friend Sub New(ByVal name As String, ByVal rows As List(Of Object()))
        Me.Name = name
        Me.Rows = rows
    End Sub

    Friend Function Cell(ByVal row As Integer, ByVal column As Integer) As Object
        If row > Rows.Count OrElse column > Rows(row - 1).Length Then Return Nothing
        Return Rows(row - 1)(column - 1)
    End Function

    ' The box from the first to the last filled cell; A1 on an empty sheet.
    Public ReadOnly Property UsedRange As Range
        Get
            Dim cells = New Range(Me, 1, 1, Application.MaxRows, Application.MaxColumns).Filled().ToList()
            If cells.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
            Return New Range(Me, cells.Min(Function(c) c.Top), cells.Min(Function(c) c.Left),
                             cells.Max(Function(c) c.Top), cells.Max(Function(c) c.Left))
        End Get
    End Property

    ' The whole column n.
    Public ReadOnly Property Columns(ByVal n As Integer) As Range
        Get
            Return New Range(Me, 1, n, Application.MaxRows, n)
        End Get
    End Property

    ' Whole rows, from an address such as "5:10".
    Public ReadOnly Property Range(ByVal address As String) As Range
        Get
            Dim rows = address.Split(":"c)
            Return New Range(Me, CInt(rows(0)), 1, CInt(rows(1)), Application.MaxColumns)
        End Get
    End Property
End Class

Public Class Range
    Implements IEnumerable

    Friend ReadOnly Sheet As Worksheet
    Friend ReadOnly Top, Left, Bottom, Right As Integer
    Private ReadOnly countOf As String

    Friend Sub New(ByVal sheet As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer, Optional ByVal countOf As String = "cells")
        Me.Sheet = sheet
        Me.Top = top
        Me.Left = left
        Me.Bottom = bottom
        Me.Right = right
        Me.countOf = countOf
    End Sub

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(Sheet, Top, Left, Bottom, Right, "rows")
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(Sheet, Top, Left, Bottom, Right, "columns")
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If countOf = "rows" Then Return Bottom - Top + 1
            If countOf = "columns" Then Return Right - Left + 1
            Return (Bottom - Top + 1) * (Right - Left + 1)
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return Me
        End Get
    End Property

    ' A cell counted from the first cell of the range; with one index, left to right, then down.
    Default Public ReadOnly Property Item(ByVal row As Integer, Optional ByVal column As Integer = 0) As Range
        Get
            If column = 0 Then
                Dim width = Right - Left + 1
                column = (row - 1) Mod width + 1
                row = (row - 1) \ width + 1
            End If
            Return New Range(Sheet, Top + row - 1, Left + column - 1, Top + row - 1, Left + column - 1)
        End Get
    End Property

    ' The value of the first cell.
    Public ReadOnly Property Value As Object
        Get
            Return Sheet.Cell(Top, Left)
        End Get
    End Property

    Public ReadOnly Property Row As Integer
        Get
            Return Top
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return Left
        End Get
    End Property

    ' The filled cells, row by row, without walking the empty rest of whole rows or columns.
    Friend Iterator Function Filled() As IEnumerable(Of Range)
        For r = Top To Math.Min(Bottom, Sheet.Rows.Count)
            For c = Left To Math.Min(Right, Sheet.Rows(r - 1).Length)
                If Sheet.Cell(r, c) IsNot Nothing Then Yield New Range(Sheet, r, c, r, c)
            Next
        Next
    End Function

    Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        For r = Top To Bottom
            For c = Left To Right
                Yield New Range(Sheet, r, c, r, c)
            Next
        Next
    End Function
End Class
