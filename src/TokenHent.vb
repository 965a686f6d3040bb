Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports mivoTo.nordebex.objects.Token

Public Class TokenHent

    ''' <summary>
    ''' Issues a new token only when the user name appears exactly once in DAT_Service_UserName and
    ''' the password matches; otherwise no replay is created and the function returns Nothing.
    ''' </summary>
    Function Tokennr(ByVal value As Class1) As replay
        Dim Username As String = value.Request.UserName
        Dim Password As String = value.Request.Password


        Using DBConn As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim SQLcmd As SqlCommand
            Dim SQLAdapt As SqlDataAdapter
            Dim datatab As New DataSet

            DBConn.Open()

            SQLcmd = New SqlCommand("SELECT * from  DAT_Service_UserName  where UserName=@Username ", DBConn)
            SQLcmd.Parameters.AddWithValue("UserName", Username)

            SQLAdapt = New SqlDataAdapter(SQLcmd)
            SQLAdapt.Fill(datatab, "DAT_service_ordre")

            ' Both zero rows and duplicate user names fail the Count = 1 test, so PasswordMatches
            ' only ever sees a single stored row.
            If datatab.Tables(0).Rows.Count = 1 AndAlso PasswordMatches(Password, datatab.Tables(0).Rows(0)("Password").ToString) Then
                '  Her skal der laves  nyt TOKEN 
                Tokennr = New replay
                Tokennr.Token = Guid.NewGuid().ToString()
                ' The expiry is midnight two days after today, so a token issued at any time on
                ' the 10th gets the 12th 00:00:00, which TjekToken later compares against.
                Tokennr.Expexpires = Format(DateAdd(DateInterval.Day, 2, Today()), "yyyy-MM-dd HH:mm:ss")
                ' The insert uses a second connection while the outer one is still open, and each
                ' call adds a row, so earlier tokens for the user stay in the table.
                Using DBConnUpdate1 As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

                    DBConnUpdate1.Open()
                    Dim cmd As New SqlCommand("Insert into  DAT_Service_Token (UserName, Token, Expexpires) VALUES (@UserName, @Token, @Expexpires) ", DBConnUpdate1)
                    cmd.Parameters.AddWithValue("UserName", Username)
                    cmd.Parameters.AddWithValue("Token", Tokennr.Token)
                    cmd.Parameters.AddWithValue("Expexpires", Tokennr.Expexpires)

                    cmd.ExecuteScalar()
                    DBConnUpdate1.Close()
                End Using
            End If
        End Using

        Return Tokennr
    End Function

    ' The Password column holds "salt:hash" in base64, the hash being PBKDF2 (HMAC-SHA256,
    ' 100000 rounds, 32 bytes) of the password with that salt.
    Private Function PasswordMatches(ByVal Password As String, ByVal Stored As String) As Boolean
        Dim parts = Stored.Split(":"c)
        ' A stored value without exactly one colon is rejected without parsing, while invalid
        ' base64 in either part throws from Convert.FromBase64String and is not caught in Tokennr.
        If parts.Length <> 2 Then Return False
        Using kdf As New System.Security.Cryptography.Rfc2898DeriveBytes(Password, Convert.FromBase64String(parts(0)), 100000, System.Security.Cryptography.HashAlgorithmName.SHA256)
            Dim actual = kdf.GetBytes(32), expected = Convert.FromBase64String(parts(1))
            ' diff starts non-zero when the lengths differ, and the loop ORs in every byte
            ' difference over the shorter length without stopping early, so the result is True
            ' only when the lengths and all bytes match.
            Dim diff = actual.Length Xor expected.Length
            For i = 0 To Math.Min(actual.Length, expected.Length) - 1
                diff = diff Or (actual(i) Xor expected(i))
            Next
            Return diff = 0
        End Using
    End Function

    ''' <summary>
    ''' Returns a status string: OK, Token Expires, Error Token for zero or several matching rows,
    ''' or the exception text if anything throws.
    ''' </summary>
    Public Function TjekToken(ByVal Username As String, ByVal Token As String) As String

        Try
            Using DBConn As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                Dim SQLcmd As SqlCommand
                Dim SQLAdapt As SqlDataAdapter
                Dim datatab As New DataSet

                DBConn.Open()
                SQLcmd = New SqlCommand("SELECT * from   DAT_Service_Token  where UserName=@Username and Token=@Token ", DBConn)
                SQLcmd.Parameters.AddWithValue("UserName", Username)
                SQLcmd.Parameters.AddWithValue("Token", Token)

                SQLAdapt = New SqlDataAdapter(SQLcmd)
                SQLAdapt.Fill(datatab, "DAT_Service_Token")

                If datatab.Tables(0).Rows.Count = 1 Then
                    ' TimeStp is today at midnight, so a token stored as the 12th 00:00 is still
                    ' OK on the 12th and reported expired from the 13th.
                    Dim TimeStp As Date = Format(DateAdd(DateInterval.Day, 0, Today()), "yyyy-MM-dd HH:mm:ss")
                    If datatab.Tables(0).Rows(0)("Expexpires") < TimeStp Then
                        Return "Token Expires"
                    End If

                    Return "OK"
                Else
                    Return "Error Token"
                End If


            End Using

        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function

End Class
