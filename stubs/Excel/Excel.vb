' Stand-in for Microsoft Excel, which can't be had here: the members that Form1's
' GatherAndReportData calls late-bound, and no others. The workbook is kept in ClosedXML, which
' SaveAs writes as a real .xlsx.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

<ProgId("Excel.Application")>
Public Class Application
    Friend ActiveWorkbook As Workbook

    Public ReadOnly Property Workbooks As New Workbooks(Me)

    Public ReadOnly Property ActiveWindow As Window
        Get
            ' With no workbook added this still gives a Window, over a null workbook, where
            ' Excel's ActiveWindow is Nothing.
            Return New Window(ActiveWorkbook)
        End Get
    End Property

    Public Sub Quit()
        For Each book As Workbook In Workbooks.Items
            book.Book.Dispose()
        Next
        Workbooks.Items.Clear()
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly owner As Application
    Friend ReadOnly Items As New List(Of Workbook)

    Friend Sub New(ByVal application As Application)
        owner = application
    End Sub

    Public Function Add() As Workbook
        Dim book As New Workbook(owner)
        Items.Add(book)
        owner.ActiveWorkbook = book
        Return book
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Application As Application
    Friend ReadOnly Book As New XLWorkbook()
    Friend ActiveSheet As IXLWorksheet

    Friend Sub New(ByVal owner As Application)
        Application = owner
        ' A new workbook holds three sheets, as Excel's default did.
        For i As Integer = 1 To 3
            Book.Worksheets.Add("Sheet" & i)
        Next
        ActiveSheet = Book.Worksheet(1)
    End Sub

    Public ReadOnly Property Worksheets As New Sheets(Me)

    ''' <summary>Like Excel, this makes no missing folder: the file is opened first.</summary>
    Public Sub SaveAs(ByVal Filename As String)
        ' An existing file is overwritten without asking, where Excel, with alerts on, asks before
        ' replacing it.
        Using file As New IO.FileStream(Filename, IO.FileMode.Create)
            Book.SaveAs(file)
        End Using
    End Sub
End Class

Public Class Sheets
    Private ReadOnly owner As Workbook

    Friend Sub New(ByVal workbook As Workbook)
        owner = workbook
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
        Get
            Return New Worksheet(owner, owner.Book.Worksheet(index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return owner.Book.Worksheets.Count
        End Get
    End Property

    ''' <summary>
    ''' Adds a sheet before the active one and makes it active, as Excel does.
    ''' </summary>
    Public Function Add() As Worksheet
        Dim number As Integer = Count + 1
        While owner.Book.Worksheets.Contains("Sheet" & number)
            number += 1
        End While
        owner.ActiveSheet = owner.Book.Worksheets.Add("Sheet" & number, owner.ActiveSheet.Position)
        Return New Worksheet(owner, owner.ActiveSheet)
    End Function
End Class

Public Class Worksheet
    Private ReadOnly owner As Workbook
    Friend ReadOnly Sheet As IXLWorksheet

    Friend Sub New(ByVal workbook As Workbook, ByVal worksheet As IXLWorksheet)
        owner = workbook
        Sheet = worksheet
    End Sub

    Public Property Name As String
        Get
            Return Sheet.Name
        End Get
        Set(ByVal value As String)
            Sheet.Name = value
        End Set
    End Property

    Public ReadOnly Property Application As Application
        Get
            Return owner.Application
        End Get
    End Property

    Public Function Range(ByVal address As String) As Range
        Return New Range(Sheet.Range(address))
    End Function

    Public Sub Activate()
        owner.ActiveSheet = Sheet
    End Sub

    Public Sub Move(ByVal After As Worksheet)
        Sheet.Position = If(Sheet.Position < After.Sheet.Position, After.Sheet.Position, After.Sheet.Position + 1)
    End Sub
End Class

Public Class Range
    Private ReadOnly cells As IXLRange

    Friend Sub New(ByVal range As IXLRange)
        cells = range
    End Sub

    ''' <summary>
    ''' A single value fills every cell; a two-dimensional array fills the cells from its top-left
    ''' corner, as far as the range reaches.
    ''' </summary>
    Public WriteOnly Property Value As Object
        Set(ByVal value As Object)
            Dim values As Array = TryCast(value, Array)
            Dim first As IXLAddress = cells.RangeAddress.FirstAddress
            For Each cell As IXLCell In cells.Cells()
                Dim row As Integer = cell.Address.RowNumber - first.RowNumber
                Dim column As Integer = cell.Address.ColumnNumber - first.ColumnNumber
                ' A one-dimensional array fails here, where Excel takes it as a row. A range that
                ' reaches past the array's end also fails, where Excel fills those cells with
                ' #N/A.
                Dim item As Object = If(values Is Nothing, value, values.GetValue(row, column))
                cell.Value = If(item Is Nothing OrElse IsDBNull(item), Blank.Value, XLCellValue.FromObject(item))
            Next
        End Set
    End Property

    Public ReadOnly Property Font As IXLFont
        Get
            Return cells.Style.Font
        End Get
    End Property

    Public Function Resize(ByVal RowSize As Integer, ByVal ColumnSize As Integer) As Range
        Dim first As IXLAddress = cells.RangeAddress.FirstAddress
        Return New Range(cells.Worksheet.Range(first.RowNumber, first.ColumnNumber, first.RowNumber + RowSize - 1, first.ColumnNumber + ColumnSize - 1))
    End Function

    Public Function AutoFilter() As Object
        ' This always turns the filter on, where Excel's AutoFilter with no arguments turns it off
        ' when it is already on.
        cells.SetAutoFilter()
        Return True
    End Function

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(cells.Worksheet.Range(1, cells.RangeAddress.FirstAddress.ColumnNumber, XLHelper.MaxRowNumber, cells.RangeAddress.LastAddress.ColumnNumber))
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return Me
        End Get
    End Property

    Public Function AutoFit() As Object
        cells.Worksheet.Columns(cells.RangeAddress.FirstAddress.ColumnNumber, cells.RangeAddress.LastAddress.ColumnNumber).AdjustToContents()
        Return True
    End Function

    Public Function [Select]() As Object
        ' Only the range's first cell becomes the active cell, where Excel selects the whole
        ' range.
        cells.Worksheet.ActiveCell = cells.FirstCell()
        Return True
    End Function
End Class

Public Class Window
    Private ReadOnly book As Workbook

    Friend Sub New(ByVal workbook As Workbook)
        book = workbook
    End Sub

    ''' <summary>
    ''' Freezes the rows above and the columns left of the active sheet's selected cell.
    ''' </summary>
    Public WriteOnly Property FreezePanes As Boolean
        Set(ByVal value As Boolean)
            Dim cell As IXLCell = book.ActiveSheet.ActiveCell
            If value AndAlso cell IsNot Nothing Then
                book.ActiveSheet.SheetView.Freeze(cell.Address.RowNumber - 1, cell.Address.ColumnNumber - 1)
            Else
                book.ActiveSheet.SheetView.Freeze(0, 0)
            End If
        End Set
    End Property
End Class
