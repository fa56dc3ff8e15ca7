''' <summary>
''' Describes one named cluster resource with its status text, whether it is managed, and the node
''' id it is tied to.
''' </summary>
Class ClusterResource
    Public Property Name As String
    Public Property Managed As Boolean
    Public Property Status As String
    Public Property NodeId As String
End Class
