Imports System.IO
Imports System.Web
Imports Xunit

' Tests that set HttpContext.Current must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module WebRequest
    ''' <summary>Does the host's part: a request context holding the NinjaTools instance.</summary>
    Sub Begin()
        HttpContext.Current = New HttpContext(New System.Web.Hosting.SimpleWorkerRequest("/", Directory.GetCurrentDirectory(), "page", "", New StringWriter()))
        HttpContext.Current.Application("Application_NinjaToolsHelper") = New NinjaTools.NinjaComTools
    End Sub
End Module
