' Stand-in for the Microsoft Excel object library (Microsoft.Office.Interop.Excel): a block of cells on a
' worksheet. Values and the sheet's structure (insert, delete, merge, clear, widths, hidden columns) go to the
' ClosedXML sheet; alignment, number format, fill, font, borders and conditional formats are kept as set.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Friend Enum RangeMode
        Cells
        Rows
        Columns
    End Enum

    Public Class Range
        Private Const xlCellTypeLastCell As Integer = 11

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly R1, C1, R2, C2 As Integer
        Private ReadOnly _mode As RangeMode

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, mode As RangeMode)
            Me.Sheet = sheet
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
            _mode = mode
        End Sub

        Private ReadOnly Property Cells As IXLRange
            Get
                Return Sheet.Sheet.Range(R1, C1, R2, C2)
            End Get
        End Property

        Private ReadOnly Property WholeColumns As Boolean
            Get
                Return R1 = 1 AndAlso R2 = Worksheet.MaxRows
            End Get
        End Property

        Private ReadOnly Property WholeRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = Worksheet.MaxColumns
            End Get
        End Property

        Private ReadOnly Property Format As RangeFormat
            Get
                Return Sheet.FormatOf(R1, C1, R2, C2)
            End Get
        End Property

        ''' <summary>(row, column) is a cell counted from this range's corner; one index is a row of Rows, a
        ''' column of Columns, or the n-th cell counted along the rows.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim n As Integer = CInt(RowIndex)
                If ColumnIndex IsNot Nothing Then
                    Return New Range(Sheet, R1 + n - 1, C1 + CInt(ColumnIndex) - 1, R1 + n - 1, C1 + CInt(ColumnIndex) - 1, RangeMode.Cells)
                End If
                Select Case _mode
                    Case RangeMode.Rows
                        Return New Range(Sheet, R1 + n - 1, C1, R1 + n - 1, C2, RangeMode.Cells)
                    Case RangeMode.Columns
                        Return New Range(Sheet, R1, C1 + n - 1, R2, C1 + n - 1, RangeMode.Cells)
                    Case Else
                        Dim width As Integer = C2 - C1 + 1
                        Return New Range(Sheet, R1 + (n - 1) \ width, C1 + (n - 1) Mod width, R1 + (n - 1) \ width, C1 + (n - 1) Mod width, RangeMode.Cells)
                End Select
            End Get
        End Property

        ''' <summary>One cell's value, or a 1-based two-dimensional array for a block. Setting an array fills the
        ''' block from it; setting one value fills every cell. Text that reads as a number or a date is stored as
        ''' one, as Excel does; "" empties the cell.</summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                If R1 = R2 AndAlso C1 = C2 Then Return FromCell(Sheet.Sheet.Cell(R1, C1).Value)
                Dim values As Array = Array.CreateInstance(GetType(Object), {R2 - R1 + 1, C2 - C1 + 1}, {1, 1})
                For r As Integer = R1 To R2
                    For c As Integer = C1 To C2
                        values.SetValue(FromCell(Sheet.Sheet.Cell(r, c).Value), r - R1 + 1, c - C1 + 1)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values As Array = TryCast(value, Array)
                For r As Integer = R1 To R2
                    For c As Integer = C1 To C2
                        If values Is Nothing Then
                            Sheet.Sheet.Cell(r, c).Value = ToCell(value)
                        ElseIf r - R1 <= values.GetUpperBound(0) - values.GetLowerBound(0) AndAlso c - C1 <= values.GetUpperBound(1) - values.GetLowerBound(1) Then
                            Sheet.Sheet.Cell(r, c).Value = ToCell(values.GetValue(values.GetLowerBound(0) + r - R1, values.GetLowerBound(1) + c - C1))
                        End If
                    Next
                Next
            End Set
        End Property

        Private Shared Function FromCell(v As XLCellValue) As Object
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.DateTime : Return v.GetDateTime()
                Case XLDataType.TimeSpan : Return v.GetTimeSpan().TotalDays
                Case Else : Return v.ToString()
            End Select
        End Function

        Private Shared Function ToCell(v As Object) As XLCellValue
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then Return Blank.Value
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is String Then
                If IsNumeric(v) Then Return CDbl(v)
                If IsDate(v) Then Return CDate(v)
                Return CStr(v)
            End If
            If IsNumeric(v) Then Return CDbl(v)
            Return v.ToString()
        End Function

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeMode.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeMode.Columns)
            End Get
        End Property

        ''' <summary>Rows of Rows, columns of Columns, otherwise cells.</summary>
        Public ReadOnly Property Count As Long
            Get
                Select Case _mode
                    Case RangeMode.Rows : Return R2 - R1 + 1
                    Case RangeMode.Columns : Return C2 - C1 + 1
                    Case Else : Return CLng(R2 - R1 + 1) * (C2 - C1 + 1)
                End Select
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, C1, Worksheet.MaxRows, C2, RangeMode.Columns)
            End Get
        End Property

        ''' <summary>Hides whole columns (or whole rows); other ranges cannot be hidden.</summary>
        Public WriteOnly Property Hidden As Boolean
            Set(value As Boolean)
                ' Whole rows are refused as well, unlike Excel, which can hide entire rows. The
                ' property cannot be read here, while Excel's Hidden can be.
                If Not WholeColumns Then Throw New InvalidOperationException("Unable to set the Hidden property: the range is not whole columns.")
                If value Then Sheet.Sheet.Columns(C1, C2).Hide() Else Sheet.Sheet.Columns(C1, C2).Unhide()
            End Set
        End Property

        ''' <summary>Where Ctrl+arrow from the first cell lands: the end of the run of filled cells, or the next
        ''' filled cell past the blanks, or the sheet's edge.</summary>
        Public Function [End](Direction As XlDirection) As Range
            Dim dr As Integer = If(Direction = XlDirection.xlUp, -1, If(Direction = XlDirection.xlDown, 1, 0))
            Dim dc As Integer = If(Direction = XlDirection.xlToLeft, -1, If(Direction = XlDirection.xlToRight, 1, 0))
            Dim r As Integer = R1, c As Integer = C1
            Dim lastRow As Integer = If(Sheet.Sheet.LastRowUsed() Is Nothing, 0, Sheet.Sheet.LastRowUsed().RowNumber())
            Dim lastCol As Integer = If(Sheet.Sheet.LastColumnUsed() Is Nothing, 0, Sheet.Sheet.LastColumnUsed().ColumnNumber())
            Dim inRun As Boolean = Not IsBlank(r, c) AndAlso InSheet(r + dr, c + dc) AndAlso Not IsBlank(r + dr, c + dc)
            If Not inRun Then
                ' Past the used area every cell is blank.
                If dr = -1 AndAlso r > lastRow + 1 Then r = Math.Max(lastRow + 1, 1)
                If dc = -1 AndAlso c > lastCol + 1 Then c = Math.Max(lastCol + 1, 1)
                If dr = 1 AndAlso r >= lastRow Then r = Worksheet.MaxRows
                If dc = 1 AndAlso c >= lastCol Then c = Worksheet.MaxColumns
            End If
            Do While InSheet(r + dr, c + dc)
                If inRun AndAlso IsBlank(r + dr, c + dc) Then Exit Do
                r += dr : c += dc
                If Not inRun AndAlso Not IsBlank(r, c) Then Exit Do
            Loop
            Return New Range(Sheet, r, c, r, c, RangeMode.Cells)
        End Function

        Private Function IsBlank(r As Integer, c As Integer) As Boolean
            Return Sheet.Sheet.Cell(r, c).IsEmpty()
        End Function

        Private Shared Function InSheet(r As Integer, c As Integer) As Boolean
            Return r >= 1 AndAlso c >= 1 AndAlso r <= Worksheet.MaxRows AndAlso c <= Worksheet.MaxColumns
        End Function

        ''' <summary>xlCellTypeLastCell (11): the cell at the last used row and column.</summary>
        Public Function SpecialCells(Type As Integer, Optional Value As Object = Nothing) As Range
            If Type <> xlCellTypeLastCell Then Throw New ArgumentException("Only xlCellTypeLastCell (11) is kept by this stand-in.")
            Dim used As Range = Sheet.UsedRange
            Return New Range(Sheet, used.R2, used.C2, used.R2, used.C2, RangeMode.Cells)
        End Function

        ''' <summary>Inserts whole rows, or else whole columns.</summary>
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            ' Shift and CopyOrigin are ignored. A range that is not whole rows inserts whole
            ' columns here, unlike Excel, which shifts only the range's cells down or right.
            If WholeRows Then
                Sheet.Sheet.Row(R1).InsertRowsAbove(R2 - R1 + 1)
                ShiftFormats(R1, R2 - R1 + 1, 0, 0)
            Else
                Sheet.Sheet.Column(C1).InsertColumnsBefore(C2 - C1 + 1)
                ShiftFormats(0, 0, C1, C2 - C1 + 1)
            End If
        End Sub

        ''' <summary>Deletes whole columns.</summary>
        Public Sub Delete(Optional Shift As Object = Nothing)
            ' Shift is ignored and whole columns are always deleted, even for a row range or a
            ' partial range. Excel would delete rows or shift the remaining cells instead.
            Sheet.Sheet.Columns(C1, C2).Delete()
            ShiftFormats(0, 0, C1, -(C2 - C1 + 1))
        End Sub

        ''' <summary>Moves the kept formatting with inserted (count &gt; 0) or deleted (count &lt; 0) rows or columns.</summary>
        Private Sub ShiftFormats(atRow As Integer, rowCount As Integer, atCol As Integer, colCount As Integer)
            Dim kept As New List(Of RangeFormat)
            For Each f As RangeFormat In Sheet.Formats.Values
                If rowCount < 0 AndAlso f.R1 >= atRow AndAlso f.R2 < atRow - rowCount Then Continue For
                If colCount < 0 AndAlso f.C1 >= atCol AndAlso f.C2 < atCol - colCount Then Continue For
                If rowCount <> 0 AndAlso f.R1 >= atRow Then f.R1 += rowCount : f.R2 += rowCount
                If colCount <> 0 AndAlso f.C1 >= atCol Then f.C1 += colCount : f.C2 += colCount
                kept.Add(f)
            Next
            Sheet.Formats.Clear()
            For Each f As RangeFormat In kept
                Sheet.Formats(RangeFormat.KeyOf(f.R1, f.C1, f.R2, f.C2)) = f
            Next
        End Sub

        Public Property HorizontalAlignment As Object
            Get
                Return Format.HorizontalAlignment
            End Get
            Set(value As Object)
                Format.HorizontalAlignment = value
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return Format.VerticalAlignment
            End Get
            Set(value As Object)
                Format.VerticalAlignment = value
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Return Format.NumberFormat
            End Get
            Set(value As Object)
                Format.NumberFormat = value
            End Set
        End Property

        ''' <summary>The width of the first column; setting it sets every column of the range.</summary>
        Public Property ColumnWidth As Object
            Get
                ' This returns the first column's width even when the columns differ, unlike
                ' Excel, which gives Null in that case.
                Return Sheet.Sheet.Column(C1).Width
            End Get
            Set(value As Object)
                For c As Integer = C1 To C2
                    Sheet.Sheet.Column(c).Width = CDbl(value)
                Next
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return Format.Interior
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return Format.Font
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return Format.Borders
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return Format.FormatConditions
            End Get
        End Property

        Public Sub Merge(Optional Across As Object = Nothing)
            ' Across is ignored and the whole block becomes one merged area, unlike Excel, where
            ' Across True merges each row separately.
            Cells.Merge()
        End Sub

        ''' <summary>Fits the used columns of the range to their contents.</summary>
        Public Sub AutoFit()
            Dim lastCol As Integer = If(Sheet.Sheet.LastColumnUsed() Is Nothing, 0, Sheet.Sheet.LastColumnUsed().ColumnNumber())
            If Math.Min(C2, lastCol) >= C1 Then Sheet.Sheet.Columns(C1, Math.Min(C2, lastCol)).AdjustToContents()
        End Sub

        ''' <summary>Empties the cells and drops the formatting kept inside the range.</summary>
        Public Sub Clear()
            Cells.Clear()
            For Each f As RangeFormat In Sheet.Formats.Values.ToList()
                If f.R1 >= R1 AndAlso f.R2 <= R2 AndAlso f.C1 >= C1 AndAlso f.C2 <= C2 Then Sheet.Formats.Remove(RangeFormat.KeyOf(f.R1, f.C1, f.R2, f.C2))
            Next
        End Sub

        Public Sub ClearContents()
            Cells.Clear(XLClearOptions.Contents)
        End Sub

        ''' <summary>Makes this range's sheet the active one.</summary>
        Public Sub [Select]()
            ' Only the sheet becomes active and no cell selection is kept, unlike Excel, which
            ' also selects the range.
            Sheet.Parent.ActiveSheet = Sheet
        End Sub

        ''' <summary>Puts the range on the clipboard (CutCopyMode becomes 1).</summary>
        Public Sub Copy()
            Sheet.Parent.App.CopiedRange = Me
            Sheet.Parent.App.CutCopyMode = 1
        End Sub

        ''' <summary>Pastes the copied range over this one, repeated down and across: xlPasteFormats copies the kept
        ''' formatting, any other type the values.</summary>
        Public Sub PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing)
            Dim source As Range = Sheet.Parent.App.CopiedRange
            If source Is Nothing Then Throw New InvalidOperationException("PasteSpecial: nothing has been copied.")
            Dim height As Integer = source.R2 - source.R1 + 1, width As Integer = source.C2 - source.C1 + 1
            If Paste IsNot Nothing AndAlso CInt(Paste) = XlPasteType.xlPasteFormats Then
                For Each f As RangeFormat In source.Sheet.Formats.Values.ToList()
                    If f.R1 < source.R1 OrElse f.R2 > source.R2 OrElse f.C1 < source.C1 OrElse f.C2 > source.C2 Then Continue For
                    For dr As Integer = R1 - source.R1 To R2 - f.R2 Step height
                        For dc As Integer = C1 - source.C1 To C2 - f.C2 Step width
                            If dr = 0 AndAlso dc = 0 AndAlso Sheet Is source.Sheet Then Continue For
                            Dim pasted As RangeFormat = f.Copy(f.R1 + dr, f.C1 + dc, f.R2 + dr, f.C2 + dc)
                            Sheet.Formats(RangeFormat.KeyOf(pasted.R1, pasted.C1, pasted.R2, pasted.C2)) = pasted
                        Next
                    Next
                Next
            Else
                ' Operation, SkipBlanks and Transpose are ignored. Any paste type other than
                ' xlPasteFormats copies only values, unlike Excel's default paste, which also
                ' brings formats and formulas.
                For r As Integer = R1 To R2
                    For c As Integer = C1 To C2
                        Sheet.Sheet.Cell(r, c).Value = source.Sheet.Sheet.Cell(source.R1 + (r - R1) Mod height, source.C1 + (c - C1) Mod width).Value
                    Next
                Next
            End If
        End Sub
    End Class

    Public Class Interior
        Public Property Color As Object
        Public Property ColorIndex As Object
        Public Property Pattern As Object
        Public Property PatternColorIndex As Object
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object
        Public Property PatternTintAndShade As Object

        Friend Function Copy() As Interior
            Return CType(MemberwiseClone(), Interior)
        End Function
    End Class

    Public Class Font
        Public Property Bold As Object
        Public Property Italic As Object
        Public Property ColorIndex As Object

        Friend Function Copy() As Font
            Return CType(MemberwiseClone(), Font)
        End Function
    End Class

    Public Class Border
        Public Property LineStyle As Object
        Public Property Weight As Object
        Public Property ColorIndex As Object
    End Class

    ''' <summary>The borders of a range by XlBordersIndex (7 left ... 12 inside horizontal).</summary>
    Public Class Borders
        Friend ReadOnly Items As New Dictionary(Of Integer, Border)

        Default Public ReadOnly Property Item(Index As Object) As Border
            Get
                If Not Items.ContainsKey(CInt(Index)) Then Items(CInt(Index)) = New Border
                Return Items(CInt(Index))
            End Get
        End Property
    End Class

    Public Class FormatCondition
        Public Property Type As Object
        Public Property Formula1 As Object
        Public Property Font As New Font
        Public Property Interior As New Interior
    End Class

    Public Class FormatConditions
        Friend ReadOnly Items As New List(Of FormatCondition)

        ''' <summary>The conditions from 1.</summary>
        Default Public ReadOnly Property Item(Index As Object) As FormatCondition
            Get
                Return Items(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(Type As Object, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing) As FormatCondition
            ' Operator and Formula2 are ignored here, unlike Excel, which uses them for cell-value
            ' conditions.
            Dim condition As New FormatCondition With {.Type = Type, .Formula1 = Formula1}
            Items.Add(condition)
            Return condition
        End Function

        Public Sub Delete()
            Items.Clear()
        End Sub
    End Class

End Namespace
