Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http

Namespace Controllers
Public Class OfferreplyController
    Inherits System.Web.Http.ApiController

    ' GET: api/Offerreply
    Function GetValues() As Object


        ' Uses the same header token check as the other controllers: any result other than "OK"
        ' from TjekToken is returned as a 400 body.
        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim n1Offerreply As New DATservice
            ' The offer replies come back as a list and are returned with 202 Accepted; nothing
            ' inspects whether the list is empty.
            Dim dt = n1Offerreply.nordebexOfferreply()
            Return Request.CreateResponse(Of List(Of nordebex.objects.Status.Offerreply))(HttpStatusCode.Accepted, dt)
        End If

        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)
    End Function

    ' GET: api/Offerreply/5
    Function GetValue(id As Integer) As String
        ' Constant reply; the id is ignored.
        Return "value"
    End Function

    ' POST: api/Offerreply

    Function PostValue(<FromBody()> ByVal value As nordebex.objects.Status.Offerreply) As Object


        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim BradaDex As New DATservice
            Dim id As String
            ' The service returns a string that is either a numeric id or an error text.
            id = BradaDex.DATOfferreply(value)
            ' IsNumeric decides the outcome: "57" gives 202 Accepted with the id as the body,
            ' while an error text or an empty string gives 400 with that text.
            If IsNumeric(id) Then
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, id)
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, id)
            End If

        End If


        ' Reached only when the token check fails, because both branches inside the If return.
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)

    End Function

    ' PUT: api/Offerreply/5
    Sub PutValue(id As Integer, <FromBody()> ByVal value As String)

    End Sub

    ' DELETE: api/Offerreply/5
    Sub DeleteValue(id As Integer)

    End Sub


End Class
End Namespace
