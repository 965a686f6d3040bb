Imports System.Web
Imports System.Web.Http
Imports NLog
Public Class WebApiApplication
    Inherits System.Web.HttpApplication
    ''' <summary>
    ''' GetCurrentClassLogger names the logger after this class, so NLog rules can target it.
    ''' </summary>
    Public Property _logger As Logger = LogManager.GetCurrentClassLogger()
    Protected Sub Application_Start()
        ' Routes are registered once at startup through WebApiConfig.Register.
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)

    End Sub

    Public Sub LoglException(exc As String)
        ' The values go into NLog's per-thread diagnostics context so layouts can print them, and
        ' they are cleared afterwards so they do not carry into later entries.
        MappedDiagnosticsContext.Set("UserId", "")
        MappedDiagnosticsContext.Set("exc", exc)
        _logger.[Error](exc, exc, Nothing)

        MappedDiagnosticsContext.Clear()
    End Sub

End Class
