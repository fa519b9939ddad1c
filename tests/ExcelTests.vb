Imports System.Collections.ObjectModel
Imports System.IO
Imports example
Imports excelExport
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports Xunit

''' <summary>
''' The three jobs, run on the Excel stand-in as a caller starts them.
''' </summary>
Public Class ExcelTests
    Private ReadOnly koji As New ObservableCollection(Of String()) From {New String() {"工事名", "試験工事"}}

    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
    End Function

    Private Shared Function Text(book As IWorkbook, sheet As String, ref As String) As String
        Dim cell As New CellReference(ref)
        Return New DataFormatter().FormatCellValue(book.GetSheet(sheet).GetRow(cell.Row)?.GetCell(cell.Col), book.GetCreationHelper().CreateFormulaEvaluator())
    End Function

    ''' <summary>
    ''' Each page of a summary table, as "B M T AE | first data row No. - last data row No.": the
    ''' page at row 1 + 44 × (page - 1), its data rows from 9 on.
    ''' </summary>
    Private Shared Function Pages(book As IWorkbook, sheet As String, ParamArray rows As Integer()) As String()
        Dim result As New List(Of String)
        For page As Integer = 0 To rows.Length - 1
            Dim o As Integer = page * 44
            result.Add(String.Join(" ", Text(book, sheet, "B" & (6 + o)), Text(book, sheet, "M" & (6 + o)), Text(book, sheet, "T" & (6 + o)), Text(book, sheet, "AE" & (6 + o))) &
                       " | " & Text(book, sheet, "A" & (9 + o)) & "-" & Text(book, sheet, "A" & (8 + o + rows(page))) & Text(book, sheet, "A" & (9 + o + rows(page))))
        Next
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub OtherExtensionWritesNoFile()
        Dim file As String = TempFile(".csv")
        Call New excel().Excel_keitou(koji, Program.Report(2), file)
        Call New excel().Excel_haikan(koji, Program.Report(2), Program.Report(2), file)
        Assert.False(IO.File.Exists(file))
    End Sub

    ''' <summary>
    ''' 65 rows make three pages; each page's M is its own last row, and its T is its own minimum
    ''' although the next page's first row is smaller.
    ''' </summary>
    <Fact>
    Public Sub KeitouPagesTheSummaryTable()
        Dim file As String = TempFile(".xlsx")
        Call New excel().Excel_keitou(koji, Program.Report(65), file)
        Dim book As IWorkbook = WorkbookFactory.Create(file)
        Assert.Equal({"工事名", "No.", "65", "0.685"}, {Text(book, "生データ", "A1"), Text(book, "生データ", "A4"), Text(book, "生データ", "A69"), Text(book, "生データ", "J69")})
        Assert.Equal({"2024/04/01 09:15 2024/04/02 01:15 0.685 0.749 | 1-65"}, Pages(book, "集計データ", 65))
        Assert.Equal({"2024/04/01 09:15 2024/04/01 16:30 0.72 0.749 | 1-30",
                      "2024/04/01 16:45 2024/04/02 00:00 0.69 0.719 | 31-60",
                      "2024/04/02 00:15 2024/04/02 01:15 0.685 0.689 | 61-65"}, Pages(book, "集計表", 30, 30, 5))
    End Sub

    <Fact>
    Public Sub KeitouXlsIsSavedAsXls()
        Dim file As String = TempFile(".xls")
        Call New excel().Excel_keitou(koji, Program.Report(2), file)
        Dim book As IWorkbook = WorkbookFactory.Create(file)
        Assert.IsType(Of NPOI.HSSF.UserModel.HSSFWorkbook)(book)
        Assert.Equal({"2024/04/01 09:15 2024/04/01 09:30 0.748 0.749 | 1-2"}, Pages(book, "集計表", 2))
    End Sub

    ''' <summary>
    ''' Both tables of two pages, each page's T and AE from its own rows only.
    ''' </summary>
    <Fact>
    Public Sub HaikanPagesBothTables()
        Dim file As String = TempFile(".xls")
        Call New excel().Excel_haikan(koji, Program.Report(31), Program.Report(32), file)
        Dim book As IWorkbook = WorkbookFactory.Create(file)
        Assert.Equal({"T-031", "T-032"}, {Text(book, "圧力試験集計データ", "K6"), Text(book, "満水試験集計データ", "K6")})
        Assert.Equal({"  0.72 0.749 | 1-30", "  0.719 0.719 | 31-31"}, Pages(book, "圧力試験集計表", 30, 1))
        Assert.Equal({"  0.72 0.749 | 1-30", "  0.718 0.719 | 31-32"}, Pages(book, "満水試験集計表", 30, 2))
    End Sub

    Private Shared Function KaisekiShown(row As TestRow, range_max As Decimal, range_min As Decimal) As String
        Dim out As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(out)
        Try
            Call New excel().Excel_Kaiseki(row, range_max, range_min)
        Finally
            System.Console.SetOut(console)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>
    ''' Data version 2: 60 slots of 10 s, of which the zeros after the last real sample are
    ''' padding; the last real slot's row shows 終圧.
    ''' </summary>
    <Fact>
    Public Sub KaisekiVersion2UsesFixedSlots()
        Dim data(59) As Decimal
        Array.Copy({0.75D, 0.748D, 0.751D, 0.746D, 0.749D}, data, 5)
        Dim shown As String = KaisekiShown(New TestRow With {.データバージョン = 2, .データ = data, .終圧 = 0.745D}, 1D, 0D)
        For Each line As String In {"A3 = 0.000115740740740741", "B5 = 0.746", "B6 = 0.745", "D4 = 圧力", "A2:A6 NumberFormatLocal = [m]""分""ss""秒""", "B2:B6 NumberFormat = 0.00",
                                    "Textbox 1 Position = 1, 500, 310, 10, 10", "最大： 0.751 MPa\r\n最小： 0.746 MPa\r\n平均： 0.75 MPa"}
            Assert.Contains(line, shown)
        Next
        Assert.DoesNotContain("B7 =", shown)
    End Sub

    ''' <summary>
    ''' A later version with temperature: column C on the secondary axis; the box is placed by the
    ''' value axis, not by the temperature axis.
    ''' </summary>
    <Fact>
    Public Sub KaisekiWithTemperature()
        Dim shown As String = KaisekiShown(New TestRow, 1D, 0D)
        For Each line As String In {"A3 = 0.000694444444444444", "B2 = 0.75", "B12 = 0.746", "C12 = 13.1", "E4 = 圧力", "A2:A12 NumberFormatLocal = [m]""分""", "B2:B12 NumberFormat = 0.000",
                                    "Series 2 AxisGroup = xlSecondary", "Axis (2, 2) MinimumScale = -10", "Textbox 1 Position = 1, 500, 310, 10, 10", "最大： 0.75 MPa\r\n最小： 0.746 MPa\r\n平均： 0.748 MPa"}
            Assert.Contains(line, shown)
        Next
    End Sub

    ''' <summary>
    ''' A later version without temperature, water-fill: the last row shows 水位変化 in place of the
    ''' last sample, which the average leaves out.
    ''' </summary>
    <Fact>
    Public Sub KaisekiWaterFillWithoutTemperature()
        Dim row As New TestRow With {.試験種別 = "満水", .温度表示 = False, .測定周期 = "10s", .総データ数 = 4, .データ = {-1.5D, -2.0D, -0.5D, -1D}, .水位変化 = -1.2D}
        Dim shown As String = KaisekiShown(row, 10D, -10D)
        For Each line As String In {"A3 = 0.000115740740740741", "B2 = 0", "B5 = -0.5", "B6 = -1.2", "B1 = 水位(mm)", "A2:A6 NumberFormatLocal = [m]""分""ss""秒""", "B2:B6 NumberFormat = 0.0",
                                    "Axis (2, 1) CrossesAt = -10", "Textbox 1 Position = 1, 500, 310, 10, 10", "最大： -0.5 mm\r\n最小： -2.0 mm\r\n平均： -1.0 mm"}
            Assert.Contains(line, shown)
        Next
        Assert.DoesNotContain("C2 =", shown)
    End Sub
End Class
