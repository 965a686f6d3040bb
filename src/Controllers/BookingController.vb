Imports System.Net.Http
Imports System.Web.Http


Namespace Controllers
    Public Class BookingController
        Inherits System.Web.Http.ApiController

        ' GET: api/Booking
        Function GetValues(<FromBody()> ByVal value As nordebex.objects.Booking.Request) As String

            ' Returns an empty string whatever body arrives, so this route never reaches the
            ' booking system.
            Return ""
        End Function

        ' GET: api/Booking/5
        Function GetValue(id As Integer) As String
            ' Constant reply; the id is ignored.
            Return "value"
        End Function

        ' POST: api/Booking
        Function PostValue(<FromBody()> ByVal value As nordebex.objects.Booking.Request) As String

            ' A new booking system object is built for each request, and the body goes to
            ' Bookingslot unchanged without reading any headers; its string result becomes the
            ' response body.
            Dim Bookingsystem As New nordebex.objects.Bookingsystem
            Return Bookingsystem.Bookingslot(value)
        End Function


        ' PUT: api/Booking/5
        Sub PutValue(id As Integer, <FromBody()> ByVal value As String)


        End Sub

        ' DELETE: api/Booking/5
        Sub DeleteValue(id As Integer)

        End Sub
    End Class
End Namespace
