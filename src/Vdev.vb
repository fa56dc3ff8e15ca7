''' <summary>
''' Holds a vdev's disk list, which starts empty, with its name and health; Type reads "n/a" until a
''' caller sets it.
''' </summary>
Class VDev
    Public Property disks As New List(Of Disk)
    Public Property Name As String
    Public Property Health As String
    Public Property Type As String = "n/a"
End Class
