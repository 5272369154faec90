Public Module CommonStructures
    ''' <summary>Stores the startup configuration settings.</summary>
    Public Structure VICStartupInfo
        Public StartupPort As Integer
        Public StartupPortSSL As Integer
        Public HostsAllowed As String
        Public MinPort As String
        Public MaxPort As String
        Public MinPortSSL As String
        Public MaxPortSSL As String
    End Structure

End Module
''' <summary>
''' No access modifier makes this module Friend, so BundleGrp is visible only inside this assembly.
''' </summary>
Module TCPUDPmodule
    'External variables that can be used anywhere inside this DLL.
    Public BundleGrp As String
End Module
