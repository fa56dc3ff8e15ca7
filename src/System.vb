''' <summary>
''' Holds identifying facts about one system, namely its name, version, serial number and boot
''' medium, as plain settable strings.
''' </summary>
Class System
    Public Property Systemname As String
    Public Property Version As String
    Public Property SN As String
    Public Property BootMedium As String

End Class
