Imports mivoTo.nordebex.objects.Token
Imports Newtonsoft.Json
Imports System
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web

Namespace nordebex.objects
Public Class Bookingsystem

    Public Function Bookingslot(value As Booking.Request) As String
        Dim Fradato As Date = value.Fradato
        Dim Tildato As Date = value.tildato
        Dim Afdeling As Integer = value.Afdeling

        Return ""
    End Function

End Class
Public Class Booking
    ' Her er klasser til Input og Ouput

    Public Class Request
        Public Property Fradato As Date
        Public Property tildato As Date
        Public Property Afdeling As Integer

    End Class

    Public Class Class1 ' Responsobjekt
        Public Property Respons As New List(Of Respons)
    End Class

    Public Class Respons
        Public Property dato As Date
        Public Property tid As Date
        Public Property antal As Integer
    End Class
End Class
End Namespace
