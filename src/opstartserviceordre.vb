Imports System.Transactions

Public Class opstartserviceordre
    ''' <summary>
    ''' The argument is used as the connection string, and the method returns users with Niveau
    ''' above 0, ordered by initials, as a JSON array of row objects, or "[]" when none match.
    ''' </summary>
    Public Function teknikeropslag(ByVal database As String) As String
        Dim log As String = ""
        ' Using disposes the connection even if Open or Fill throws, and the exception then
        ' propagates to the caller.
        Using con As New SqlClient.SqlConnection(database)


            Dim Com As SqlClient.SqlCommand
            Dim dt As New DataTable
            con.Open()
            Com = New SqlClient.SqlCommand("SELECT [Initialer], [Navn] from Bruger  where Niveau > 0 order by Initialer asc", con)
            Dim da As New SqlClient.SqlDataAdapter(Com)
            da.Fill(dt)

            log = Newtonsoft.Json.JsonConvert.SerializeObject(dt)

            con.Close()
        End Using
        Return log
    End Function
End Class
