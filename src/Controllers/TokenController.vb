Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http
Namespace Controllers
Public Class TokenController
    Inherits System.Web.Http.ApiController

    ' GET: api/Token
    Function GetValues(<FromBody()> ByVal value As nordebex.objects.Token.Request) As String

        ' Returns an empty string; the body is not read.
        Return ""
    End Function

    ' GET: api/Token/5
    Function GetValue(id As Integer) As String
        ' Constant reply; the id is ignored.
        Return "value"
    End Function

    ' POST: api/Token
    Function PostValue(<FromBody()> ByVal value As nordebex.objects.Token.Class1) As Object

        Dim Token As New TokenHent
        ' Tokennr checks the submitted credentials itself, and unlike the other endpoints no
        ' UserName or Token headers are read here.
        Dim log As nordebex.objects.Token.replay = Token.Tokennr(value)
        ' A Nothing result is the only failure signal and is reported with 400; any returned
        ' object is sent back with 202 Accepted.
        If log Is Nothing Then
            Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, "Username or Password wrong")
        End If

        Return Request.CreateResponse(Of nordebex.objects.Token.replay)(HttpStatusCode.Accepted, log)
    End Function

    ' PUT: api/Token/5
    Sub PutValue(id As Integer, <FromBody()> ByVal value As String)


    End Sub

    ' DELETE: api/Token/5
    Sub DeleteValue(id As Integer)

    End Sub
End Class
End Namespace
