Imports System.Collections.ObjectModel
Imports excelExport

''' <summary>
''' One test row as the calling program's data row has it, with the members that
''' Excel_Kaiseki reads. 初圧ⅲ is spelled with the small numeral, which Visual Basic takes
''' for the same name as 初圧Ⅲ: Mono's late binder finds no member spelled with the capital one.
''' </summary>
Public Class TestRow
    Public Property 試験種別 As String = "圧力"
    Public Property データバージョン As Integer = 3
    Public Property 試験時間 As String = "10分"
    Public Property 測定周期 As String = "1m"
    Public Property 開始日時 As Date = #2024-04-01 09:00:00#
    Public Property 機器判定 As String = "合格"
    Public Property 担当者 As String = "山田"
    Public Property 棟場所 As String = "A棟"
    Public Property 室系統 As String = "1系統"
    Public Property 配管用途 As String = "給水"
    Public Property データ As Decimal() = {0.75D, 0.749D, 0.749D, 0.748D, 0.748D, 0.747D, 0.747D, 0.747D, 0.746D, 0.746D}
    Public Property 終圧 As Decimal = 0.746D
    Public Property 水位変化 As Decimal = 0D
    Public Property 総データ数 As Integer = 10
    Public Property 温度表示 As Boolean = True
    Public Property 初圧ⅲ As Decimal = 0.75D
    Public Property 初温度 As Decimal = 12.5D
    Public Property 温度データ As Decimal() = {12.5D, 12.6D, 12.6D, 12.7D, 12.8D, 12.8D, 12.9D, 13D, 13D, 13.1D}
End Class

''' <summary>
''' Starts one job of the library on a few rows of sample data: keitou FILE, haikan FILE (FILE
''' ending in .xls or .xlsx) or kaiseki.
''' </summary>
Public Module Program
    ''' <summary>
    ''' A list of rows: the headings first, then one row per test: its number (column 1), its start
    ''' time (column 2) 15 minutes after the last and its end pressure (column 9) 0.001 lower.
    ''' </summary>
    Function Report(count As Integer) As ObservableCollection(Of String())
        Dim rows As New ObservableCollection(Of String())
        rows.Add({"No.", "試験番号", "開始日時", "棟", "室・系統", "配管用途", "試験時間", "結果", "初圧", "終圧"})
        For i As Integer = 1 To count
            rows.Add({i.ToString, "T-" & i.ToString("000"), #2024-04-01 09:00#.AddMinutes(15 * i).ToString("yyyy/MM/dd HH:mm"), "A棟", i.ToString & "系統", "給水", "10分", "合格", "0.75", (0.75 - i / 1000).ToString("0.000")})
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Calls the job that the first argument names; keitou and haikan write the file named second.
    ''' </summary>
    Sub Main(args As String())
        Dim koji As New ObservableCollection(Of String()) From {New String() {"工事名", "サンプル工事"}, New String() {"施工者", "サンプル設備"}}
        Select Case args(0)
            Case "keitou"
                Call New excel().Excel_keitou(koji, Report(5), args(1))
            Case "haikan"
                Call New excel().Excel_haikan(koji, Report(5), Report(3), args(1))
            Case "kaiseki"
                Call New excel().Excel_Kaiseki(New TestRow, 1D, 0D)
        End Select
    End Sub
End Module
