' Stand-in for the Microsoft Excel object library (Microsoft.Office.Interop.Excel): a worksheet over a ClosedXML
' sheet. It keeps the formatting set on its ranges (by range address) without drawing anything.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Wraps a ClosedXML sheet as an Excel worksheet whose Cells, Rows, Columns, UsedRange and
    ''' Range members hand out Range objects over row and column bounds, while formatting is kept in
    ''' a dictionary keyed by address.
    ''' </summary>
    Public Class Worksheet
        Friend Const MaxRows As Integer = 1048576
        Friend Const MaxColumns As Integer = 16384

        Friend ReadOnly Parent As Workbook
        Friend ReadOnly Sheet As IXLWorksheet
        Friend ReadOnly Formats As New Dictionary(Of String, RangeFormat)

        Friend Sub New(parent As Workbook, sheet As IXLWorksheet)
            Me.Parent = parent
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeMode.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeMode.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeMode.Columns)
            End Get
        End Property

        ''' <summary>From the first to the last cell holding a value (A1 on an empty sheet).</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used As IXLRange = Sheet.RangeUsed()
                If used Is Nothing Then Return New Range(Me, 1, 1, 1, 1, RangeMode.Cells)
                Return New Range(Me, used.RangeAddress.FirstAddress.RowNumber, used.RangeAddress.FirstAddress.ColumnNumber,
                                 used.RangeAddress.LastAddress.RowNumber, used.RangeAddress.LastAddress.ColumnNumber, RangeMode.Cells)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:G9"), or the block spanning two ranges (cells).</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim first As Range = AsRange(Cell1)
            If Cell2 Is Nothing Then Return first
            Dim second As Range = AsRange(Cell2)
            Return New Range(Me, Math.Min(first.R1, second.R1), Math.Min(first.C1, second.C1),
                             Math.Max(first.R2, second.R2), Math.Max(first.C2, second.C2), RangeMode.Cells)
        End Function

        Private Function AsRange(cell As Object) As Range
            If TypeOf cell Is Range Then Return CType(cell, Range)
            Dim address As IXLRangeAddress = Sheet.Range(CStr(cell)).RangeAddress
            Return New Range(Me, address.FirstAddress.RowNumber, address.FirstAddress.ColumnNumber,
                             address.LastAddress.RowNumber, address.LastAddress.ColumnNumber, RangeMode.Cells)
        End Function

        ''' <summary>The formatting kept for one range address (made on first use).</summary>
        Friend Function FormatOf(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As RangeFormat
            Dim key As String = RangeFormat.KeyOf(r1, c1, r2, c2)
            ' Formatting is kept per exact address, so what is set on A1:B2 is not seen through A1
            ' or any other overlapping range, unlike Excel, where formatting belongs to each cell.
            If Not Formats.ContainsKey(key) Then Formats(key) = New RangeFormat With {.R1 = r1, .C1 = c1, .R2 = r2, .C2 = c2}
            Return Formats(key)
        End Function
    End Class

    ''' <summary>What was set on a range's formatting members.</summary>
    Friend Class RangeFormat
        Friend R1, C1, R2, C2 As Integer
        Friend HorizontalAlignment As Object
        Friend VerticalAlignment As Object
        Friend NumberFormat As Object = "General"
        Friend Interior As New Interior
        Friend Font As New Font
        Friend Borders As New Borders
        Friend FormatConditions As New FormatConditions

        ''' <summary>A copy of this formatting for another address (what pasting formats makes).</summary>
        Friend Function Copy(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As RangeFormat
            Dim f As RangeFormat = CType(MemberwiseClone(), RangeFormat)
            f.R1 = r1 : f.C1 = c1 : f.R2 = r2 : f.C2 = c2
            f.Interior = Interior.Copy()
            f.Font = Font.Copy()
            f.Borders = New Borders
            For Each pair In Borders.Items
                f.Borders.Items(pair.Key) = New Border With {.LineStyle = pair.Value.LineStyle, .Weight = pair.Value.Weight, .ColorIndex = pair.Value.ColorIndex}
            Next
            f.FormatConditions = New FormatConditions
            For Each condition As FormatCondition In FormatConditions.Items
                f.FormatConditions.Items.Add(New FormatCondition With {.Type = condition.Type, .Formula1 = condition.Formula1, .Font = condition.Font.Copy(), .Interior = condition.Interior.Copy()})
            Next
            Return f
        End Function

        Friend Shared Function KeyOf(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As String
            Return r1 & "," & c1 & "," & r2 & "," & c2
        End Function
    End Class

End Namespace
