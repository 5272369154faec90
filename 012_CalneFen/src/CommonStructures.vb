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

    ' Log levels as LogItMsg takes them (a negative level is logged at every debug level).
    Public Enum ErrorStatus
        SERIOUS = 1
        FORCED_DEBUG = -3
    End Enum

    ' Indexes into the image list that ConnectionImage shows.
    Public Enum ConnectionStatus
        PRESTART = 0
        RUNNING = 1
    End Enum

End Module
