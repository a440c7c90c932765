' Stand-in for Extensibility: IDTExtensibility2, through which Office loads and unloads a COM
' add-in. The real assembly is not to be had here.
Namespace Extensibility
    Public Enum ext_ConnectMode
        ext_cm_Startup
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As System.Array)
        Sub OnAddInsUpdate(ByRef custom As System.Array)
        Sub OnStartupComplete(ByRef custom As System.Array)
        Sub OnBeginShutdown(ByRef custom As System.Array)
    End Interface
End Namespace
