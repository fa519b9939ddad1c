' Stand-in for Excel's chart sheets, series, axes and text boxes, which no workbook file here needs
' to keep: each object keeps what a job sets on it and prints it when Excel is shown.
Imports System.Dynamic
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' What a job sets on an Excel object, kept as set. A member that is read before it is set is
    ''' a nested set of its own, so that Format.Line.ForeColor.RGB can be set in one go.
    ''' </summary>
    Public Class Settings
        Inherits DynamicObject

        Private ReadOnly values As New Dictionary(Of String, Object)

        Friend Property Item(name As String) As Object
            Get
                Return If(values.ContainsKey(name), values(name), Nothing)
            End Get
            Set(value As Object)
                values(name) = value
            End Set
        End Property

        ''' <summary>
        ''' Reads a member that the class does not declare.
        ''' </summary>
        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            If Item(binder.Name) Is Nothing Then
                Item(binder.Name) = New Settings
            End If
            result = Item(binder.Name)
            Return True
        End Function

        ''' <summary>
        ''' Sets a member that the class does not declare.
        ''' </summary>
        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            Item(binder.Name) = value
            Return True
        End Function

        ''' <summary>
        ''' One "name = value" line per setting, the declared properties first, nested sets as
        ''' "name.inner = value".
        ''' </summary>
        Friend Function Lines(prefix As String) As List(Of String)
            Dim all As New List(Of KeyValuePair(Of String, Object))
            For Each p As PropertyInfo In [GetType]().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                all.Add(New KeyValuePair(Of String, Object)(p.Name, p.GetValue(Me)))
            Next
            all.AddRange(values)
            Dim result As New List(Of String)
            For Each setting As KeyValuePair(Of String, Object) In all
                Dim nested As Settings = TryCast(setting.Value, Settings)
                If nested IsNot Nothing Then
                    result.AddRange(nested.Lines(prefix & setting.Key & "."))
                ElseIf TypeOf setting.Value Is IConvertible Then
                    result.Add(prefix & setting.Key & " = " & Text(setting.Value))
                End If
            Next
            Return result
        End Function

        Friend Sub WriteTo(out As TextWriter, label As String)
            For Each line As String In Lines("")
                out.WriteLine("  " & label & line)
            Next
        End Sub

        ''' <summary>
        ''' A value as one line of text, numbers in invariant form.
        ''' </summary>
        Friend Shared Function Text(value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture).Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function
    End Class

    ''' <summary>
    ''' The chart sheets of a workbook.
    ''' </summary>
    Public Class Charts
        Friend ReadOnly Items As New List(Of Chart)

        ''' <summary>
        ''' Adds an empty chart sheet.
        ''' </summary>
        Public Function Add() As Chart
            Items.Add(New Chart)
            Return Items(Items.Count - 1)
        End Function
    End Class

    ''' <summary>
    ''' A chart sheet: its series, axes and text boxes, and what is set on it.
    ''' </summary>
    Public Class Chart
        Inherits Settings

        Private ReadOnly seriesList As New List(Of ChartSeries)
        Private ReadOnly axisList As New SortedDictionary(Of String, ChartAxis)

        ''' <summary>
        ''' Makes one series of each column of Source, as PlotBy 2 asks.
        ''' </summary>
        Public Sub SetSourceData(Source As Range, PlotBy As Integer)
            seriesList.Clear()
            For column As Integer = Source.Left To Source.Right
                Dim part As New Range(Source.Sheet, Source.Top, column, Source.Bottom, column)
                seriesList.Add(New ChartSeries(Source.Sheet.Name & "!" & part.Address))
            Next
        End Sub

        ''' <summary>
        ''' The series at a 1-based index.
        ''' </summary>
        Public Function SeriesCollection(Index As Integer) As ChartSeries
            Return seriesList(Index - 1)
        End Function

        ''' <summary>
        ''' The axis of a type (1 category, 2 value) on a group (1 primary, 2 secondary).
        ''' </summary>
        Public Function Axes(Type As Integer, Optional AxisGroup As Integer = 1) As ChartAxis
            Dim key As String = "(" & Type.ToString & ", " & AxisGroup.ToString & ")"
            If Not axisList.ContainsKey(key) Then
                axisList(key) = New ChartAxis
            End If
            Return axisList(key)
        End Function

        ''' <summary>
        ''' The text boxes on the chart.
        ''' </summary>
        Public ReadOnly Property Shapes As New Shapes

        Friend Sub Print(out As TextWriter)
            out.WriteLine("Chart")
            WriteTo(out, "")
            For i As Integer = 0 To seriesList.Count - 1
                seriesList(i).WriteTo(out, "Series " & (i + 1).ToString & " ")
            Next
            For Each axis As KeyValuePair(Of String, ChartAxis) In axisList
                axis.Value.WriteTo(out, "Axis " & axis.Key & " ")
            Next
            For i As Integer = 0 To Shapes.Items.Count - 1
                Shapes.Items(i).WriteTo(out, "Textbox " & (i + 1).ToString & " ")
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One series of a chart, its values a column of a sheet.
    ''' </summary>
    Public Class ChartSeries
        Inherits Settings
        Implements Series

        Friend Sub New(values As String)
            Item("Values") = values
        End Sub

        ''' <summary>
        ''' The category labels, as set.
        ''' </summary>
        Public Property XValues As Object Implements Series.XValues

        ''' <summary>
        ''' The series' own chart type.
        ''' </summary>
        Public Property ChartType As XlChartType Implements Series.ChartType

        ''' <summary>
        ''' The value axis that the series is plotted on.
        ''' </summary>
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary Implements Series.AxisGroup

        ''' <summary>
        ''' The line and fill of the series.
        ''' </summary>
        Public ReadOnly Property Format As Object = New Settings Implements Series.Format
    End Class

    ''' <summary>
    ''' One axis of a chart.
    ''' </summary>
    Public Class ChartAxis
        Inherits Settings
        Implements Axis

        ''' <summary>
        ''' Whether the axis shows its title.
        ''' </summary>
        Public Property HasTitle As Boolean Implements Axis.HasTitle

        ''' <summary>
        ''' The axis title.
        ''' </summary>
        Public ReadOnly Property AxisTitle As Object = New Settings Implements Axis.AxisTitle

        ''' <summary>
        ''' The line of the axis.
        ''' </summary>
        Public ReadOnly Property Format As Object = New Settings Implements Axis.Format

        ''' <summary>
        ''' The tick labels.
        ''' </summary>
        Public ReadOnly Property TickLabels As Object = New Settings Implements Axis.TickLabels

        ''' <summary>
        ''' The top of a value axis.
        ''' </summary>
        Public Property MaximumScale As Double Implements Axis.MaximumScale

        ''' <summary>
        ''' The bottom of a value axis.
        ''' </summary>
        Public Property MinimumScale As Double Implements Axis.MinimumScale

        ''' <summary>
        ''' Where the other axis crosses this one.
        ''' </summary>
        Public Property CrossesAt As Double Implements Axis.CrossesAt
    End Class

    ''' <summary>
    ''' The text boxes of a chart.
    ''' </summary>
    Public Class Shapes
        Friend ReadOnly Items As New List(Of Settings)

        ''' <summary>
        ''' Adds a text box at a position and size; its text, frame, fill and line are kept as set.
        ''' </summary>
        Public Function AddTextbox(Orientation As Integer, Left As Single, Top As Single, Width As Single, Height As Single) As Object
            Dim box As New Settings
            box.Item("Position") = String.Join(", ", Orientation, Left, Top, Width, Height)
            Items.Add(box)
            Return box
        End Function
    End Class
End Namespace
