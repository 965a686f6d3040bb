Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http

Namespace Controllers
Public Class ordreController
    Inherits System.Web.Http.ApiController

    '//////////////////HENT LISTE AF ORDRER//////////////////////////////////////////////

    ' GET: api/ordre
    Function GetValues() As Object

        ' The UserName and Token headers feed the shared TjekToken check.
        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim n1order As New DATservice
            ' GetOrder's result is serialized to JSON here and wrapped in a one-element array.
            Dim dto = n1order.GetOrder()
            Dim log As String = Newtonsoft.Json.JsonConvert.SerializeObject(dto)
            ' Web API serializes the returned array again, so the client receives a JSON array
            ' holding one string that itself contains the orders' JSON, for example ["[{...}]"],
            ' with status 200.
            Return {log}
        End If

        ' Failed token checks answer 400 with the checker's message.
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)

    End Function

    ' GET: api/ordre/5
    Function GetValue(id As Integer, <FromBody()> ByVal value As String) As String

        ' Empty reply; the id and body are unused.
        Return ""

    End Function

    ' POST: api/ordre
    Function PostValue(<FromBody()> ByVal value As nordebex.objects.ordre.Class1) As Object

        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then
            Dim BradaDex As New DATservice
            Dim status As String
            ' PostOrdre returns a string that is either a numeric order number or an error text.
            status = BradaDex.PostOrdre(value)
            ' Numeric text such as "1043" gives 201 Created with that number as the body; any
            ' other text, including an empty string, gives 400.
            If IsNumeric(status) Then
                Return Request.CreateResponse(Of String)(HttpStatusCode.Created, status)
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, status)
            End If

        End If


        ' Reached only when TjekToken does not return "OK".
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)
    End Function

    ' PUT: api/ordre/5
    Sub PutValue(id As String, <FromBody()> ByVal value As String)


    End Sub

    ' DELETE: api/ordre/5
    Sub DeleteValue(id As Integer)

    End Sub


End Class
End Namespace
