Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

''' <summary>
''' Writes test lists into embedded Excel templates or into a new workbook, driving Excel through
''' COM.
''' </summary>
Public Class excel
    ''' <summary>
    ''' Excelファイル(系統)に書き込むプロシージャ
    ''' </summary>
    ''' <param name="koji">集計情報</param>
    ''' <param name="report">一覧情報</param>
    ''' <param name="filename">書き出し先ファイル名</param>
    Public Sub Excel_keitou(koji As ObservableCollection(Of String()), report As ObservableCollection(Of String()), filename As String)

        ' xlApp is declared before the template step so that the Catch and Finally at the end can
        ' reach it. When the template cannot be written, the method returns before CreateObject,
        ' so no Excel instance is started for that call.
        Dim xlApp As Object
        ' Only the exact extensions .xls and .xlsx select a template, and each selects the
        ' resource of its own format, so the bytes written match the format the file name gives.
        ' Path.GetExtension returns the extension with its leading dot, which is what both
        ' comparisons expect.
        Try 'テンプレートを書き出し先に保存する
            ' The template is written to the target path first and then opened there, so edits go
            ' to the copy and never to the embedded resource.
            If (IO.Path.GetExtension(filename) = ".xls") Then
                ' WriteAllBytes creates the file, or replaces any file already at filename, so
                ' earlier contents at that path are gone before Excel starts. A missing folder
                ' raises DirectoryNotFoundException, which derives from IOException and so gets
                ' the same message box below.
                IO.File.WriteAllBytes(filename, My.Resources.keitou)
            ElseIf (IO.Path.GetExtension(filename) = ".xlsx") Then
                IO.File.WriteAllBytes(filename, My.Resources.keitoux)
            Else
                ' Any other extension returns without writing a file or showing a message.
                Exit Sub
            End If
        Catch ex As System.IO.IOException
            ' Only an IOException, such as the target being locked because it is open in Excel,
            ' gets this message. Other exceptions reach the caller.
            MsgBox("ファイルの保存に失敗しました。ファイルが開かれている可能性があります", MsgBoxStyle.Critical, "ファイルエラー")
            ' Leaving here returns normally, so the caller gets no exception for a failed template
            ' write. Only the message box tells the user that nothing was produced.
            Exit Sub
        End Try
        'Excel操作スタート 
        xlApp = CreateObject("Excel.Application") 'オブジェクトの作成

        ' Kept hidden while the sheets are filled. It is shown after the save, or on a failure.
        xlApp.Visible = False '非表示にする

        ' Each COM object is released in its own Finally, in reverse order of acquisition. Excel
        ' itself is never quit here.
        Try
            ' The Workbooks collection is held in its own variable so that it can be passed to
            ' ReleaseComObject. A chained call such as xlApp.Workbooks.Open would create a
            ' reference that has no name and so could not be released here.
            Dim xlBooks As Object = xlApp.Workbooks
            Try
                ' The book opened is the copy just written at filename. If Open fails, the
                ' exception passes through the Finally blocks entered so far, and then the outer
                ' Catch shows Excel and rethrows.
                Dim xlBook As Object = xlBooks.Open(filename)
                Try
                    ' Worksheets is indexed by name, so the template must contain a sheet called
                    ' 生データ. A missing name raises a COM exception that ends the whole export
                    ' through the outer Catch.
                    Dim wsRaw As Object = xlBook.Worksheets("生データ")
                    Try
                        ' rng starts at A1 only so that it holds a live object before the Try. It
                        ' is reassigned for every cell written below, and the Finally releases the
                        ' reference it holds when the block ends.
                        Dim rng As Object = wsRaw.Range("A1")
                        Try
                            ' xlCells(row, column) goes through the default item of the Cells
                            ' collection, and both indexes start at 1.
                            Dim xlCells As Object = wsRaw.Cells
                            Try
                                ' The rows of koji are jagged arrays. Each row writes as many
                                ' cells as it holds, so rows of different lengths fill different
                                ' widths. An empty koji writes nothing, and the report list still
                                ' starts at row 4.
                                For i As Integer = 0 To koji.Count - 1
                                    For j As Integer = 0 To koji(i).Count - 1
                                        ' Cells is 1-based, so koji row i goes to sheet row i + 1.
                                        rng = xlCells(i + 1, j + 1)
                                        ' Each assignment is a separate COM call, so the export
                                        ' time grows with the total number of cells in koji and
                                        ' report.
                                        rng.Value = koji(i)(j)
                                    Next
                                Next
                                ' Every element of report is copied here, report(0) included.
                                ' report(i) lands on sheet row i + 4, so report(1), the first data
                                ' row, sits on row 5.
                                For i As Integer = 0 To report.Count - 1
                                    For j As Integer = 0 To report(i).Count - 1
                                        ' report starts at row 4, so koji must have no more than
                                        ' three rows or they will be overwritten.
                                        rng = xlCells(i + 4, j + 1)
                                        rng.Value = report(i)(j)
                                    Next
                                Next
                            Finally
                                ' Released before the selection below, which works through the
                                ' sheet instead.
                                Marshal.ReleaseComObject(xlCells)
                            End Try
                            ' Leaves A1 as the active cell on this sheet.
                            wsRaw.Select()
                            ' Range.Select only succeeds on the active sheet, which is why the
                            ' sheet is selected first. rng now points at A1, and that is the
                            ' reference the next Finally releases.
                            rng = wsRaw.Range("A1")
                            rng.Select()
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        ' The raw sheet is released once its writes are done. The workbook stays
                        ' open for the summary and table sheets.
                        Marshal.ReleaseComObject(wsRaw)
                    End Try

                    ' The summary sheet 集計データ must exist in the template. Its rows 1 to 6 become
                    ' each page header and its rows from 9 hold the per-row summary copied below,
                    ' so its layout fixes the numbers 6 and 9 used in the ranges.
                    Dim wsSum As Object = xlBook.Worksheets("集計データ")
                    Try
                        ' This rng is a new local for the summary block. The earlier one belonged
                        ' to the raw-sheet block and was released there.
                        Dim rng As Object = wsSum.Range("A1")
                        Try
                            ' Whole-sheet values are written before the pages are copied, so each
                            ' page header starts with them.
                            rng = wsSum.Range("B6")
                            ' At least two report rows are needed, because report(1) is the first
                            ' data row. Every summary here starts at index 1, so report(0) appears
                            ' only on the raw sheet, at row 4.
                            rng.Value = report(1)(2)
                            ' B6 and M6 take column 2 from the first and last data rows in the
                            ' order of report, with no sorting. The order in which the caller
                            ' builds report therefore decides these two cells.
                            rng = wsSum.Range("M6")
                            rng.Value = report(report.Count - 1)(2)

                            ' oc gathers column 9 from every data row, so Min and Max below give
                            ' whole-list extremes for T6 and AE6. The per-page versions of these
                            ' cells are written on the table sheet later.
                            Dim oc As New ObservableCollection(Of String)
                            For i As Integer = 1 To report.Count - 1
                                oc.Add(report(i)(9))
                            Next
                            rng = wsSum.Range("T6")
                            ' Min and Max order the column-9 strings with the default string
                            ' comparer, not as numbers.
                            rng.Value = oc.Min
                            rng = wsSum.Range("AE6")
                            rng.Value = oc.Max

                            Dim cp_n As Integer
                            ' Pages of 30 data rows each, rounded up; report(0) is not counted. 30
                            ' rows give 1 page, 31 give 2, and 65 give 3.
                            cp_n = (report.Count() - 1) \ 30 + 1
                            ' When the data-row count divides evenly by 30, the rounded-up formula
                            ' above counts one page too many, so one is taken off. For 90 data
                            ' rows, 90 \ 30 + 1 = 4 becomes 3. With zero data rows the result is
                            ' 0, and neither page loop runs.
                            If (report.Count() - 1) Mod 30 = 0 Then
                                cp_n -= 1
                            End If

                            ' 集計表 is the paged table. In the template it holds exactly one page
                            ' block, and every further page is made by copying that block.
                            Dim wsTable As Object = xlBook.Worksheets("集計表")
                            Try
                                ' One page block in the template is rows 1 to 44. The block for
                                ' page i starts at row (i - 1) * 44 + 1.
                                Dim rng2 As Object = wsTable.Range("1:44")
                                Try
                                    ' i is only a pass counter here, and each pass copies the same
                                    ' block range. A cp_n of 1 or 0 skips the loop entirely.
                                    For i As Integer = 2 To cp_n
                                        ' With copied cells on the clipboard, Insert puts a copy
                                        ' of the block above the original, so each pass adds one
                                        ' 44-row page. The loop runs cp_n - 1 times, and a single
                                        ' page needs no copy.
                                        rng2.Copy()
                                        ' Insert on whole rows pushes the existing rows down, so
                                        ' after n passes the sheet holds n + 1 blocks of 44 rows
                                        ' stacked from row 1.
                                        rng2.Insert()
                                        ' Emptying the clipboard after each insert means the next
                                        ' Copy starts fresh.
                                        My.Computer.Clipboard.Clear()
                                    Next

                                    ' Pages are filled in order. Page i reads data indices from (i
                                    ' - 1) * 30 and writes into the block that starts at table row
                                    ' (i - 1) * 44 + 1, so each page uses at most 30 of its 44
                                    ' rows for data.
                                    For i As Integer = 1 To cp_n

                                        ' All four values are assigned on every pass before use,
                                        ' so nothing carries over from the previous page.
                                        Dim startrange, finishrange As Integer
                                        Dim startrange_c, finishrange_c As Integer
                                        ' startrange is the 0-based index of this page's first
                                        ' data row (data row k is report(k + 1)). startrange_c is
                                        ' the row offset of this page's block on the table sheet.
                                        startrange = (i - 1) * 30
                                        startrange_c = (i - 1) * 44
                                        ' On the last page, finishrange is clamped to the last
                                        ' data index. For 65 data rows, page 3 gives startrange
                                        ' 60, finishrange 64, startrange_c 88 and finishrange_c
                                        ' 92, so summary rows 69 to 73 go to table rows 97 to 101.
                                        ' When i * 30 + 1 equals report.Count, both branches give
                                        ' the same values.
                                        If ((i * 30 + 1) >= report.Count()) Then
                                            ' report.Count - 2 is the last data index, because
                                            ' data index k is report(k + 1). finishrange_c adds to
                                            ' the block offset the number of rows on this page
                                            ' minus one, so the source and destination ranges keep
                                            ' the same height.
                                            finishrange = report.Count() - 2
                                            finishrange_c = (i - 1) * 44 + (report.Count() - 2 - (i - 1) * 30)
                                        Else
                                            ' A full page covers data indices start to start + 29,
                                            ' which is 30 rows. On page 2 these are summary rows
                                            ' 39 to 68 and table rows 53 to 82, because the block
                                            ' offset is 44 and data begins at row 9 of each block.
                                            finishrange = (i - 1) * 30 + 29
                                            finishrange_c = (i - 1) * 44 + 29
                                        End If
                                        ' Rows 1 to 6 of the summary sheet form the page header.
                                        rng = wsSum.Range("1:6")
                                        ' The copied header waits on the clipboard until
                                        ' PasteSpecial below, so nothing between the two calls may
                                        ' put anything else on it.
                                        rng.Copy()

                                        ' The header lands on rows 1 to 6 of this page's block.
                                        ' For page 2 that is table rows 45 to 50.
                                        rng2 = wsTable.Range((1 + startrange_c).ToString + ":" + (6 + startrange_c).ToString)
                                        ' Paste type 12 pastes values and number formats only, so
                                        ' formulas on the summary sheet arrive as their current
                                        ' results.
                                        rng2.PasteSpecial(12)

                                        ' Data row k sits on summary-sheet row 9 + k. The same
                                        ' rows land at 9 + offset inside this page's block.
                                        rng = wsSum.Range((9 + startrange).ToString + ":" + (9 + finishrange).ToString)
                                        rng.Copy()
                                        ' Rows 7 and 8 of each block are never pasted over, so
                                        ' whatever the template holds there stays on every copied
                                        ' page.
                                        rng2 = wsTable.Range((9 + startrange_c).ToString + ":" + (9 + finishrange_c).ToString)
                                        rng2.PasteSpecial(12)

                                        ' The pasted header rows 1 to 6 overwrite this page's B6,
                                        ' M6, T6 and AE6 with the whole-sheet values, so the
                                        ' per-page values must be written after the paste and
                                        ' never before it.
                                        rng2 = wsTable.Range("B" + (6 + startrange_c).ToString)
                                        ' Takes column 2 from the first data row on this page,
                                        ' report(1 + startrange).
                                        rng2.Value = report(1 + startrange)(2)
                                        ' M takes column 2 from the last data row on this page,
                                        ' report(1 + finishrange).
                                        rng2 = wsTable.Range("M" + (6 + startrange_c).ToString)
                                        ' On a last page with a single data row, this is the same
                                        ' report row that B used.
                                        rng2.Value = report(1 + finishrange)(2)
                                        ' oc2 is created anew for each page, so T and AE hold the
                                        ' extremes of this page's rows only.
                                        Dim oc2 As New ObservableCollection(Of String)

                                        ' The loop exits once startrange + j reaches the data-row
                                        ' count, so on the last page no index past report.Count -
                                        ' 1 is read.
                                        For j As Integer = 0 To 29
                                            If report.Count() - 1 <= startrange + j Then
                                                Exit For
                                            End If
                                            ' report(1 + startrange + j) is data index startrange
                                            ' + j. On page 2, j from 0 to 29 reads report(31) to
                                            ' report(60).
                                            oc2.Add(report(1 + startrange + j)(9))

                                        Next
                                        ' Page minimum and maximum of column 9, by string order as
                                        ' above.
                                        rng2 = wsTable.Range("T" + (6 + startrange_c).ToString)
                                        rng2.Value = oc2.Min
                                        rng2 = wsTable.Range("AE" + (6 + startrange_c).ToString)
                                        rng2.Value = oc2.Max
                                    Next
                                    ' Selecting each sheet and then its A1 leaves the summary and
                                    ' table sheets with A1 as the current cell, as was done for
                                    ' the raw sheet.
                                    wsSum.Select()
                                    rng = wsSum.Range("A1")
                                    rng.Select()
                                    ' The table sheet is selected last, so it is the active sheet
                                    ' when the book is shown.
                                    wsTable.Select()
                                    rng2 = wsTable.Range("A1")
                                    rng2.Select()
                                    ' Saved to the copied template path in its own format.
                                    xlBook.Save()
                                    ' Excel is left running and visible with the saved book open.
                                    xlApp.Visible = True '表示にする
                                Finally
                                    ' rng2 now holds the table's A1, the last range assigned to
                                    ' it, and that reference is the one released here.
                                    Marshal.ReleaseComObject(rng2)
                                End Try
                            Finally
                                Marshal.ReleaseComObject(wsTable)
                            End Try
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        Marshal.ReleaseComObject(wsSum)
                    End Try
                Finally
                    ' The workbook reference is released but the book is not closed, so it stays
                    ' open in the Excel window made visible above.
                    Marshal.ReleaseComObject(xlBook)
                End Try
            Finally
                Marshal.ReleaseComObject(xlBooks)
            End Try
        Catch
            ' A failure shows Excel as the end of the job does, so no hidden instance is left.
            xlApp.Visible = True
            ' Throw without an argument rethrows the same exception with its original stack trace.
            ' The Finally below still releases xlApp afterwards.
            Throw
        Finally
            ' This Finally runs on success and on failure alike, so the reference to Excel is
            ' dropped on every path that got past CreateObject.
            Marshal.ReleaseComObject(xlApp)
        End Try
    End Sub
    ''' <summary>
    ''' Excelファイル(配管)に書き込むプロシージャ
    ''' </summary>
    ''' <param name="koji">集計情報</param>
    ''' <param name="report_atsu">圧力試験一覧情報</param>
    ''' <param name="report_man">満水試験一覧情報</param>
    ''' <param name="filename">書き出し先ファイル名</param>
    Public Sub Excel_haikan(koji As ObservableCollection(Of String()), report_atsu As ObservableCollection(Of String()), report_man As ObservableCollection(Of String()), filename As String)

        ' Same template steps as Excel_keitou, using the piping templates.
        Dim xlApp As Object
        Try 'テンプレートを書き出し先に保存する
            If (IO.Path.GetExtension(filename) = ".xls") Then
                IO.File.WriteAllBytes(filename, My.Resources.haikan)
            ElseIf (IO.Path.GetExtension(filename) = ".xlsx") Then
                IO.File.WriteAllBytes(filename, My.Resources.haikanx)
            Else
                Exit Sub
            End If
        Catch ex As System.IO.IOException
            MsgBox("ファイルの保存に失敗しました。ファイルが開かれている可能性があります", MsgBoxStyle.Critical, "ファイルエラー")
            Exit Sub
        End Try
        'Excel操作スタート
        xlApp = CreateObject("Excel.Application") 'オブジェクトの作成

        ' Excel stays hidden while the four sheets are filled. It becomes visible at the end of
        ' the water-fill table, or in the Catch below.
        xlApp.Visible = False '非表示にする

        Try
            Dim xlBooks As Object = xlApp.Workbooks
            Try
                Dim xlBook As Object = xlBooks.Open(filename)
                Try
                    ' The pressure and water-fill raw sheets each get koji at row 1 and their own
                    ' list from row 4.
                    Dim wsAtsuRaw As Object = xlBook.Worksheets("圧力試験生データ")
                    Try
                        Dim rng As Object = wsAtsuRaw.Range("A1")
                        Try
                            Dim xlCells As Object = wsAtsuRaw.Cells
                            Try
                                For i As Integer = 0 To koji.Count - 1
                                    For j As Integer = 0 To koji(i).Count - 1
                                        rng = xlCells(i + 1, j + 1)
                                        rng.Value = koji(i)(j)
                                    Next
                                Next
                                ' report_atsu(i) goes to row i + 4, report_atsu(0) included, one
                                ' COM call per cell as in Excel_keitou.
                                For i As Integer = 0 To report_atsu.Count - 1
                                    For j As Integer = 0 To report_atsu(i).Count - 1
                                        rng = xlCells(i + 4, j + 1)
                                        rng.Value = report_atsu(i)(j)
                                    Next
                                Next
                            Finally
                                Marshal.ReleaseComObject(xlCells)
                            End Try
                            ' A1 is fetched again but not selected, so, unlike in Excel_keitou,
                            ' the raw sheets keep whatever selection the template saved.
                            rng = wsAtsuRaw.Range("A1")
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        Marshal.ReleaseComObject(wsAtsuRaw)
                    End Try

                    ' The same koji rows are written again here, so both raw sheets carry
                    ' identical rows 1 onward above their own lists.
                    Dim wsManRaw As Object = xlBook.Worksheets("満水試験生データ")
                    Try
                        Dim rng As Object = wsManRaw.Range("A1")
                        Try
                            Dim xlCells As Object = wsManRaw.Cells
                            Try
                                For i As Integer = 0 To koji.Count - 1
                                    For j As Integer = 0 To koji(i).Count - 1
                                        rng = xlCells(i + 1, j + 1)
                                        rng.Value = koji(i)(j)
                                    Next
                                Next
                                ' report_man(i) lands on row i + 4 of the water-fill raw sheet,
                                ' report_man(0) included.
                                For i As Integer = 0 To report_man.Count - 1
                                    For j As Integer = 0 To report_man(i).Count - 1
                                        rng = xlCells(i + 4, j + 1)
                                        rng.Value = report_man(i)(j)
                                    Next
                                Next

                            Finally
                                Marshal.ReleaseComObject(xlCells)
                            End Try
                            rng = wsManRaw.Range("A1")
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        Marshal.ReleaseComObject(wsManRaw)
                    End Try

                    ' Only K6, T6 and AE6 are set on this sheet. B6 and M6, which Excel_keitou
                    ' fills, keep whatever the template has in them.
                    Dim wsAtsuSum As Object = xlBook.Worksheets("圧力試験集計データ")
                    Try
                        Dim rng As Object = wsAtsuSum.Range("A1")
                        Try
                            rng = wsAtsuSum.Range("K6")
                            ' Column 1 of the last report_atsu row. report_atsu needs at least two
                            ' rows, since the pages below start at index 1.
                            rng.Value = report_atsu(report_atsu.Count - 1)(1)

                            Dim oc As New ObservableCollection(Of String)
                            ' oc holds column 9 of every pressure data row. It is the whole-list
                            ' source for T6 and AE6 on the pressure summary sheet.
                            For i As Integer = 1 To report_atsu.Count - 1
                                oc.Add(report_atsu(i)(9))
                            Next
                            rng = wsAtsuSum.Range("T6")
                            rng.Value = oc.Min
                            rng = wsAtsuSum.Range("AE6")
                            rng.Value = oc.Max

                            Dim cp_n As Integer
                            ' Same paging as Excel_keitou. For example, 60 data rows make exactly
                            ' 2 pages, with no extra page.
                            cp_n = (report_atsu.Count() - 1) \ 30 + 1
                            If (report_atsu.Count() - 1) Mod 30 = 0 Then
                                cp_n -= 1
                            End If

                            ' The pressure table sheet must exist with one 44-row block. It is
                            ' expanded to cp_n blocks below.
                            Dim wsAtsuTable As Object = xlBook.Worksheets("圧力試験集計表")
                            Try
                                ' Rows 1 to 44 form one page block, and each Insert adds one more
                                ' above it.
                                Dim rng3 As Object = wsAtsuTable.Range("1:44")
                                Try
                                    ' With two or more pages, each pass adds one more copy of the
                                    ' block. 75 data rows give cp_n = 3, so two passes run.
                                    For i As Integer = 2 To cp_n
                                        rng3.Copy()
                                        rng3.Insert()
                                        My.Computer.Clipboard.Clear()
                                    Next

                                    For i As Integer = 1 To cp_n
                                        Dim startrange As Integer
                                        Dim finishrange As Integer
                                        Dim startrange_c As Integer
                                        Dim finishrange_c As Integer
                                        ' Page offsets follow Excel_keitou. For page 3, the data
                                        ' starts at index 60 and the block at table row 89.
                                        startrange = (i - 1) * 30
                                        startrange_c = (i - 1) * 44
                                        ' Strictly greater than, but at equality both branches
                                        ' give the same finish values, as in Excel_keitou.
                                        If ((i * 30 + 1) > report_atsu.Count()) Then
                                            ' On the last page, finishrange stops at the last data
                                            ' index. For 75 data rows (report_atsu.Count 76), page
                                            ' 3 gives finishrange 74 and finishrange_c 88 + 14 =
                                            ' 102.
                                            finishrange = report_atsu.Count() - 2
                                            finishrange_c = (i - 1) * 44 + (report_atsu.Count() - 2 - (i - 1) * 30)
                                        Else
                                            finishrange = (i - 1) * 30 + 29
                                            finishrange_c = (i - 1) * 44 + 29

                                        End If
                                        ' The header is pasted before T6 and AE6 are written for
                                        ' this page, because the paste would overwrite them.
                                        rng = wsAtsuSum.Range("1:6")
                                        rng.Copy()

                                        ' Header rows 1 to 6 go into this page's block and bring
                                        ' the whole-list K6, T6 and AE6 with them.
                                        rng3 = wsAtsuTable.Range((1 + startrange_c).ToString + ":" + (6 + startrange_c).ToString)
                                        rng3.PasteSpecial(12)

                                        ' Summary rows 9 + startrange to 9 + finishrange hold this
                                        ' page's data rows, and the paste below puts them at row 9
                                        ' of the block.
                                        rng = wsAtsuSum.Range((9 + startrange).ToString + ":" + (9 + finishrange).ToString)
                                        rng.Copy()
                                        rng3 = wsAtsuTable.Range((9 + startrange_c).ToString + ":" + (9 + finishrange_c).ToString)
                                        rng3.PasteSpecial(12)

                                        Dim oc2 As New ObservableCollection(Of String)

                                        For j As Integer = 0 To 29
                                            If report_atsu.Count() - 1 <= startrange + j Then
                                                Exit For
                                            End If
                                            ' Only this page's rows feed oc2. In the 75-row
                                            ' example, page 3 reads report_atsu(61) to
                                            ' report_atsu(75) and then exits at j = 15.
                                            oc2.Add(report_atsu(1 + startrange + j)(9))

                                        Next
                                        ' Only T and AE are rewritten per page. K is not, so every
                                        ' page keeps the whole-list K6 that came with the pasted
                                        ' header.
                                        rng3 = wsAtsuTable.Range("T" + (6 + startrange_c).ToString)
                                        rng3.Value = oc2.Min
                                        rng3 = wsAtsuTable.Range("AE" + (6 + startrange_c).ToString)
                                        rng3.Value = oc2.Max

                                    Next
                                    ' Both pressure sheets end with A1 selected, the table sheet
                                    ' last, before the water-fill sheets are handled.
                                    wsAtsuSum.Select()
                                    rng = wsAtsuSum.Range("A1")
                                    rng.Select()
                                    wsAtsuTable.Select()
                                    rng3 = wsAtsuTable.Range("A1")
                                    rng3.Select()
                                Finally
                                    Marshal.ReleaseComObject(rng3)
                                End Try
                            Finally
                                Marshal.ReleaseComObject(wsAtsuTable)
                            End Try
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        Marshal.ReleaseComObject(wsAtsuSum)
                    End Try

                    ' The water-fill summary repeats the pressure steps with report_man and its
                    ' own sheets. The two tables are paged independently and can have different
                    ' page counts.
                    Dim wsManSum As Object = xlBook.Worksheets("満水試験集計データ")
                    Try
                        Dim rng As Object = wsManSum.Range("A1")
                        Try
                            rng = wsManSum.Range("K6")
                            ' Column 1 of the last report_man row.
                            rng.Value = report_man(report_man.Count - 1)(1)

                            Dim oc As New ObservableCollection(Of String)
                            For i As Integer = 1 To report_man.Count - 1
                                oc.Add(report_man(i)(9))
                            Next
                            rng = wsManSum.Range("T6")
                            rng.Value = oc.Min
                            rng = wsManSum.Range("AE6")
                            rng.Value = oc.Max

                            Dim cp_n As Integer
                            ' Water-fill pages are counted the same way, from report_man.
                            cp_n = (report_man.Count() - 1) \ 30 + 1
                            If (report_man.Count() - 1) Mod 30 = 0 Then
                                cp_n -= 1
                            End If

                            ' The water-fill table sheet starts with one block, like the pressure
                            ' table.
                            Dim wsManTable As Object = xlBook.Worksheets("満水試験集計表")
                            Try
                                Dim rng3 As Object = wsManTable.Range("1:44")
                                Try
                                    ' cp_n here comes from report_man, not report_atsu, so this
                                    ' loop can run a different number of times than the pressure
                                    ' loop.
                                    For i As Integer = 2 To cp_n
                                        rng3.Copy()
                                        rng3.Insert()
                                        My.Computer.Clipboard.Clear()
                                    Next

                                    For i As Integer = 1 To cp_n
                                        Dim startrange As Integer
                                        Dim finishrange As Integer
                                        Dim startrange_c As Integer
                                        Dim finishrange_c As Integer
                                        startrange = (i - 1) * 30
                                        startrange_c = (i - 1) * 44
                                        ' Same clamping rule as on the pressure table, but
                                        ' measured against report_man.Count.
                                        If ((i * 30 + 1) > report_man.Count()) Then
                                            finishrange = report_man.Count() - 2
                                            finishrange_c = (i - 1) * 44 + (report_man.Count() - 2 - (i - 1) * 30)
                                        Else
                                            finishrange = (i - 1) * 30 + 29
                                            finishrange_c = (i - 1) * 44 + 29
                                        End If
                                        ' The header copy comes from the water-fill summary, so
                                        ' this table's pages show its own K6, the last report_man
                                        ' row's column 1.
                                        rng = wsManSum.Range("1:6")
                                        rng.Copy()

                                        rng3 = wsManTable.Range((1 + startrange_c).ToString + ":" + (6 + startrange_c).ToString)
                                        rng3.PasteSpecial(12)

                                        rng = wsManSum.Range((9 + startrange).ToString + ":" + (9 + finishrange).ToString)
                                        rng.Copy()
                                        rng3 = wsManTable.Range((9 + startrange_c).ToString + ":" + (9 + finishrange_c).ToString)
                                        rng3.PasteSpecial(12)

                                        ' A fresh oc2 for each page keeps T and AE limited to this
                                        ' page's water-fill rows.
                                        Dim oc2 As New ObservableCollection(Of String)

                                        For j As Integer = 0 To 29
                                            If report_man.Count() - 1 <= startrange + j Then
                                                Exit For
                                            End If
                                            oc2.Add(report_man(1 + startrange + j)(9))

                                        Next
                                        ' As on the pressure table, only T and AE change from page
                                        ' to page.
                                        rng3 = wsManTable.Range("T" + (6 + startrange_c).ToString)
                                        rng3.Value = oc2.Min
                                        rng3 = wsManTable.Range("AE" + (6 + startrange_c).ToString)
                                        rng3.Value = oc2.Max
                                    Next
                                    wsManSum.Select()
                                    rng = wsManSum.Range("A1")
                                    rng.Select()
                                    ' The water-fill table is selected last, so it is the active
                                    ' sheet when Excel appears.
                                    wsManTable.Select()
                                    rng3 = wsManTable.Range("A1")
                                    rng3.Select()
                                    ' The book is shown here, before the save below.
                                    xlApp.Visible = True '表示にする
                                Finally
                                    Marshal.ReleaseComObject(rng3)
                                End Try
                            Finally
                                Marshal.ReleaseComObject(wsManTable)
                            End Try
                        Finally
                            Marshal.ReleaseComObject(rng)
                        End Try
                    Finally
                        Marshal.ReleaseComObject(wsManSum)
                    End Try
                    ' Saved once, after both the pressure and water-fill sheets are filled.
                    xlBook.Save()
                Finally
                    ' The book reference is released without Close, so the saved book stays open
                    ' in the visible Excel window.
                    Marshal.ReleaseComObject(xlBook)
                End Try
            Finally
                Marshal.ReleaseComObject(xlBooks)
            End Try
        Catch
            ' A failure shows Excel as the end of the job does, so no hidden instance is left.
            xlApp.Visible = True
            ' The same exception is rethrown after Excel is shown, and the Finally below still
            ' releases xlApp.
            Throw
        Finally
            Marshal.ReleaseComObject(xlApp)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new workbook for one test row: a detail sheet with elapsed time and readings, then
    ''' a chart sheet with a statistics box. dsrow is late-bound.
    ''' </summary>
    Public Sub Excel_Kaiseki(dsrow As Object, range_max As Decimal, range_min As Decimal)
        ' xlApp is declared outside the Try so that the Catch and Finally can use it. test and
        ' unit_time are shared by both layouts below.
        Dim xlApp As Object
        Dim test As String
        Dim unit_time As Double
        ' No template here. The workbook is created from scratch below.
        xlApp = CreateObject("Excel.Application") 'オブジェクトの作成

        Try
            ' Everything below runs only when CreateObject returned an object.
            If IsNothing(xlApp) = False Then
                xlApp.Visible = False '非表示にする
                Dim xlBooks As Object = xlApp.Workbooks
                Try
                    ' Workbooks.Add with no argument makes a new blank book, and its first sheet
                    ' becomes the detail sheet.
                    Dim xlBook As Object = xlBooks.Add()
                    Try
                        ' The sheet name must match the 詳細データ prefix in the series XValues
                        ' formulas below.
                        Dim xlSheet As Object = xlBook.Sheets(1)
                        Try
                            xlSheet.Name = "詳細データ"
                            xlSheet.Select()
                            ' Text format keeps the info block, including the start date string,
                            ' exactly as written. It covers D3:L5, which is used by both layouts
                            ' (D3:K4 and E3:L4).
                            Dim xlRange As Object = xlSheet.Range("D3", "L5")
                            Try
                                xlRange.NumberFormat = "@"

                                ' test is read once and then compared as an exact string
                                ' throughout both layouts, against 水圧, 圧力 and 空圧 for pressure and
                                ' 満水 for water level.
                                test = dsrow.試験種別
                                Dim test_time_v As String
                                Dim num As Integer
                                ' Data version 2 and earlier store a fixed number of slots per
                                ' test time. Later versions store the sample count in 総データ数.
                                If dsrow.データバージョン <= 2 Then
                                    ' The stored 試験時間 picks the display text, the sampling period
                                    ' in seconds and the number of data slots, num.
                                    Select Case dsrow.試験時間
                                        Case "フリー"
                                            ' In free mode the display text joins フリー and the
                                            ' period, so 5s gives フリー/5s周期 and a 5 s period.
                                            Select Case dsrow.測定周期
                                                Case "0.25s"
                                                    test_time_v = "フリー/0.25s周期"
                                                    unit_time = 0.25
                                                    ' Free mode always reserves 2160 slots, whatever the
                                                    ' period.
                                                    num = 2160
                                                Case "1s"
                                                    test_time_v = "フリー/1s周期"
                                                    unit_time = 1
                                                    num = 2160
                                                Case "5s"
                                                    test_time_v = "フリー/5s周期"
                                                    unit_time = 5
                                                    num = 2160
                                                Case "10s"
                                                    test_time_v = "フリー/10s周期"
                                                    unit_time = 10
                                                    num = 2160
                                                Case "30s"
                                                    test_time_v = "フリー/30s周期"
                                                    unit_time = 30
                                                    num = 2160
                                                Case "1m"
                                                    test_time_v = "フリー/1m周期"
                                                    unit_time = 60
                                                    num = 2160
                                                Case "5m"
                                                    test_time_v = "フリー/5m周期"
                                                    unit_time = 300
                                                    num = 2160
                                                Case "10m"
                                                    test_time_v = "フリー/10m周期"
                                                    unit_time = 600
                                                    num = 2160
                                                Case "20m"
                                                    test_time_v = "フリー/20m周期"
                                                    unit_time = 1200
                                                    num = 2160
                                                Case Else
                                                    test_time_v = ""
                                                    unit_time = 0
                                                    num = 0
                                            End Select
                                        Case "10分"
                                            test_time_v = "10分"
                                            ' 10 s × 60 samples = 600 s, which is 10 minutes. The
                                            ' 30 and 60 minute and 2 hour cases use the same 10 s
                                            ' period with 180, 360 and 720 samples.
                                            unit_time = 10
                                            num = 60
                                        Case "30分"
                                            test_time_v = "30分"
                                            unit_time = 10
                                            num = 180
                                        Case "60分"
                                            test_time_v = "60分"
                                            unit_time = 10
                                            num = 360
                                        Case "2時間"
                                            test_time_v = "2時間"
                                            unit_time = 10
                                            num = 720
                                        Case "24時間"
                                            test_time_v = "24時間"
                                            ' 60 s × 1440 samples = 86400 s, which is 24 hours.
                                            unit_time = 60
                                            num = 1440
                                        Case "48時間"
                                            test_time_v = "48時間"
                                            ' 120 s × 1440 samples = 172800 s, which is 48 hours.
                                            ' This is the upper bound of the [h] formats below.
                                            unit_time = 120
                                            num = 1440
                                        Case Else
                                            test_time_v = ""
                                            unit_time = 0
                                            num = 0
                                    End Select

                                    ' D3:K3 receives the eight labels in one array write and is
                                    ' set in bold.
                                    With xlSheet.Range("D3:K3")
                                        .Value = New String() {"種別", "試験開始日時", "試験時間", "結果", "試験担当者", "棟・工区・建物用途", "室・系統", "配管用途"}
                                        .Font.Bold = True
                                    End With

                                    ' New String(8) makes nine elements, 0 to 8. Only 0 to 7 are
                                    ' filled, and D4:K4 has eight cells, so tmp(8) never reaches
                                    ' the sheet.
                                    Dim tmp As String() = New String(8) {}
                                    tmp(0) = test
                                    ' The start time becomes text with the current culture, and
                                    ' the same string is reused later in the chart's statistics
                                    ' box.
                                    tmp(1) = dsrow.開始日時.ToString
                                    tmp(2) = test_time_v
                                    tmp(3) = dsrow.機器判定
                                    tmp(4) = dsrow.担当者
                                    tmp(5) = dsrow.棟場所
                                    tmp(6) = dsrow.室系統
                                    tmp(7) = dsrow.配管用途

                                    xlSheet.Range("D3:K3").Value = New String() {"種別", "試験開始日時", "試験時間", "結果", "試験担当者", "棟・工区・建物用途", "室・系統", "配管用途"}
                                    xlSheet.Range("D4:K4").Value = tmp
                                    With xlSheet.Range("A1")
                                        .Value = "経過時間"
                                        .Font.Bold = True
                                    End With

                                    ' Any other test type leaves B1 empty, the value column blank
                                    ' and the unit suffix empty.
                                    If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                        With xlSheet.Range("B1")
                                            .Value = "圧力値(MPa)"
                                            .Font.Bold = True
                                        End With
                                    ElseIf (test = "満水") Then
                                        With xlSheet.Range("B1")
                                            .Value = "水位(mm)"
                                            .Font.Bold = True
                                        End With
                                    End If

                                    Dim data As Decimal()
                                    ' data must hold at least num entries, because the padding
                                    ' check below reads data(num - 1).
                                    data = dsrow.データ
                                    ' max, min, sum and ave are Decimal, so the sum and the
                                    ' average avoid binary floating-point rounding.
                                    Dim sum, max, min, ave As Decimal

                                    ' Start values that the first sample replaces.
                                    max = -9999
                                    min = 9999
                                    sum = 0
                                    ave = 0
                                    ' Padding value that marks unused sample slots.
                                    Dim toiawase As Decimal, over As String
                                    over = ""

                                    If (test = "満水") Then
                                        toiawase = -20
                                    Else
                                        toiawase = 0
                                    End If
                                    Dim jisi_true As Decimal

                                    ' Unused sample slots hold the padding value (-20 for 満水, 0
                                    ' otherwise). If the last slot is real, all num samples count;
                                    ' otherwise the backward scan finds the index of the last real
                                    ' sample.
                                    If (data(num - 1) <> toiawase) Then
                                        jisi_true = num
                                    Else
                                        ' The scan runs from the second-to-last slot down and
                                        ' stops at the first real value. For num 60 with pressure
                                        ' slots 0 to 44 real and 45 to 59 at 0, it stops at i =
                                        ' 44, so jisi_true is 44: samples 0 to 43 are written and
                                        ' the last row shows 終圧.
                                        For i As Integer = num - 2 To 0 Step -1
                                            If (data(i) <> toiawase) Then
                                                jisi_true = i
                                                Exit For
                                            End If
                                        Next
                                        ' A zero result, whether no real sample was found or only
                                        ' index 0 is real, falls back to the full num.
                                        If (jisi_true = 0) Then
                                            jisi_true = num
                                        End If
                                    End If
                                    ' Elapsed seconds of the sampled span. For example, jisi_true
                                    ' = 44 at a 10 s period gives 440 s.
                                    Dim duration = jisi_true * unit_time

                                    ' Up to 7200 s (2 h), the axis shows minutes; up to 172800 s
                                    ' (48 h), it shows hours; beyond that, days.
                                    If (duration <= 7200) Then
                                        If (unit_time = 0.25) Then
                                            ' Only the 0.25 s period shows hundredths of a second.
                                            xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "[m]""分""ss""秒"".00"
                                        ElseIf (unit_time < 60) Then
                                            ' Periods from 1 s up to 30 s show minutes and
                                            ' seconds, and 60 s and longer show whole minutes. The
                                            ' range A2 to A(jisi_true + 2) covers every row that
                                            ' result fills.
                                            xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "[m]""分""ss""秒"""
                                        Else
                                            xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "[m]""分"""
                                        End If
                                    ElseIf (duration <= 172800) Then
                                        ' The [h] field counts elapsed hours, so it keeps counting
                                        ' past 24 instead of wrapping.
                                        If (unit_time < 60) Then
                                            xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "[h]""時間""mm""分""ss""秒"""
                                        Else
                                            xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "[h]""時間""mm""分"""
                                        End If
                                    Else
                                        ' With a d field in front, the h field shows the hour
                                        ' within the day, so it restarts every 24 hours.
                                        xlSheet.Range("A2:A" + (1 + 1 + jisi_true).ToString).NumberFormatLocal = "d""日""h""時間""mm""分"""
                                    End If

                                    If (test = "水圧" Or test = "圧力" Or test = "空圧") Then
                                        ' Pressure shows 2 decimals and water level 1, matching
                                        ' the rounding of the average below.
                                        xlSheet.Range("B2:B" + (1 + 1 + jisi_true).ToString).NumberFormat = "0.00"
                                    ElseIf (test = "満水") Then
                                        xlSheet.Range("B2:B" + (1 + 1 + jisi_true).ToString).NumberFormat = "0.0"
                                    End If
                                    ' Holds jisi_true + 1 rows by 2 columns, matching
                                    ' A2:B(jisi_true + 2). Rows 0 to jisi_true - 1 are samples,
                                    ' and the last row holds the final value.
                                    Dim result(jisi_true, 1) As String
                                    For i As Decimal = 0 To jisi_true - 1
                                        ' time_tmp is the sample's elapsed seconds. At a 10 s
                                        ' period, i = 7 gives 70 s and the string 0:1:10. At 0.25
                                        ' s, i = 5 gives 1.25 s and 0:0:1.25, which keeps the
                                        ' fraction that the .00 format shows.
                                        Dim time_tmp As Decimal = unit_time * i
                                        result(i, 0) = Int(time_tmp / 3600).ToString + ":"c + Int((Int(time_tmp) Mod 3600) / 60).ToString + ":"c + (time_tmp Mod 60).ToString
                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            Dim data_tmp = data(i)
                                            result(i, 1) = data_tmp
                                            sum += data_tmp
                                            ' The start values of ±9999 mean the first reading
                                            ' between them replaces both max and min.
                                            If (data_tmp > max) Then
                                                max = data_tmp
                                            End If
                                            If (data_tmp < min) Then
                                                min = data_tmp
                                            End If
                                        ElseIf (test = "満水") Then
                                            ' Water levels go through the same steps in their own
                                            ' branch. The final 水位変化 row is added after the loop.
                                            Dim data_tmp = data(i)
                                            result(i, 1) = data_tmp
                                            sum += data_tmp
                                            If (data_tmp > max) Then
                                                max = data_tmp
                                            End If
                                            If (data_tmp < min) Then
                                                min = data_tmp
                                            End If
                                        End If
                                    Next
                                    ' The last row is the end point. It shows 終圧 or 水位変化 instead
                                    ' of a sample, and that value counts in the sum.
                                    result(jisi_true, 0) = Int(unit_time * jisi_true / 3600).ToString + ":"c + Int((Int(unit_time * jisi_true) Mod 3600) / 60).ToString + ":"c + ((unit_time * jisi_true) Mod 60).ToString
                                    If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                        ' 終圧 and 水位変化 are read late-bound from dsrow and fill the
                                        ' row after the last sample.
                                        result(jisi_true, 1) = dsrow.終圧
                                        sum += dsrow.終圧
                                    ElseIf (test = "満水") Then
                                        result(jisi_true, 1) = dsrow.水位変化
                                        sum += dsrow.水位変化
                                    End If
                                    ' The whole array goes to A2 through B(jisi_true + 2) in one
                                    ' COM call, unlike the cell-by-cell writes in the list
                                    ' methods.
                                    xlSheet.Range("A2:B" + (1 + 1 + jisi_true).ToString).Value = result
                                    ' Reading the block back and writing it again makes Excel
                                    ' re-enter each cell, so the "h:m:s" strings become time
                                    ' values and the [m]/[h] formats above apply to them.
                                    xlSheet.Range("A2:B" + (1 + 1 + jisi_true).ToString).Value = xlSheet.Range("A2:B" + (1 + 1 + jisi_true).ToString).Value
                                    If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                        ' The average covers jisi_true + 1 rows including the
                                        ' final value. Max and min only cover the sampled rows.
                                        ' With AwayFromZero, 0.125 rounds to 0.13, where banker's
                                        ' rounding would give 0.12.
                                        ave = Math.Round(sum / (jisi_true + 1), 2, MidpointRounding.AwayFromZero)
                                        over = " MPa"
                                    ElseIf (test = "満水") Then
                                        ' Water level rounds to one decimal, so a mean of 12.25 mm
                                        ' shows as 12.3.
                                        ave = Math.Round(sum / (jisi_true + 1), 1, MidpointRounding.AwayFromZero)
                                        over = " mm"
                                    End If

                                    ' Fits columns A to K after the values are in place, so the
                                    ' widths reflect the converted times.
                                    xlSheet.Range("A1", "K1").EntireColumn.AutoFit()

                                    '以下グラフ作成部分
                                    Dim xlCharts As Object = xlBook.Charts
                                    Try
                                        ' Charts.Add adds a separate chart sheet, which is renamed
                                        ' 詳細グラフ below.
                                        Dim xlChart As Object = xlCharts.Add()
                                        Try
                                            xlChart.ChartType = Microsoft.Office.Interop.Excel.XlChartType.xlLine
                                            ' PlotBy 2 plots by columns, so column B becomes
                                            ' series 1.
                                            xlChart.SetSourceData(xlSheet.Range("B2", "B" + (jisi_true + 2).ToString), PlotBy:=2)
                                            ' SetSourceData made column B the first and only
                                            ' series, which is fetched here.
                                            Dim xlSeries As Object = xlChart.SeriesCollection(1)
                                            Try
                                                ' R1C1 reference to column A from row 2, used for
                                                ' the category labels. It depends on the sheet being
                                                ' named 詳細データ.
                                                xlSeries.XValues = "=詳細データ!R2C1:R" + (jisi_true + 3).ToString + "C1"
                                                ' The series is drawn in red, and the value axis
                                                ' below uses the same red, so each can be matched to
                                                ' the other.
                                                xlSeries.Format.Line.ForeColor.RGB = RGB(255, 0, 0)
                                                Dim xlAxisX As Object = xlChart.Axes(1, 1)
                                                Try
                                                    Dim xlAxisY As Object = xlChart.Axes(2, 1)
                                                    Try
                                                        Dim tickspan As Integer

                                                        ' Aims for about six ticks, each a whole number of
                                                        ' 30 s, 60 s, 30 min, 1 h or 12 h steps, converted
                                                        ' to a count of samples. For example, 600 s at a 10
                                                        ' s period gives 600 / 6 = 100 s, rounded up to 120
                                                        ' s, so a tick every 12 points.
                                                        If (duration <= 240) Then
                                                            xlAxisX.TickLabels.NumberFormatLocal = "[m]""分""ss""秒"""
                                                            ' For example, 200 s at 1 s gives 200 / 6 ≈ 33.3 s,
                                                            ' rounded up to 60 s, so there is a tick every 60
                                                            ' points.
                                                            tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 30) * 30 / unit_time)
                                                        ElseIf (duration <= 7200) Then
                                                            xlAxisX.TickLabels.NumberFormatLocal = "[m]""分"""
                                                            ' For example, 3600 s at 10 s gives 600 s, already a
                                                            ' whole number of minutes, so there is a tick every
                                                            ' 60 points.
                                                            tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 60) * 60 / unit_time)
                                                        ElseIf (duration <= 10800) Then
                                                            xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間""mm""分"""
                                                            ' For example, 9000 s at 10 s gives 1500 s, rounded
                                                            ' up to 1800 s, so there is a tick every 180 points.
                                                            tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 1800) * 1800 / unit_time)
                                                        ElseIf (duration <= 172800) Then
                                                            xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間"""
                                                            ' For example, 24 h at a 60 s period gives 4 h per
                                                            ' tick, which is 240 points. The 48 h case at 120 s
                                                            ' gives 8 h, also 240 points.
                                                            tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 3600) * 3600 / unit_time)
                                                        Else
                                                            ' For example, 259200 s at 120 s gives 43200 s,
                                                            ' exactly 12 h, so there is a tick every 360 points.
                                                            ' No tick-label format is set in this branch.
                                                            tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 43200) * 43200 / unit_time)
                                                            ' Type 2 makes this a plain category axis, so tick
                                                            ' spacing counts data points rather than dates.
                                                            xlAxisX.CategoryType = 2
                                                        End If
                                                        ' Labels and tick marks share one spacing, so each
                                                        ' label sits on a tick.
                                                        xlAxisX.TickLabelSpacing = tickspan
                                                        xlAxisX.TickMarkSpacing = tickspan
                                                        ' False puts the first point on the axis rather than
                                                        ' in the middle of a category.
                                                        xlAxisX.AxisBetweenCategories = False
                                                        xlChart.Name = "詳細グラフ"
                                                        xlChart.HasLegend = False
                                                        xlChart.HasTitle = True

                                                        xlAxisX.HasTitle = True
                                                        xlAxisY.HasTitle = True
                                                        xlAxisX.AxisTitle.Text = "経過時間"
                                                        ' The value axis line, its title and its labels are
                                                        ' all red, matching the series line.
                                                        xlAxisY.Format.Line.ForeColor.RGB = RGB(255, 0, 0)
                                                        xlAxisY.AxisTitle.Font.Color = RGB(255, 0, 0)
                                                        xlAxisY.TickLabels.Font.Color = RGB(255, 0, 0)
                                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                                            xlChart.ChartTitle.Text = "圧力変化"
                                                            xlAxisY.AxisTitle.Text = "圧力(MPa)"
                                                            ' range_max and range_min come from the caller and
                                                            ' fix the primary value axis. For 満水, CrossesAt also
                                                            ' keeps the category axis at the bottom of that
                                                            ' range.
                                                            xlAxisY.MaximumScale = range_max
                                                            xlAxisY.MinimumScale = range_min
                                                        ElseIf (test = "満水") Then
                                                            xlChart.ChartTitle.Text = "水位変化"
                                                            xlAxisY.AxisTitle.Text = "水位(mm)"
                                                            xlAxisY.MaximumScale = range_max
                                                            xlAxisY.MinimumScale = range_min
                                                            xlAxisY.CrossesAt = range_min
                                                        End If

                                                        ' Every path through the If below assigns shp, so
                                                        ' the Finally that releases it always has an object.
                                                        Dim shp As Object

                                                        If (test = "満水") Then
                                                            ' For 満水, the test compares the average with half
                                                            ' the axis minimum. With a minimum of -20 the
                                                            ' threshold is -10: an average of -5 puts the box at
                                                            ' top 310, and -15 puts it at top 40.
                                                            If (ave) > xlAxisY.MinimumScale / 2 Then
                                                                shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                            Else
                                                                shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                            End If
                                                        Else
                                                            ' The box goes to the half of the chart away from
                                                            ' the average: top 310 when the average lies above
                                                            ' half the axis maximum, top 40 otherwise.
                                                            If (ave > xlAxisY.MaximumScale / 2) Then
                                                                ' For example, with a maximum of 1.0 MPa, an average
                                                                ' of 0.75 is above 0.5, so the box goes to top 310.
                                                                shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                            Else
                                                                shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                            End If
                                                        End If

                                                        ' AutoSize 1 grows the 10 × 10 box to fit the text,
                                                        ' and WordWrap 0 keeps each line unbroken.
                                                        With shp.TextFrame2
                                                            .AutoSize = 1
                                                            .WordWrap = 0
                                                        End With
                                                        Try
                                                            Dim text As String = ""
                                                            ' vbCr puts the date on its own line, indented by
                                                            ' two full-width spaces.
                                                            text = text & "試験開始日時：" & vbCr & "　　" & tmp(1) & vbCrLf
                                                            ' Maximum and minimum are shown as stored Decimals
                                                            ' plus the unit suffix, which stays empty for other
                                                            ' test types.
                                                            text = text & "最大： " & max.ToString + over & vbCrLf
                                                            text = text & "最小： " & min.ToString + over & vbCrLf
                                                            text = text & "平均： " & ave.ToString + over
                                                            ' -1 is the Office true value.
                                                            shp.Fill.Visible = -1
                                                            With shp
                                                                ' The text holds five lines: the 試験開始日時 label, the
                                                                ' indented date after vbCr, and then the maximum,
                                                                ' minimum and average, each separated by vbCrLf.
                                                                .TextFrame.Characters.Text = text
                                                                .Line.Visible = -1
                                                                ' A light gray border and a white fill set the box
                                                                ' apart from the plotted line.
                                                                .Line.ForeColor.RGB = RGB(175, 175, 175)
                                                                .Fill.Visible = -1
                                                                .Fill.ForeColor.RGB = RGB(255, 255, 255)
                                                            End With
                                                        Finally
                                                            ' The shape is released first, then the axes,
                                                            ' series, chart and Charts, the reverse of the order
                                                            ' in which they were fetched.
                                                            Marshal.ReleaseComObject(shp)
                                                        End Try
                                                    Finally
                                                        Marshal.ReleaseComObject(xlAxisY)
                                                    End Try
                                                Finally
                                                    Marshal.ReleaseComObject(xlAxisX)
                                                End Try
                                            Finally
                                                Marshal.ReleaseComObject(xlSeries)
                                            End Try
                                        Finally
                                            ' Releasing the chart reference leaves the chart sheet
                                            ' itself in the workbook.
                                            Marshal.ReleaseComObject(xlChart)
                                        End Try
                                    Finally
                                        Marshal.ReleaseComObject(xlCharts)
                                    End Try

                                Else
                                    ' The test time is shown as stored. num comes from the row,
                                    ' not from a table.
                                    test_time_v = dsrow.試験時間
                                    ' num is the stored sample count. data, and 温度データ when
                                    ' temperature is on, must hold that many values.
                                    num = dsrow.総データ数
                                    ' There is no Case Else, so a period that is not listed leaves
                                    ' unit_time at 0, its initial value.
                                    Select Case dsrow.測定周期
                                        Case "0.1s"
                                            unit_time = 0.1
                                        Case "0.25s"
                                            unit_time = 0.25
                                        Case "0.5s"
                                            unit_time = 0.5
                                        Case "1s"
                                            unit_time = 1
                                        Case "2s"
                                            unit_time = 2
                                        Case "5s"
                                            unit_time = 5
                                        Case "10s"
                                            unit_time = 10
                                        Case "20s"
                                            unit_time = 20
                                        Case "30s"
                                            unit_time = 30
                                        Case "1m"
                                            unit_time = 60
                                        Case "2m"
                                            unit_time = 120
                                        Case "5m"
                                            unit_time = 300
                                        Case "10m"
                                            unit_time = 600
                                        Case "20m"
                                            unit_time = 1200
                                    End Select

                                    ' Column C can hold temperature in this layout, and the info
                                    ' block starts at column E, one column right of the older
                                    ' layout.
                                    With xlSheet.Range("E3:L3")
                                        .Value = New String() {"種別", "試験開始日時", "試験時間", "結果", "試験担当者", "棟・工区・建物用途", "室・系統", "配管用途"}
                                        .Font.Bold = True
                                    End With

                                    Dim tmp As String() = New String(8) {}
                                    tmp(0) = test
                                    tmp(1) = dsrow.開始日時.ToString
                                    tmp(2) = test_time_v
                                    tmp(3) = dsrow.機器判定
                                    tmp(4) = dsrow.担当者
                                    tmp(5) = dsrow.棟場所
                                    tmp(6) = dsrow.室系統
                                    tmp(7) = dsrow.配管用途

                                    xlSheet.Range("E3:L3").Value = New String() {"種別", "試験開始日時", "試験時間", "結果", "試験担当者", "棟・工区・建物用途", "室・系統", "配管用途"}
                                    ' E4:L4 gets the same info values as the older layout, one
                                    ' column to the right, and column D stays empty.
                                    xlSheet.Range("E4:L4").Value = tmp
                                    With xlSheet.Range("A1")
                                        .Value = "経過時間"
                                        .Font.Bold = True
                                    End With
                                    If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                        With xlSheet.Range("B1")
                                            .Value = "圧力値(MPa)"
                                            .Font.Bold = True
                                        End With
                                    ElseIf (test = "満水") Then
                                        With xlSheet.Range("B1")
                                            .Value = "水位(mm)"
                                            .Font.Bold = True
                                        End With
                                    End If

                                    Dim data As Decimal()
                                    ' No padding scan is done in this layout. All num slots are
                                    ' taken as readings.
                                    data = dsrow.データ
                                    Dim sum, max, min, ave As Decimal

                                    max = -9999
                                    min = 9999
                                    sum = 0
                                    ave = 0
                                    Dim over As String
                                    over = ""

                                    ' For example, 3600 samples at 1 s give 3600 s.
                                    Dim duration = num * unit_time

                                    ' The time-format bands match the older layout, but the range
                                    ' spans A2 to A(num + 2), which is num + 1 rows.
                                    If (duration <= 7200) Then
                                        ' Periods below 1 s (0.1, 0.25 and 0.5) show hundredths of
                                        ' a second.
                                        If (unit_time < 1) Then
                                            xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "[m]""分""ss""秒"".00"
                                        ElseIf (unit_time < 60) Then
                                            xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "[m]""分""ss""秒"""
                                        Else
                                            xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "[m]""分"""
                                        End If
                                    ElseIf (duration <= 172800) Then
                                        If (unit_time < 60) Then
                                            xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "[h]""時間""mm""分""ss""秒"""
                                        Else
                                            xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "[h]""時間""mm""分"""
                                        End If
                                    Else
                                        xlSheet.Range("A2:A" + (num + 2).ToString).NumberFormatLocal = "d""日""h""時間""mm""分"""
                                    End If

                                    ' With temperature on, column C and a second axis are added.
                                    ' Otherwise only column B is charted.
                                    If dsrow.温度表示 Then
                                        With xlSheet.Range("C1")
                                            .Value = "気温(℃)"
                                            .Font.Bold = True
                                        End With

                                        ' Pressure shows three decimals in this layout, against
                                        ' two in the older one, and the average below is rounded
                                        ' to match.
                                        If (test = "水圧" Or test = "圧力" Or test = "空圧") Then
                                            xlSheet.Range("B2:B" + (num + 2).ToString).NumberFormat = "0.000"
                                        ElseIf (test = "満水") Then
                                            xlSheet.Range("B2:B" + (num + 2).ToString).NumberFormat = "0.0"
                                        End If


                                        ' Holds num + 1 rows by 3 columns: the start row plus num
                                        ' samples, matching A2:C(num + 2).
                                        Dim result(num, 2) As String
                                        ' The start row is time zero. The text 0:0:0 becomes a
                                        ' time value after the write-back below.
                                        result(0, 0) = "0:0:0"

                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            ' The initial pressure opens the sum, so the average
                                            ' includes the start row.
                                            result(0, 1) = dsrow.初圧Ⅲ.ToString
                                            ' sum starts from the initial pressure instead of 0,
                                            ' so the start row is part of the average.
                                            sum = dsrow.初圧Ⅲ
                                        ElseIf (test = "満水") Then
                                            ' The water-level start row is 0.0. It is not added to
                                            ' the sum but still counts in the divisor.
                                            result(0, 1) = "0.0"
                                        End If

                                        ' The start temperature fills the first row of column C.
                                        result(0, 2) = dsrow.初温度

                                        ' Row i holds sample i - 1, timed at the end of its
                                        ' period. Both データ and 温度データ must hold at least num
                                        ' values.
                                        For i As Integer = 1 To num
                                            Dim time_tmp As Decimal = unit_time * i
                                            ' At 0.5 s, i = 3 gives 1.5 s and 0:0:1.5. At 60 s, i
                                            ' = 90 gives 5400 s and 1:30:0.
                                            result(i, 0) = Int(time_tmp / 3600).ToString + ":"c + Int((Int(time_tmp) Mod 3600) / 60).ToString + ":"c + (time_tmp Mod 60).ToString
                                            If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                                Dim data_tmp = data(i - 1)
                                                result(i, 1) = data_tmp
                                                sum += data_tmp
                                                If (data_tmp > max) Then
                                                    max = data_tmp
                                                End If
                                                If (data_tmp < min) Then
                                                    min = data_tmp
                                                End If
                                            ElseIf (test = "満水") Then
                                                Dim data_tmp = data(i - 1)
                                                result(i, 1) = data_tmp
                                                sum += data_tmp
                                                If (data_tmp > max) Then
                                                    max = data_tmp
                                                End If
                                                If (data_tmp < min) Then
                                                    min = data_tmp
                                                End If
                                            End If
                                            ' Temperature sample i - 1 goes to column C, on the
                                            ' same row as reading i - 1.
                                            result(i, 2) = dsrow.温度データ(i - 1)
                                        Next
                                        xlSheet.Range("A2:C" + (num + 2).ToString).Value = result
                                        xlSheet.Range("A2:C" + (num + 2).ToString).Value = xlSheet.Range("A2:C" + (num + 2).ToString).Value
                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            ' Divides by num + 1 rows. For example, 0.750, 0.748
                                            ' and 0.746 give 2.244 / 3 = 0.748.
                                            ave = Math.Round(sum / (num + 1), 3, MidpointRounding.AwayFromZero)
                                            over = " MPa"
                                        ElseIf (test = "満水") Then
                                            ' Water level keeps one decimal. The start row's 0.0
                                            ' is in the divisor, so readings 1.0 and 2.0 average
                                            ' to 3.0 / 3 = 1.0.
                                            ave = Math.Round(sum / (num + 1), 1, MidpointRounding.AwayFromZero)
                                            over = " mm"
                                        End If
                                        ' AutoFit covers A to L, so the info block in E to L is
                                        ' fitted as well.
                                        xlSheet.Range("A1", "L1").EntireColumn.AutoFit()

                                        Dim xlCharts As Object = xlBook.Charts
                                        Try
                                            Dim xlChart As Object = xlCharts.Add()
                                            Try
                                                ' Type 51 is a clustered column chart. Both series
                                                ' are switched to lines below, so the type only sets
                                                ' up the chart.
                                                xlChart.ChartType = 51
                                                ' PlotBy columns makes column B series 1 and column
                                                ' C series 2.
                                                xlChart.SetSourceData(xlSheet.Range("B2", "C" + (num + 2).ToString), PlotBy:=2)
                                                ' xlSeries is typed as the interop Series, so these
                                                ' calls are bound at compile time. It is reassigned
                                                ' to series 2 below, and the Finally releases that
                                                ' second series.
                                                Dim xlSeries As Microsoft.Office.Interop.Excel.Series = xlChart.SeriesCollection(1)
                                                Try
                                                    ' Only series 1 gets category labels, and series 2
                                                    ' shares the same category axis.
                                                    xlSeries.XValues = "=詳細データ!R2C1:R" + (num + 3).ToString + "C1"
                                                    xlSeries.ChartType = Microsoft.Office.Interop.Excel.XlChartType.xlLine
                                                    xlSeries.AxisGroup = Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary
                                                    xlSeries.Format.Line.ForeColor.RGB = RGB(255, 0, 0)
                                                    xlSeries = xlChart.SeriesCollection(2)
                                                    xlSeries.ChartType = Microsoft.Office.Interop.Excel.XlChartType.xlLine
                                                    ' Temperature goes on the secondary axis so its
                                                    ' scale does not depend on range_max and range_min.
                                                    xlSeries.AxisGroup = Microsoft.Office.Interop.Excel.XlAxisGroup.xlSecondary
                                                    ' Temperature uses blue, RGB(0, 112, 192), for its
                                                    ' line and for the secondary axis below.
                                                    xlSeries.Format.Line.ForeColor.RGB = RGB(0, 112, 192)
                                                    Dim xlAxisX As Object = xlChart.Axes(1, 1)
                                                    Try
                                                        ' xlAxisY first holds the primary value axis for
                                                        ' pressure or water level.
                                                        Dim xlAxisY As Microsoft.Office.Interop.Excel.Axis = xlChart.Axes(2, 1)
                                                        Try
                                                            Dim tickspan As Integer

                                                            ' For example, 1200 samples at 0.1 s give 120 s; 120
                                                            ' / 6 = 20 s rounds up to 30 s, so there is a tick
                                                            ' every 300 points.
                                                            If (duration <= 240) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[m]""分""ss""秒"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 30) * 30 / unit_time)
                                                            ElseIf (duration <= 7200) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[m]""分"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 60) * 60 / unit_time)
                                                            ElseIf (duration <= 10800) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間""mm""分"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 1800) * 1800 / unit_time)
                                                            ElseIf (duration <= 172800) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 3600) * 3600 / unit_time)
                                                            Else
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 43200) * 43200 / unit_time)
                                                                xlAxisX.CategoryType = 2
                                                            End If
                                                            xlAxisX.TickLabelSpacing = tickspan
                                                            xlAxisX.TickMarkSpacing = tickspan
                                                            xlAxisX.AxisBetweenCategories = False
                                                            xlChart.Name = "詳細グラフ"
                                                            xlChart.HasLegend = False
                                                            xlChart.HasTitle = True
                                                            xlAxisX.HasTitle = True
                                                            xlAxisY.HasTitle = True
                                                            xlAxisX.AxisTitle.Text = "経過時間"
                                                            xlAxisY.Format.Line.ForeColor.RGB = RGB(255, 0, 0)
                                                            xlAxisY.AxisTitle.Font.Color = RGB(255, 0, 0)
                                                            xlAxisY.TickLabels.Font.Color = RGB(255, 0, 0)
                                                            If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                                                xlChart.ChartTitle.Text = "圧力・気温変化"
                                                                xlAxisY.AxisTitle.Text = "圧力(MPa)"
                                                                xlAxisY.MaximumScale = range_max
                                                                xlAxisY.MinimumScale = range_min
                                                            ElseIf (test = "満水") Then
                                                                xlChart.ChartTitle.Text = "水位・気温変化"
                                                                xlAxisY.AxisTitle.Text = "水位(mm)"
                                                                xlAxisY.MaximumScale = range_max
                                                                xlAxisY.MinimumScale = range_min
                                                                xlAxisY.CrossesAt = range_min
                                                            End If
                                                            ' From here on, xlAxisY refers to the secondary
                                                            ' temperature axis, fixed at -10 to 50 ℃.
                                                            xlAxisY = xlChart.Axes(2, 2)
                                                            xlAxisY.HasTitle = True
                                                            xlAxisY.AxisTitle.Text = "気温(℃)"
                                                            xlAxisY.AxisTitle.Font.Color = RGB(0, 112, 192)
                                                            xlAxisY.Format.Line.ForeColor.RGB = RGB(0, 112, 192)
                                                            xlAxisY.TickLabels.Font.Color = RGB(0, 112, 192)
                                                            xlAxisY.MinimumScale = -10
                                                            xlAxisY.MaximumScale = 50

                                                            Dim shp As Object

                                                            ' The box is placed by the value axis, range_min to
                                                            ' range_max, not by the temperature axis.
                                                            If (test = "満水") Then
                                                                ' The threshold uses range_min directly. That equals
                                                                ' the primary axis minimum set above, so the
                                                                ' placement matches the other layouts.
                                                                If (ave) > range_min / 2 Then
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                                Else
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                                End If
                                                            Else
                                                                ' For example, with range_max 2.0, an average of 1.2
                                                                ' exceeds 1.0, so the box goes to top 310.
                                                                If (ave > range_max / 2) Then
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                                Else
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                                End If
                                                            End If

                                                            With shp.TextFrame2
                                                                .AutoSize = 1
                                                                .WordWrap = 0
                                                            End With
                                                            Try
                                                                Dim text As String = ""
                                                                text = text & "試験開始日時：" & vbCr & "　　" & tmp(1) & vbCrLf
                                                                text = text & "最大： " & max.ToString + over & vbCrLf
                                                                text = text & "最小： " & min.ToString + over & vbCrLf
                                                                text = text & "平均： " & ave.ToString + over
                                                                shp.Fill.Visible = -1
                                                                With shp
                                                                    .TextFrame.Characters.Text = text
                                                                    .Line.Visible = -1
                                                                    .Line.ForeColor.RGB = RGB(175, 175, 175)
                                                                    .Fill.Visible = -1
                                                                    .Fill.ForeColor.RGB = RGB(255, 255, 255)
                                                                End With
                                                            Finally
                                                                Marshal.ReleaseComObject(shp)
                                                            End Try
                                                        Finally
                                                            ' By this point xlAxisY refers to the secondary
                                                            ' temperature axis, so that is the axis reference
                                                            ' released here.
                                                            Marshal.ReleaseComObject(xlAxisY)
                                                        End Try
                                                    Finally
                                                        Marshal.ReleaseComObject(xlAxisX)
                                                    End Try
                                                Finally
                                                    Marshal.ReleaseComObject(xlSeries)
                                                End Try
                                            Finally
                                                Marshal.ReleaseComObject(xlChart)
                                            End Try
                                        Finally
                                            Marshal.ReleaseComObject(xlCharts)
                                        End Try
                                    Else
                                        ' Without temperature, the layout matches the branch above
                                        ' minus column C.
                                        If (test = "水圧" Or test = "圧力" Or test = "空圧") Then
                                            xlSheet.Range("B2:B" + (num + 2).ToString).NumberFormat = "0.000"
                                        ElseIf (test = "満水") Then
                                            xlSheet.Range("B2:B" + (num + 2).ToString).NumberFormat = "0.0"
                                        End If
                                        ' Holds num + 1 rows by 2 columns: the start row, num - 1
                                        ' samples and the final value, matching A2:B(num + 2).
                                        Dim result(num, 1) As String
                                        result(0, 0) = "0:0:0"

                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            result(0, 1) = dsrow.初圧Ⅲ.ToString
                                            ' As in the temperature branch, the average includes
                                            ' the initial pressure.
                                            sum = dsrow.初圧Ⅲ
                                        ElseIf (test = "満水") Then
                                            ' As in the temperature branch, the start row counts
                                            ' in the divisor but adds nothing to the sum.
                                            result(0, 1) = "0.0"
                                        End If

                                        ' The loop stops at num - 1, so rows 1 to num - 1 show
                                        ' data(0) to data(num - 2), and row num shows the final
                                        ' value. With num 4, rows 1 to 3 hold data(0) to data(2).
                                        For i As Integer = 1 To num - 1
                                            Dim time_tmp As Decimal = unit_time * i
                                            result(i, 0) = Int(time_tmp / 3600).ToString + ":"c + Int((Int(time_tmp) Mod 3600) / 60).ToString + ":"c + (time_tmp Mod 60).ToString
                                            If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                                Dim data_tmp = data(i - 1)
                                                result(i, 1) = data_tmp
                                                sum += data_tmp
                                                If (data_tmp > max) Then
                                                    max = data_tmp
                                                End If
                                                If (data_tmp < min) Then
                                                    min = data_tmp
                                                End If
                                            ElseIf (test = "満水") Then
                                                Dim data_tmp = data(i - 1)
                                                result(i, 1) = data_tmp
                                                sum += data_tmp
                                                If (data_tmp > max) Then
                                                    max = data_tmp
                                                End If
                                                If (data_tmp < min) Then
                                                    min = data_tmp
                                                End If
                                            End If
                                        Next
                                        ' The last row holds the end time and the final value,
                                        ' and that value is added to the sum.
                                        result(num, 0) = Int(unit_time * num / 3600).ToString + ":"c + Int((Int(unit_time * num) Mod 3600) / 60).ToString + ":"c + ((unit_time * num) Mod 60).ToString
                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            result(num, 1) = dsrow.終圧
                                            sum += dsrow.終圧
                                        ElseIf (test = "満水") Then
                                            result(num, 1) = dsrow.水位変化
                                            sum += dsrow.水位変化
                                        End If
                                        xlSheet.Range("A2:B" + (num + 2).ToString).Value = result
                                        xlSheet.Range("A2:B" + (num + 2).ToString).Value = xlSheet.Range("A2:B" + (num + 2).ToString).Value
                                        If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                            ' Pressure is rounded to 3 decimals here, matching the
                                            ' 0.000 format.
                                            ave = Math.Round(sum / (num + 1), 3, MidpointRounding.AwayFromZero)
                                            over = " MPa"
                                        ElseIf (test = "満水") Then
                                            ave = Math.Round(sum / (num + 1), 1, MidpointRounding.AwayFromZero)
                                            over = " mm"
                                        End If


                                        xlSheet.Range("A1", "L1").EntireColumn.AutoFit()

                                        Dim xlCharts As Object = xlBook.Charts
                                        Try
                                            Dim xlChart As Object = xlCharts.Add()
                                            Try
                                                ' A single pressure or water-level line on the
                                                ' primary axis.
                                                xlChart.ChartType = Microsoft.Office.Interop.Excel.XlChartType.xlLine
                                                ' Only column B is charted here, so the chart has a
                                                ' single series and no secondary axis.
                                                xlChart.SetSourceData(xlSheet.Range("B2", "B" + (num + 2).ToString), PlotBy:=2)
                                                Dim xlSeries As Object = xlChart.SeriesCollection(1)
                                                Try
                                                    xlSeries.XValues = "=詳細データ!R2C1:R" + (num + 3).ToString + "C1"
                                                    xlSeries.ChartType = Microsoft.Office.Interop.Excel.XlChartType.xlLine
                                                    xlSeries.AxisGroup = Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary
                                                    xlSeries.Format.Line.ForeColor.RGB = RGB(255, 0, 0)

                                                    Dim xlAxisX As Object = xlChart.Axes(1, 1)
                                                    Try
                                                        Dim xlAxisY As Object = xlChart.Axes(2, 1)
                                                        Try
                                                            Dim tickspan As Integer

                                                            ' These are the same tick-spacing bands and formulas
                                                            ' as in the other two charts, driven by num ×
                                                            ' unit_time.
                                                            If (duration <= 240) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[m]""分""ss""秒"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 30) * 30 / unit_time)
                                                            ElseIf (duration <= 7200) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[m]""分"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 60) * 60 / unit_time)
                                                            ElseIf (duration <= 10800) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間""mm""分"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 1800) * 1800 / unit_time)
                                                            ElseIf (duration <= 172800) Then
                                                                xlAxisX.TickLabels.NumberFormatLocal = "[h]""時間"""
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 3600) * 3600 / unit_time)
                                                            Else
                                                                tickspan = Math.Ceiling(Math.Ceiling(duration / 6 / 43200) * 43200 / unit_time)
                                                                xlAxisX.CategoryType = 2
                                                            End If
                                                            xlAxisX.TickLabelSpacing = tickspan
                                                            xlAxisX.TickMarkSpacing = tickspan
                                                            xlAxisX.AxisBetweenCategories = False

                                                            xlChart.Name = "詳細グラフ"
                                                            xlChart.HasLegend = False
                                                            xlChart.HasTitle = True

                                                            xlAxisX.HasTitle = True
                                                            xlAxisY.HasTitle = True
                                                            xlAxisX.AxisTitle.Text = "経過時間"
                                                            xlAxisY.Format.Line.ForeColor.RGB = RGB(255, 0, 0)
                                                            xlAxisY.AxisTitle.Font.Color = RGB(255, 0, 0)
                                                            xlAxisY.TickLabels.Font.Color = RGB(255, 0, 0)
                                                            If (test = "水圧" OrElse test = "圧力" OrElse test = "空圧") Then
                                                                xlChart.ChartTitle.Text = "圧力変化"
                                                                xlAxisY.AxisTitle.Text = "圧力(MPa)"
                                                                xlAxisY.MaximumScale = range_max
                                                                xlAxisY.MinimumScale = range_min
                                                            ElseIf (test = "満水") Then
                                                                xlChart.ChartTitle.Text = "水位変化"
                                                                xlAxisY.AxisTitle.Text = "水位(mm)"
                                                                xlAxisY.MaximumScale = range_max
                                                                xlAxisY.MinimumScale = range_min
                                                                xlAxisY.CrossesAt = range_min
                                                            End If

                                                            Dim shp As Object
                                                            If (test = "満水") Then
                                                                ' Placement uses the axis scales, which equal
                                                                ' range_min and range_max after the assignments
                                                                ' above.
                                                                If (ave) > xlAxisY.MinimumScale / 2 Then
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                                Else
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                                End If
                                                            Else
                                                                If (ave > xlAxisY.MaximumScale / 2) Then
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 310, 10, 10)
                                                                Else
                                                                    shp = xlChart.Shapes.AddTextbox(1, 500, 40, 10, 10)
                                                                End If
                                                            End If

                                                            With shp.TextFrame2
                                                                .AutoSize = 1
                                                                .WordWrap = 0
                                                            End With
                                                            Try
                                                                Dim text As String = ""
                                                                text = text & "試験開始日時：" & vbCr & "　　" & tmp(1) & vbCrLf
                                                                text = text & "最大： " & max.ToString + over & vbCrLf
                                                                text = text & "最小： " & min.ToString + over & vbCrLf
                                                                text = text & "平均： " & ave.ToString + over

                                                                shp.Fill.Visible = -1
                                                                With shp
                                                                    .TextFrame.Characters.Text = text
                                                                    .Line.Visible = -1
                                                                    .Line.ForeColor.RGB = RGB(175, 175, 175)
                                                                    .Fill.Visible = -1
                                                                    .Fill.ForeColor.RGB = RGB(255, 255, 255)
                                                                End With
                                                            Finally
                                                                Marshal.ReleaseComObject(shp)
                                                            End Try
                                                        Finally
                                                            Marshal.ReleaseComObject(xlAxisY)
                                                        End Try
                                                    Finally
                                                        Marshal.ReleaseComObject(xlAxisX)
                                                    End Try
                                                Finally
                                                    Marshal.ReleaseComObject(xlSeries)
                                                End Try
                                            Finally
                                                Marshal.ReleaseComObject(xlChart)
                                            End Try
                                        Finally
                                            Marshal.ReleaseComObject(xlCharts)
                                        End Try
                                    End If
                                End If
                                ' Excel is shown once the sheet and chart are complete, or on a
                                ' failure. The new workbook is left unsaved for the user.
                                xlApp.Visible = True
                            Finally
                                ' xlRange, the D3:L5 text-format range, is released after all the
                                ' sheet and chart work of either layout.
                                Marshal.ReleaseComObject(xlRange)
                            End Try
                        Finally
                            Marshal.ReleaseComObject(xlSheet)
                        End Try
                    Finally
                        ' Releasing the book reference does not close the book; it stays in the
                        ' Excel window shown above.
                        Marshal.ReleaseComObject(xlBook)
                    End Try
                Finally
                    Marshal.ReleaseComObject(xlBooks)
                End Try
            End If
        Catch
            ' A failure shows Excel as the end of the job does, so no hidden instance is left.
            xlApp.Visible = True
            ' The same exception is rethrown once Excel is visible, and the Finally below still
            ' runs.
            Throw
        Finally
            ' This Finally runs on both paths, so xlApp is released whether or not the chart was
            ' built.
            Marshal.ReleaseComObject(xlApp)
        End Try
    End Sub


End Class
