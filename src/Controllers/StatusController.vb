Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http

Namespace Controllers
Public Class statusController
    Inherits System.Web.Http.ApiController

    ' GET: api/status
    Function GetValues() As IEnumerable(Of String)

        ' Constant reply for calls made without an id.
        Return New String() {"missing idnumber"}
    End Function

    '/////////////////////////////HENT STATUS PÅ ORDRE//////////////////////////
    ' GET: api/status/5
    Function GetValue(id As Integer, <FromBody()> ByVal value As String) As Object


        ' The UserName and Token headers feed the same TjekToken check used by the other
        ' endpoints.
        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim BradaDex As New DATservice
            ' The integer id from the route selects the order, and whatever string the status
            ' lookup produces is returned with 202 Accepted; no branch inspects it.
            Dim log = BradaDex.nordebexStatus(id)
            Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, log)

        End If

        ' Token failures answer 400 with the checker's message.
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)

    End Function

    ' POST: api/status
    Sub PostValue(<FromBody()> ByVal value As String)
    End Sub
    ' PUT: api/status/5
    Function PutValue(id As String, <FromBody()> ByVal value As nordebex.objects.Status.Class1) As Object

        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim BradaDex As New DATservice
            ' The id arrives as a string and CInt converts it: "12" gives 12, "12.5" rounds to 12
            ' under banker's rounding, and non-numeric text throws InvalidCastException before the
            ' service runs.
            Dim status = BradaDex.DATStatus(CInt(id), value)
            ' Only the exact text "OK" from DATStatus counts as success; any other text is sent
            ' with 400 as the error message.
            If status = "OK" Then
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, status)
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, status)
            End If


        End If

        ' Reached only on a failed token check.
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)
    End Function

    ' DELETE: api/status/5
    Sub DeleteValue(id As Integer)

    End Sub

End Class
End Namespace
