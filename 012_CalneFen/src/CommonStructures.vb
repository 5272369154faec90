Imports Microsoft.VisualBasic.FileIO

Public Module CommonStructures

    ''' <summary>
    ''' Port ranges are held as strings while the startup ports are integers.
    ''' </summary>
    Friend VICStartup As VICStartupInfo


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
