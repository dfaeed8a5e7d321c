' Stand-in for the browser control's interop types (SHDocVw), not their code: only the
' print-template teardown event WBHelper listens to. Here the control has no engine, so nothing
' raises it; on Windows the real interop assembly takes this one's place.
Imports System.Runtime.InteropServices

<Assembly: ImportedFromTypeLib("SHDocVw")>

''' <summary>
''' Raised when a printout's template is torn down, that is when the print job is done.
''' </summary>
Public Delegate Sub DWebBrowserEvents2_PrintTemplateTeardownEventHandler(ByVal pDisp As Object)

Public Interface DWebBrowserEvents2_Event
    Event PrintTemplateTeardown As DWebBrowserEvents2_PrintTemplateTeardownEventHandler
End Interface
