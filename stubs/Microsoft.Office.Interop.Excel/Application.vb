' Stand-in for Excel itself, which is not on this machine: the objects that src/excel.vb drives
' late-bound after CreateObject("Excel.Application"), with the workbook work handed on to NPOI.
' Formats, fonts and column fits set on ranges are kept as set, not written to the file.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.SS
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' The Excel application. Showing it prints each open workbook to standard output.
    ''' </summary>
    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' The range that the last Copy took.
        ''' </summary>
        Friend Copied As Range

        ''' <summary>
        ''' The open workbooks.
        ''' </summary>
        Public ReadOnly Property Workbooks As New Workbooks(Me)

        ''' <summary>
        ''' Whether a person sees Excel: setting it to True prints every open workbook.
        ''' </summary>
        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                If value Then
                    For Each book As Workbook In Workbooks.Books
                        book.Print(Console.Out)
                    Next
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The open workbooks of one application.
    ''' </summary>
    Public Class Workbooks
        Private ReadOnly app As Application
        Friend ReadOnly Books As New List(Of Workbook)

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' Opens an .xls or .xlsx file.
        ''' </summary>
        Public Function Open(Filename As String) As Workbook
            Books.Add(New Workbook(app, WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(Filename))), Filename))
            Return Books(Books.Count - 1)
        End Function

        ''' <summary>
        ''' Adds a new, unsaved workbook with one sheet.
        ''' </summary>
        Public Function Add() As Workbook
            Dim npoi As New XSSFWorkbook()
            npoi.CreateSheet("Sheet1")
            Books.Add(New Workbook(app, npoi, "Book" & (Books.Count + 1).ToString))
            Return Books(Books.Count - 1)
        End Function
    End Class

    ''' <summary>
    ''' One workbook: its sheets in NPOI, its chart sheets kept as set.
    ''' </summary>
    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly Npoi As IWorkbook
        Private ReadOnly path As String
        Private ReadOnly wrappers As New Dictionary(Of ISheet, Worksheet)
        Private evaluator As IFormulaEvaluator

        Friend Sub New(app As Application, npoi As IWorkbook, path As String)
            Me.App = app
            Me.Npoi = npoi
            Me.path = path
            Worksheets = New Sheets(Me)
        End Sub

        ''' <summary>
        ''' The worksheets, by name or by 1-based position.
        ''' </summary>
        Public ReadOnly Property Worksheets As Sheets

        ''' <summary>
        ''' The same worksheets as Worksheets.
        ''' </summary>
        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        ''' <summary>
        ''' The chart sheets.
        ''' </summary>
        Public ReadOnly Property Charts As New Charts

        ''' <summary>
        ''' Writes the workbook back to the file it was opened from, in its own format.
        ''' </summary>
        Public Sub Save()
            Using stream As FileStream = File.Create(path)
                Npoi.Write(stream)
            End Using
        End Sub

        Friend Function Sheet(npoiSheet As ISheet) As Worksheet
            If Not wrappers.ContainsKey(npoiSheet) Then
                wrappers(npoiSheet) = New Worksheet(Me, npoiSheet)
            End If
            Return wrappers(npoiSheet)
        End Function

        ''' <summary>
        ''' A cell's value as Excel gives it: a formula as its result, an empty cell as Nothing.
        ''' </summary>
        Friend Function ValueOf(cell As ICell) As Object
            If cell Is Nothing Then Return Nothing
            Dim type As CellType = cell.CellType
            If type = CellType.Formula Then
                If evaluator Is Nothing Then
                    evaluator = Npoi.GetCreationHelper().CreateFormulaEvaluator()
                End If
                Dim result As CellValue = evaluator.Evaluate(cell)
                Select Case result.CellType
                    Case CellType.Numeric
                        Return result.NumberValue
                    Case CellType.String
                        Return result.StringValue
                    Case CellType.Boolean
                        Return result.BooleanValue
                    Case CellType.Error
                        Return result.FormatAsString()
                End Select
                Return Nothing
            End If
            Select Case type
                Case CellType.Numeric
                    Return cell.NumericCellValue
                Case CellType.String
                    Return cell.StringCellValue
                Case CellType.Boolean
                    Return cell.BooleanCellValue
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Stores a value in a cell as it is, and lets formulas be evaluated anew.
        ''' </summary>
        Friend Sub Store(cell As ICell, value As Object)
            evaluator = Nothing
            If value Is Nothing OrElse value.Equals("") Then
                cell.SetBlank()
            ElseIf TypeOf value Is Boolean Then
                cell.SetCellValue(CBool(value))
            ElseIf TypeOf value Is String Then
                cell.SetCellValue(CStr(value))
            Else
                cell.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            End If
        End Sub

        ''' <summary>
        ''' Prints each sheet's filled cells and kept range settings, then each chart.
        ''' </summary>
        Friend Sub Print(out As TextWriter)
            out.WriteLine("Workbook " & path)
            For i As Integer = 0 To Npoi.NumberOfSheets - 1
                Dim ws As Worksheet = Sheet(Npoi.GetSheetAt(i))
                out.WriteLine("Sheet " & ws.Name)
                For Each row As IRow In ws.Npoi
                    For Each cell As ICell In row
                        Dim value As Object = ValueOf(cell)
                        If value IsNot Nothing AndAlso Not value.Equals("") Then
                            out.WriteLine("  " & New CellReference(cell).FormatAsString() & " = " & Settings.Text(value))
                        End If
                    Next
                Next
                For Each rng As Range In ws.Kept
                    rng.Kept.WriteTo(out, rng.Address & " ")
                Next
            Next
            For Each chart As Chart In Charts.Items
                chart.Print(out)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The worksheets of a workbook.
    ''' </summary>
    Public Class Sheets
        Private ReadOnly book As Workbook

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        ''' <summary>
        ''' A worksheet by name or by 1-based position; a name that the workbook lacks fails.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Dim position As Integer
                If TypeOf Index Is String Then
                    position = book.Npoi.GetSheetIndex(CStr(Index))
                    If position < 0 Then
                        Throw New COMException("Invalid index.", &H8002000B)
                    End If
                Else
                    position = CInt(Index) - 1
                End If
                Return book.Sheet(book.Npoi.GetSheetAt(position))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One worksheet of a workbook.
    ''' </summary>
    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Npoi As ISheet

        ''' <summary>
        ''' The ranges on which formats, fonts or fits were set, in the order that they were set.
        ''' </summary>
        Friend ReadOnly Kept As New List(Of Range)

        Friend Sub New(book As Workbook, npoi As ISheet)
            Me.Book = book
            Me.Npoi = npoi
        End Sub

        ''' <summary>
        ''' The sheet's name.
        ''' </summary>
        Public Property Name As String
            Get
                Return Npoi.SheetName
            End Get
            Set(value As String)
                Book.Npoi.SetSheetName(Book.Npoi.GetSheetIndex(Npoi), value)
            End Set
        End Property

        ''' <summary>
        ''' Makes this the active sheet.
        ''' </summary>
        Public Sub [Select]()
            Book.Npoi.SetActiveSheet(Book.Npoi.GetSheetIndex(Npoi))
        End Sub

        ''' <summary>
        ''' The range of "A1", "A1:B2", "1:44" or "A:K", or the block from Cell1 to Cell2.
        ''' </summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim refs As String() = (CStr(Cell1) & If(Cell2 Is Nothing, "", ":" & CStr(Cell2))).Split(":"c)
            Dim first As String = refs(0)
            Dim last As String = refs(refs.Length - 1)
            Dim version As SpreadsheetVersion = Book.Npoi.SpreadsheetVersion
            Return New Range(Me, RowOf(first, 0), ColumnOf(first, 0), RowOf(last, version.LastRowIndex), ColumnOf(last, version.LastColumnIndex))
        End Function

        ''' <summary>
        ''' All cells of the sheet, to be indexed by row and column.
        ''' </summary>
        Public ReadOnly Property Cells As Range
            Get
                Return Range("A:" & CellReference.ConvertNumToColString(Book.Npoi.SpreadsheetVersion.LastColumnIndex))
            End Get
        End Property

        Private Shared Function RowOf(ref As String, whole As Integer) As Integer
            Dim digits As String = ref.Substring(ref.TrimEnd("0123456789".ToCharArray()).Length)
            Return If(digits = "", whole, CInt(digits) - 1)
        End Function

        Private Shared Function ColumnOf(ref As String, whole As Integer) As Integer
            Dim letters As String = ref.TrimEnd("0123456789".ToCharArray())
            Return If(letters = "", whole, CellReference.ConvertColStringToIndex(letters))
        End Function

        Friend Function Row(index As Integer) As IRow
            Return If(Npoi.GetRow(index), Npoi.CreateRow(index))
        End Function

        Friend Function Cell(row As Integer, column As Integer) As ICell
            Dim r As IRow = Me.Row(row)
            Return If(r.GetCell(column), r.CreateCell(column))
        End Function

        ''' <summary>
        ''' Whether a cell lies in a range that was given the text format "@".
        ''' </summary>
        Friend Function IsText(row As Integer, column As Integer) As Boolean
            For Each rng As Range In Kept
                If rng.Contains(row, column) AndAlso ("@".Equals(rng.Kept.Item("NumberFormat")) OrElse "@".Equals(rng.Kept.Item("NumberFormatLocal"))) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A block of cells of one worksheet, rows Top to Bottom and columns Left to Right (0-based).
    ''' </summary>
    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Top, Left, Bottom, Right As Integer

        ''' <summary>
        ''' The formats, fonts and fits set on this range.
        ''' </summary>
        Friend ReadOnly Kept As New Settings

        Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            Me.Sheet = sheet
            Me.Top = top
            Me.Left = left
            Me.Bottom = bottom
            Me.Right = right
        End Sub

        ''' <summary>
        ''' The cell at a 1-based row and column, counted from this range's top left.
        ''' </summary>
        Default Public ReadOnly Property Item(RowIndex As Integer, ColumnIndex As Integer) As Range
            Get
                Return New Range(Sheet, Top + RowIndex - 1, Left + ColumnIndex - 1, Top + RowIndex - 1, Left + ColumnIndex - 1)
            End Get
        End Property

        ''' <summary>
        ''' The address, as "A1", "A1:B2", "1:44" or "A:K".
        ''' </summary>
        Public ReadOnly Property Address As String
            Get
                Dim version As SpreadsheetVersion = Sheet.Book.Npoi.SpreadsheetVersion
                If Left = 0 AndAlso Right = version.LastColumnIndex Then
                    Return (Top + 1).ToString & ":" & (Bottom + 1).ToString
                ElseIf Top = 0 AndAlso Bottom = version.LastRowIndex Then
                    Return CellReference.ConvertNumToColString(Left) & ":" & CellReference.ConvertNumToColString(Right)
                End If
                Dim first As String = New CellReference(Top, Left).FormatAsString()
                Return If(Top = Bottom AndAlso Left = Right, first, first & ":" & New CellReference(Bottom, Right).FormatAsString())
            End Get
        End Property

        ''' <summary>
        ''' The value of one cell, or a 1-based 2-D array of a block. Set, a single value fills
        ''' every cell, a 1-D array fills a row and a 2-D array a block, and text is entered as a
        ''' person types it: numbers and h:m:s times become numbers unless the cell has the text
        ''' format.
        ''' </summary>
        Public Property Value As Object
            Get
                If Top = Bottom AndAlso Left = Right Then
                    Return Sheet.Book.ValueOf(Sheet.Npoi.GetRow(Top)?.GetCell(Left))
                End If
                Dim values As Array = Array.CreateInstance(GetType(Object), {Bottom - Top + 1, Right - Left + 1}, {1, 1})
                For r As Integer = Top To Bottom
                    For c As Integer = Left To Right
                        values.SetValue(Sheet.Book.ValueOf(Sheet.Npoi.GetRow(r)?.GetCell(c)), r - Top + 1, c - Left + 1)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values As Array = TryCast(value, Array)
                For r As Integer = Top To Bottom
                    For c As Integer = Left To Right
                        If values Is Nothing Then
                            Enter(r, c, value)
                        ElseIf values.Rank = 1 Then
                            If c - Left < values.Length Then
                                Enter(r, c, values.GetValue(values.GetLowerBound(0) + c - Left))
                            End If
                        ElseIf r - Top < values.GetLength(0) AndAlso c - Left < values.GetLength(1) Then
                            Enter(r, c, values.GetValue(values.GetLowerBound(0) + r - Top, values.GetLowerBound(1) + c - Left))
                        End If
                    Next
                Next
            End Set
        End Property

        Private Sub Enter(row As Integer, column As Integer, value As Object)
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing AndAlso Not Sheet.IsText(row, column) Then
                Dim number As Double
                Dim parts As String() = text.Split(":"c)
                If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                    value = number
                ElseIf parts.Length = 3 AndAlso parts.All(Function(part) Double.TryParse(part, NumberStyles.Float, CultureInfo.InvariantCulture, number)) Then
                    value = (Double.Parse(parts(0), CultureInfo.InvariantCulture) * 3600 + Double.Parse(parts(1), CultureInfo.InvariantCulture) * 60 + Double.Parse(parts(2), CultureInfo.InvariantCulture)) / 86400
                End If
            End If
            Sheet.Book.Store(Sheet.Cell(row, column), value)
        End Sub

        Friend Function Contains(row As Integer, column As Integer) As Boolean
            Return Top <= row AndAlso row <= Bottom AndAlso Left <= column AndAlso column <= Right
        End Function

        ''' <summary>
        ''' Makes the range's top left cell the active cell of its sheet.
        ''' </summary>
        Public Sub [Select]()
            Sheet.Npoi.ActiveCell = New CellAddress(Top, Left)
        End Sub

        ''' <summary>
        ''' Takes this range for the next PasteSpecial or Insert.
        ''' </summary>
        Public Sub Copy()
            Sheet.Book.App.Copied = Me
        End Sub

        ''' <summary>
        ''' Inserts a copy of the copied rows above this range's rows and moves the rest down.
        ''' </summary>
        Public Sub Insert()
            Dim source As Range = Sheet.Book.App.Copied
            Dim count As Integer = source.Bottom - source.Top + 1
            Dim sourceTop As Integer = If(source.Top >= Top, source.Top + count, source.Top)
            If Sheet.Npoi.LastRowNum >= Top Then
                Sheet.Npoi.ShiftRows(Top, Sheet.Npoi.LastRowNum, count)
            End If
            For r As Integer = 0 To count - 1
                Dim from As IRow = source.Sheet.Npoi.GetRow(sourceTop + r)
                If from Is Nothing Then Continue For
                Sheet.Row(Top + r).Height = from.Height
                For Each cell As ICell In from.Cells.ToList()
                    Dim copy As ICell = Sheet.Cell(Top + r, cell.ColumnIndex)
                    copy.CellStyle = cell.CellStyle
                    If cell.CellType = CellType.Formula Then
                        copy.SetCellFormula(cell.CellFormula)
                    Else
                        Sheet.Book.Store(copy, Sheet.Book.ValueOf(cell))
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Pastes the copied cells from this range's top left: Paste 12 takes their values, formulas
        ''' as their results, and their number formats.
        ''' </summary>
        Public Sub PasteSpecial(Paste As Integer)
            Dim source As Range = Sheet.Book.App.Copied
            For r As Integer = source.Top To source.Bottom
                Dim from As IRow = source.Sheet.Npoi.GetRow(r)
                If from Is Nothing Then Continue For
                For Each cell As ICell In from.Cells.ToList()
                    If source.Contains(r, cell.ColumnIndex) Then
                        Dim target As ICell = Sheet.Cell(Top + r - source.Top, Left + cell.ColumnIndex - source.Left)
                        Sheet.Book.Store(target, source.Sheet.Book.ValueOf(cell))
                        If target.CellStyle.DataFormat <> cell.CellStyle.DataFormat Then
                            Dim style As ICellStyle = Sheet.Book.Npoi.CreateCellStyle()
                            style.CloneStyleFrom(target.CellStyle)
                            style.DataFormat = cell.CellStyle.DataFormat
                            target.CellStyle = style
                        End If
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' The number format, kept as set.
        ''' </summary>
        Public WriteOnly Property NumberFormat As String
            Set(value As String)
                Keep("NumberFormat", value)
            End Set
        End Property

        ''' <summary>
        ''' The number format in the user's language, kept as set.
        ''' </summary>
        Public WriteOnly Property NumberFormatLocal As String
            Set(value As String)
                Keep("NumberFormatLocal", value)
            End Set
        End Property

        ''' <summary>
        ''' The font, whose settings are kept as set.
        ''' </summary>
        Public ReadOnly Property Font As Object
            Get
                If Kept.Item("Font") Is Nothing Then
                    Keep("Font", New Settings)
                End If
                Return Kept.Item("Font")
            End Get
        End Property

        ''' <summary>
        ''' The whole columns of this range.
        ''' </summary>
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 0, Left, Sheet.Book.Npoi.SpreadsheetVersion.LastRowIndex, Right)
            End Get
        End Property

        ''' <summary>
        ''' Fits the column widths to their contents; kept as asked.
        ''' </summary>
        Public Sub AutoFit()
            Keep("AutoFit", True)
        End Sub

        Private Sub Keep(name As String, value As Object)
            If Not Sheet.Kept.Contains(Me) Then
                Sheet.Kept.Add(Me)
            End If
            Kept.Item(name) = value
        End Sub
    End Class
End Namespace
