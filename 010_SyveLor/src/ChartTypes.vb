Namespace SyveLor
''' <summary>
''' How a pre-configured report is drawn: the number in clsUserReport.ChartType.
''' </summary>
Public Enum ChartTypes
    Line = 0
    Bar = 1
    BarVertical = 2
    Area = 3
    Pie = 4
    Points = 5
End Enum
End Namespace
