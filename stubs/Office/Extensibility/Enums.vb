' Stand-in for the Extensibility interop assembly: the connect and disconnect modes.

Namespace Extensibility

    Public Enum ext_ConnectMode
        ext_cm_AfterStartup = 0
        ext_cm_Startup = 1
        ext_cm_External = 2
        ext_cm_CommandLine = 3
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
        ext_dm_UserClosed = 1
    End Enum

End Namespace
