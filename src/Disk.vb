''' <summary>
''' Plain property bag for one disk's identity, location, health and SMART test result; nothing is
''' computed or validated here, so callers must set each value.
''' </summary>
Class Disk
    Public Property Slot As String
    Public Property Origin As String
    Public Property Health As String
    Public Property Name As String
    Public Property SN As String
    Public Property Model As String
    Public Property Size As Long
    Public Property SmartTestPassed As Boolean
    Public Property Assignment As String
End Class
