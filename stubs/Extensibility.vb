' Stand-in for Office's Extensibility assembly (the add-in connection interface Excel calls),
' which no registry here serves. Only the members that the add-in and its host use.
Namespace Extensibility

    Public Enum ext_ConnectMode
        ext_cm_Startup
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown
        ext_dm_UserClosed
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As System.Array)
        Sub OnAddInsUpdate(ByRef custom As System.Array)
        Sub OnStartupComplete(ByRef custom As System.Array)
        Sub OnBeginShutdown(ByRef custom As System.Array)
    End Interface

End Namespace
