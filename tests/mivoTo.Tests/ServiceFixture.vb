Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Starts the stand-ins and the service with the README's start command, loads the tests' rows
''' into the service's database, and stops it all after the tests.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' start.sh has to bring the service up listening on this address; the trailing slash makes
    ''' relative paths such as "api/ordre" append to it.
    ''' </summary>
    Public Const BaseAddress As String = "http://127.0.0.1:8080/"
    Public ReadOnly Root As String
    Public ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(BaseAddress)}
    ''' <summary>
    ''' Holds the sign-in token, which stays Nothing until the first call to Token.
    ''' </summary>
    Private signedIn As String

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(Root, "start.sh"))
            ' TrimEnd drops the trailing slash of the base directory, so ".../bin/Debug/" becomes
            ' ".../bin/Debug" and GetDirectoryName gives ".../bin" instead of the same folder
            ' again.
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        End While
        ' A non-zero exit from start.sh throws here, so the fixture fails and every test in the
        ' collection fails with it.
        If Start("") <> 0 Then Throw New InvalidOperationException("start.sh failed")
        Using connection As New SqlClient.SqlConnection(ConnectionString("RSSQL"))
            connection.Open()
            ' testdata.sql is read from the test output folder, not from Root, and runs as a
            ' single command, so its statements must form one batch.
            Dim rows As New SqlClient.SqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "testdata.sql")), connection)
            rows.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Start(argument As String) As Integer
        ' The script path is quoted so spaces in Root survive, and WaitForExit makes Start block
        ' until the script has finished.
        Using script = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Root, "start.sh") & """ " & argument) With {.UseShellExecute = False})
            script.WaitForExit()
            Return script.ExitCode
        End Using
    End Function

    Public Function ConnectionString(name As String) As String
        Dim config = XDocument.Load(Path.Combine(Root, "src", "Web.config"))
        ' The connection string comes from the service's own Web.config, so the tests query the
        ' database the service uses; First throws if no entry has that name.
        Return config.Descendants("add").First(Function(a) CStr(a.Attribute("name")) = name).Attribute("connectionString").Value
    End Function

    ''' <summary>A token from sign-in with the start data's user, fetched once.</summary>
    Public Function Token() As String
        If signedIn Is Nothing Then
            Dim answer = Send(HttpMethod.Post, "api/Token", New JObject(New JProperty("Request", New JObject(New JProperty("UserName", "partner"), New JProperty("Password", "partner-secret")))), Nothing)
            signedIn = JObject.Parse(answer.Content.ReadAsStringAsync().Result)("Token").ToString()
        End If
        Return signedIn
    End Function

    ''' <summary>
    ''' useToken "*" sends the cached sign-in token, Nothing sends no auth headers at all, and any
    ''' other string is sent as the token with the user name "partner".
    ''' </summary>
    Public Function Send(method As HttpMethod, path As String, body As JToken, Optional useToken As String = "*", Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(method, path)
        If body IsNot Nothing Then request.Content = New StringContent(body.ToString(), Encoding.UTF8, "application/json")
        If useToken = "*" Then useToken = Token()
        If useToken IsNot Nothing Then
            request.Headers.Add("UserName", "partner")
            request.Headers.Add("Token", useToken)
        End If
        If headers IsNot Nothing Then
            For Each header In headers
                request.Headers.Add(header.Key, header.Value)
            Next
        End If
        ' Result blocks until the answer arrives, so every test makes its calls synchronously.
        Return Client.SendAsync(request).Result
    End Function

    ''' <summary>The rows a query of the service's database gives, its values bound as @p0, @p1 and on.</summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Dim found As New List(Of Object())
        Using connection As New SqlClient.SqlConnection(ConnectionString("RSSQL"))
            connection.Open()
            Dim command As New SqlClient.SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                ' Parameters are named p0, p1 and so on in argument order, which the SQL text
                ' refers to as @p0, @p1.
                command.Parameters.AddWithValue("p" & i, values(i))
            Next
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Each row gets an array sized to the column count, and GetValues fills it
                    ' with the raw values, database nulls included as DBNull.Value.
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    found.Add(row)
                End While
            End Using
        End Using
        Return found
    End Function

    Public Function Text(answer As HttpResponseMessage) As String
        Return answer.Content.ReadAsStringAsync().Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs start.sh with "stop" once, after every test in the collection has finished.
        Start("stop")
    End Sub
End Class

''' <summary>
''' Binds the collection name "service" used by the test classes to one ServiceFixture, which is
''' created before their first test and disposed after their last.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
