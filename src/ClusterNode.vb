''' <summary>
''' Holds one cluster member's identifying details, its status and reachability, and whether it is
''' the local node.
''' </summary>
Class ClusterNode
    Public Property Id As String
    Public Property Localnode As Boolean
    Public Property Status As String
    Public Property Reachable As Boolean
    Public Property Hostname As String

End Class
