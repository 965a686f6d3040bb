Imports mivoTo.nordebex.objects.Token
Imports Newtonsoft.Json
Imports System
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web

Namespace nordebex.objects
Public Class Bookingsystem

    ''' <summary>
    ''' Counts bookings per date and time slot for one department between Fradato and Tildato, both
    ''' ends inclusive, and returns them as JSON ordered by date and then time.
    ''' </summary>
    Public Function Bookingslot(value As Booking.Request) As String
        Dim Fradato As Date = value.Fradato
        Dim Tildato As Date = value.tildato
        Dim Afdeling As Integer = value.Afdeling
        Dim result As New Booking.Class1

        Using db As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim slots As New DataSet
            db.Open()
            Dim command As New SqlCommand("SELECT dato, tid, COUNT(*) AS antal FROM Booking WHERE Afdeling = @Afdeling AND dato >= @Fradato AND dato <= @Tildato GROUP BY dato, tid ORDER BY dato, tid", db)
            command.Parameters.AddWithValue("Afdeling", Afdeling)
            command.Parameters.AddWithValue("Fradato", Fradato)
            command.Parameters.AddWithValue("Tildato", Tildato)
            Dim adapter As New SqlDataAdapter(command)
            adapter.Fill(slots, "Booking")
            For Each row In slots.Tables(0).Rows
                ' Each grouped row becomes one Respons, where antal is the number of Booking rows
                ' that share that dato and tid.
                result.Respons.Add(New Booking.Respons With {.dato = row("dato"), .tid = row("tid"), .antal = row("antal")})
            Next
        End Using
        ' An empty range still serialises to an object with an empty Respons list, because Class1
        ' creates the list itself.
        Return JsonConvert.SerializeObject(result)
    End Function

End Class
''' <summary>
''' Holds the input and output shapes that Bookingslot reads and serialises.
''' </summary>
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
