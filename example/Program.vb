' An example host that does Excel's part in starting the add-in, and no more.
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32

Module Program

    Private Class HostRibbon
        Implements IRibbonUI
    End Class

    Sub Main()
        ' Excel's installer records its version where the add-in reads it.
        Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer").SetValue("", "Excel.Application.16")

        Dim excel As New Microsoft.Office.Interop.Excel.Application With {.Version = "16.0"}
        Dim addIn As New xCELLcolor.connect
        Dim custom As System.Array = New Object() {}

        addIn.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, "xCELLcolor.connect", custom)
        If CType(addIn, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook") IsNot Nothing Then
            addIn.FSStoolsInitialize(New HostRibbon)
        End If
        addIn.OnStartupComplete(custom)
        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
    End Sub

End Module
