' Stand-in for the Excel interop types that src/excel.vb names: the real interop assembly is not
' served here. Only the members that the jobs call.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Chart types that the jobs set on a series.
    ''' </summary>
    Public Enum XlChartType
        xlLine = 4
    End Enum

    ''' <summary>
    ''' The value axis that a series is plotted on.
    ''' </summary>
    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    ''' <summary>
    ''' One series of a chart.
    ''' </summary>
    Public Interface Series
        Property XValues As Object
        Property ChartType As XlChartType
        Property AxisGroup As XlAxisGroup
        ReadOnly Property Format As Object
    End Interface

    ''' <summary>
    ''' One axis of a chart.
    ''' </summary>
    Public Interface Axis
        Property HasTitle As Boolean
        ReadOnly Property AxisTitle As Object
        ReadOnly Property Format As Object
        ReadOnly Property TickLabels As Object
        Property MaximumScale As Double
        Property MinimumScale As Double
        Property CrossesAt As Double
    End Interface
End Namespace
