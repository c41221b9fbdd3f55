' Stand-in for the ribbon interfaces of Office's core interop assembly, which no registry here
' serves. Office hands the add-in an IRibbonUI and an IRibbonControl; the add-in calls no member
' of either.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
    End Interface

End Namespace
