' Stand-in for the Extensibility interop assembly: IDTExtensibility2, as the add-in implements it.

Namespace Extensibility

    Public Interface IDTExtensibility2

        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
        Sub OnConnection(Application As Object, ConnectMode As Global.Extensibility.ext_ConnectMode, AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(RemoveMode As Global.Extensibility.ext_DisconnectMode, ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)

    End Interface

End Namespace
