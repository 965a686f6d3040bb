Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http
Namespace Controllers
Public Class FreightController
    Inherits System.Web.Http.ApiController


    ' GET: api/Freight
    Function GetValues() As IEnumerable(Of String)

        Return New String() {"missing idnumber"}
    End Function

    ' GET: api/Freight/5
    Function GetValue(id As String) As Object
        ' Credentials come from the UserName and Token headers and the output format from Mime; an
        ' absent header reads as Nothing.
        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim PrintMime As String = HttpContext.Current.Request.Headers("Mime")

        Dim AC As New TokenHent
        Dim Accept As String
        ' TjekToken returns "OK" on success, or otherwise a message that is sent back as the 400
        ' body below.
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then

            Dim Print As New nordebex.objects.FragtClass.PN
            Dim Fragt As New Freight
            ' Only a Mime header equal to "png" selects a PNG image; any other value, including a
            ' missing header, falls through to PDF.
            If PrintMime = "png" Then
                Print = Fragt.Postnordreprint(id, Stimulsoft.Report.StiExportFormat.ImagePng)
            Else
                Print = Fragt.Postnordreprint(id, Stimulsoft.Report.StiExportFormat.Pdf)
            End If

            ' Success answers 202 Accepted with the object from the print routine, serialized by
            ' Web API.
            Return Request.CreateResponse(Of nordebex.objects.FragtClass.PN)(HttpStatusCode.Accepted, Print)
        End If

        ' Failed token checks arrive here, with the checker's message as the body.
        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)
    End Function

    ' POST: api/Freight
    Function PostValue(<FromBody()> ByVal value As nordebex.objects.FragtClass.Request) As Object
        Dim UserName As String = HttpContext.Current.Request.Headers("UserName")
        Dim Token As String = HttpContext.Current.Request.Headers("Token")
        Dim PrintMime As String = HttpContext.Current.Request.Headers("Mime")
        Dim AC As New TokenHent
        Dim Accept As String
        Accept = AC.TjekToken(UserName, Token)

        If Accept = "OK" Then

            Dim Fragt As New Freight
            Dim Print As New nordebex.objects.FragtClass.PN
            ' Because of the null-conditional, a missing body gives Nothing, which equals neither
            ' carrier literal, so it ends in the 'unknown fragtfirma' 400 instead of throwing.
            If value?.fragtfirma = "GLS" Then
                Print = Fragt.GLS(value)
            ElseIf value?.fragtfirma = "POSTNORD" Then
                ' The Mime header only affects the second carrier branch; the first takes no
                ' export format.
                If PrintMime = "png" Then
                    Print = Fragt.Postnord(value, Stimulsoft.Report.StiExportFormat.ImagePng)
                Else
                    Print = Fragt.Postnord(value, Stimulsoft.Report.StiExportFormat.Pdf)
                End If
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, "unknown fragtfirma")
            End If

            Return Request.CreateResponse(Of nordebex.objects.FragtClass.PN)(HttpStatusCode.Accepted, Print)
        End If

        Return Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, Accept)
    End Function

    ' PUT: api/Freight/5
    Function PutValue(id As String, <FromBody()> ByVal value As nordebex.objects.Status.Class1) As Object

        ' Returns an empty string; neither the id nor the body is used.
        Return ""

    End Function

    ' DELETE: api/Freight/5
    Sub DeleteValue(id As Integer)

    End Sub
End Class
End Namespace
