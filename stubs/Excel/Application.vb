' Stand-in for Excel's automation server (ProgId Excel.Application), which cannot be had here:
' workbooks whose sheets keep their cells and number formats; SaveAs writes the cells to an .xlsx
' file through MiniExcel. Only what the plug-in's report calls is here.
Imports System.Runtime.InteropServices
Imports MiniExcelLibs

Namespace Excel
    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly m_Workbooks As New Workbooks

        Public Property Visible As Boolean

        Public ReadOnly Property Workbooks(Optional index As Object = Nothing) As Object
            Get
                If index Is Nothing Then Return m_Workbooks
                Return m_Workbooks(CInt(index))
            End Get
        End Property

        ''' <summary>The sheets of the first workbook.</summary>
        Public ReadOnly Property Worksheets(index As Integer) As Worksheet
            Get
                ' Always the first workbook here, whereas Excel's Application.Worksheets gives the
                ' sheets of the active workbook.
                Return m_Workbooks(1).Worksheets(index)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here, whereas Excel's Quit closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly m_Books As New List(Of Workbook)

        Public Function Add() As Workbook
            m_Books.Add(New Workbook)
            Return m_Books.Last
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Workbook
            Get
                Return m_Books(index - 1)
            End Get
        End Property
    End Class

    Public Class Workbook
        Private ReadOnly m_Sheets As New List(Of Worksheet) From {New Worksheet}

        Public ReadOnly Property Worksheets(index As Integer) As Worksheet
            Get
                Return m_Sheets(index - 1)
            End Get
        End Property

        ''' <summary>Writes the first sheet's cells, from A1 to the last used cell.</summary>
        Public Sub SaveAs(FileName As String)
            ' Only the first sheet's values are written here, without number formats, whereas
            ' Excel saves every sheet with its formatting.
            Dim sheet As Worksheet = m_Sheets(0)
            Dim used As Range = sheet.UsedRange
            Dim rows As New List(Of Dictionary(Of String, Object))
            For r As Integer = 1 To used.LastRow
                Dim row As New Dictionary(Of String, Object)
                For c As Integer = 1 To used.LastColumn
                    Dim value As Object = sheet.Cell(r, c)
                    row(Range.ColumnName(c)) = If(TypeOf value Is String AndAlso CStr(value) = "", Nothing, value)
                Next
                rows.Add(row)
            Next
            MiniExcel.SaveAs(FileName, rows, printHeader:=False, overwriteFile:=True)
        End Sub
    End Class

    Public Class Worksheet
        Friend Const MaxRows As Integer = 1048576
        Private ReadOnly m_Cells As New Dictionary(Of Tuple(Of Integer, Integer), Object)
        Friend ReadOnly NumberFormats As New Dictionary(Of Integer, String)

        Friend Property Cell(row As Integer, column As Integer) As Object
            Get
                Dim value As Object = Nothing
                m_Cells.TryGetValue(Tuple.Create(row, column), value)
                Return value
            End Get
            Set(value As Object)
                If value Is Nothing Then
                    m_Cells.Remove(Tuple.Create(row, column))
                Else
                    m_Cells(Tuple.Create(row, column)) = value
                End If
            End Set
        End Property

        ''' <summary>An address such as A1, A1:BE20 or C:C.</summary>
        Public ReadOnly Property Range(address As String) As Range
            Get
                Return New Range(Me, address)
            End Get
        End Property

        Public ReadOnly Property Columns(address As String) As Range
            Get
                Return New Range(Me, address)
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                If m_Cells.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
                ' Starts at A1 here even when the leading rows or columns are empty, whereas
                ' Excel's UsedRange starts at the first used cell.
                Return New Range(Me, 1, 1, m_Cells.Keys.Max(Function(k) k.Item1), m_Cells.Keys.Max(Function(k) k.Item2))
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly m_Sheet As Worksheet
        Friend ReadOnly FirstRow, FirstColumn, LastRow, LastColumn As Integer

        Friend Sub New(sheet As Worksheet, firstRow As Integer, firstColumn As Integer, lastRow As Integer, lastColumn As Integer)
            m_Sheet = sheet
            Me.FirstRow = firstRow : Me.FirstColumn = firstColumn : Me.LastRow = lastRow : Me.LastColumn = lastColumn
        End Sub

        Friend Sub New(sheet As Worksheet, address As String)
            m_Sheet = sheet
            Dim parts As String() = address.ToUpperInvariant.Split(":"c)
            Parse(parts(0), FirstRow, FirstColumn, 1)
            Parse(parts(parts.Length - 1), LastRow, LastColumn, Worksheet.MaxRows)
        End Sub

        Private Shared Sub Parse(cell As String, ByRef row As Integer, ByRef column As Integer, rowIfNone As Integer)
            Dim letters As String = New String(cell.TakeWhile(AddressOf Char.IsLetter).ToArray)
            column = letters.Aggregate(0, Function(n, ch) n * 26 + (AscW(ch) - AscW("A"c) + 1))
            row = If(letters.Length < cell.Length, CInt(cell.Substring(letters.Length)), rowIfNone)
        End Sub

        Friend Shared Function ColumnName(column As Integer) As String
            Dim name As String = ""
            While column > 0
                name = ChrW(AscW("A"c) + (column - 1) Mod 26) & name
                column = (column - 1) \ 26
            End While
            Return name
        End Function

        Public Property NumberFormat As Object
            Get
                Dim format As String = Nothing
                m_Sheet.NumberFormats.TryGetValue(FirstColumn, format)
                Return If(format, "General")
            End Get
            Set(value As Object)
                ' Kept per whole column, so cells outside the range get the format too, whereas
                ' Excel formats only the cells of the range.
                For c As Integer = FirstColumn To LastColumn
                    m_Sheet.NumberFormats(c) = CStr(value)
                Next
            End Set
        End Property

        ''' <summary>One cell's value, or a 1-based [row, column] array for several cells.</summary>
        Public Property Value2 As Object
            Get
                If FirstRow = LastRow AndAlso FirstColumn = LastColumn Then Return m_Sheet.Cell(FirstRow, FirstColumn)
                Dim values = Array.CreateInstance(GetType(Object), {LastRow - FirstRow + 1, LastColumn - FirstColumn + 1}, {1, 1})
                For r As Integer = FirstRow To LastRow
                    For c As Integer = FirstColumn To LastColumn
                        values.SetValue(m_Sheet.Cell(r, c), r - FirstRow + 1, c - FirstColumn + 1)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values = TryCast(value, Array)
                For r As Integer = FirstRow To LastRow
                    For c As Integer = FirstColumn To LastColumn
                        If values Is Nothing Then
                            m_Sheet.Cell(r, c) = value
                        ElseIf r - FirstRow < values.GetLength(0) AndAlso c - FirstColumn < values.GetLength(1) Then
                            m_Sheet.Cell(r, c) = values.GetValue(r - FirstRow + values.GetLowerBound(0), c - FirstColumn + values.GetLowerBound(1))
                        End If
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(m_Sheet, 1, FirstColumn, Worksheet.MaxRows, LastColumn)
            End Get
        End Property

        ''' <summary>
        ''' Resizes nothing here, whereas Excel fits the column widths to their contents.
        ''' </summary>
        Public Sub AutoFit()
        End Sub
    End Class
End Namespace
