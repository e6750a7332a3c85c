' Stand-in for the Microsoft Excel object library (Microsoft.Office.Interop.Excel): the application, its
' workbooks and windows, as the add-in's import models call them. CreateObject("Excel.Application") makes the
' Application through its ProgId; the workbook files are read and written with ClosedXML. Nothing is shown.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application

        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As Workbooks

        ''' <summary>The range Copy put on the clipboard (Nothing once CutCopyMode is set to False).</summary>
        Friend CopiedRange As Range
        Private _cutCopyMode As Object = False

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>1 (copy) while a range is copied; setting False empties the clipboard.</summary>
        Public Property CutCopyMode As Object
            Get
                Return _cutCopyMode
            End Get
            Set(value As Object)
                _cutCopyMode = value
                If Not CBool(value) Then CopiedRange = Nothing
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The workbook opened last and still open, or Nothing.</summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.Window)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return ActiveSheet.Cells
            End Get
        End Property

        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Return ActiveSheet.Range(Cell1, Cell2)
        End Function

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Quit()
            Do While ActiveWorkbook IsNot Nothing
                ActiveWorkbook.Close(False)
            Loop
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly _app As Application
        Friend ReadOnly Open_ As New List(Of Workbook)

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Friend ReadOnly Property Active As Workbook
            Get
                Return If(Open_.Count = 0, Nothing, Open_(Open_.Count - 1))
            End Get
        End Property

        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook(_app, New XLWorkbook(Filename))
            Open_.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly Book As XLWorkbook
        Private ReadOnly _wrappers As New Dictionary(Of IXLWorksheet, Worksheet)
        Friend ActiveSheet As Worksheet
        Public ReadOnly Property Sheets As Sheets
        Friend ReadOnly Window As Window

        Friend Sub New(app As Application, book As XLWorkbook)
            Me.App = app
            Me.Book = book
            Sheets = New Sheets(Me)
            Window = New Window(Me)
            Dim active As IXLWorksheet = book.Worksheets.FirstOrDefault(Function(ws) ws.TabActive)
            ActiveSheet = SheetFor(If(active, book.Worksheet(1)))
        End Sub

        ''' <summary>One Worksheet per sheet, so what is set on its ranges is kept.</summary>
        Friend Function SheetFor(ws As IXLWorksheet) As Worksheet
            If Not _wrappers.ContainsKey(ws) Then _wrappers(ws) = New Worksheet(Me, ws)
            Return _wrappers(ws)
        End Function

        ''' <summary>Writes the workbook back to its file, with the active sheet as the file's active tab.</summary>
        Public Sub Save()
            ActiveSheet.Sheet.SetTabActive()
            Book.Save()
        End Sub

        Public Sub Close(Optional SaveChanges As Object = False)
            If CBool(SaveChanges) Then Save()
            App.Workbooks.Open_.Remove(Me)
            Book.Dispose()
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly _book As Workbook

        Friend Sub New(book As Workbook)
            _book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _book.Book.Worksheets.Count
            End Get
        End Property

        ''' <summary>A sheet by position (from 1).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return _book.SheetFor(_book.Book.Worksheet(CInt(Index)))
            End Get
        End Property

        ''' <summary>Adds a new sheet before the active sheet and makes it the active one.</summary>
        Public Function Add() As Object
            Dim n As Integer = Count + 1
            Do While _book.Book.Worksheets.Contains("Sheet" & n)
                n += 1
            Loop
            Dim ws As IXLWorksheet = _book.Book.Worksheets.Add("Sheet" & n, _book.ActiveSheet.Sheet.Position)
            _book.ActiveSheet = _book.SheetFor(ws)
            Return _book.ActiveSheet
        End Function
    End Class

    ''' <summary>The window of a workbook: split and frozen panes (written into the file), Close.</summary>
    Public Class Window
        Private ReadOnly _book As Workbook
        Private _freezePanes As Boolean

        Friend Sub New(book As Workbook)
            _book = book
        End Sub

        Public Property SplitColumn As Integer
        Public Property SplitRow As Integer

        Public Property FreezePanes As Boolean
            Get
                Return _freezePanes
            End Get
            Set(value As Boolean)
                _freezePanes = value
                If value Then
                    _book.ActiveSheet.Sheet.SheetView.Freeze(SplitRow, SplitColumn)
                Else
                    _book.ActiveSheet.Sheet.SheetView.FreezeRows(0)
                    _book.ActiveSheet.Sheet.SheetView.FreezeColumns(0)
                End If
            End Set
        End Property

        Public Sub Close(Optional SaveChanges As Object = False)
            _book.Close(SaveChanges)
        End Sub
    End Class

End Namespace
