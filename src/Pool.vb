''' <summary>
''' Groups a pool's VDev list, which starts empty, with its name, health and size figures; used and
''' available sizes and UsedPercent are stored as given and never derived from one another here.
''' </summary>
Class Pool
    Public Property vDevs As New List(Of VDev)
    Public Property Name As String
    Public Property Health As String
    Public Property TotalSize As Long
    Public Property AvailableSize As Long
    Public Property UsedSize As Long
    Public Property UsedPercent As Double
End Class
