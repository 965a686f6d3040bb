Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Xunit

<Collection("service")>
Public Class SignInTests
    Private ReadOnly service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    Private Function SignIn(password As String) As HttpResponseMessage
        ' The password is spliced into the JSON text unescaped, and the request is sent without
        ' token headers.
        Return service.Send(HttpMethod.Post, "api/Token", JObject.Parse("{""Request"":{""UserName"":""partner"",""Password"":""" & password & """}}"), Nothing)
    End Function

    <Fact>
    Public Sub SignInGivesATokenThatAGuardedEndpointAccepts()
        Dim answer = SignIn("partner-secret")
        Assert.Equal(HttpStatusCode.Accepted, answer.StatusCode)
        Dim reply = JObject.Parse(service.Text(answer))
        ' Expexpires is the property name as the service sends it; CDate equality with
        ' Today.AddDays(2) also requires its time to be midnight.
        Assert.Equal(Today.AddDays(2), CDate(reply("Expexpires")))
        ' The stored password must not contain the plain text that was sent.
        Assert.DoesNotContain("partner-secret", service.Rows("SELECT Password FROM DAT_Service_UserName WHERE UserName = @p0", "partner").Single()(0).ToString())
        ' The new token is passed explicitly instead of the cached one, and an unknown order then
        ' answers 202 with "{}", proving the token was accepted.
        Dim status = service.Send(HttpMethod.Get, "api/status/999", Nothing, reply("Token").ToString())
        Assert.Equal(HttpStatusCode.Accepted, status.StatusCode)
        Assert.Equal("""{}""", service.Text(status))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        Dim answer = SignIn("wrong")
        Assert.Equal(HttpStatusCode.BadRequest, answer.StatusCode)
        Assert.Equal("""Username or Password wrong""", service.Text(answer))
    End Sub

    ' Without the headers the check's query fails as on SQL Server, and its error is the answer.
    <Theory>
    <InlineData("api/status/1", Nothing, "expects the parameter '@UserName', which was not supplied.")>
    <InlineData("api/ordre", "unknown-token", "Error Token")>
    <InlineData("api/status/1", "expired-token", "Token Expires")>
    Public Sub AGuardedEndpointRefusesAMissingUnknownOrExpiredToken(path As String, token As String, refusal As String)
        Dim answer = service.Send(HttpMethod.Get, path, Nothing, token)
        Assert.Equal(HttpStatusCode.BadRequest, answer.StatusCode)
        ' Without a token the answer starts with the SqlException type name and the refusal may
        ' appear anywhere in it; with a token the refusal must open the JSON string.
        Assert.StartsWith("""" & If(token Is Nothing, "System.Data.SqlClient.SqlException", refusal), service.Text(answer))
        Assert.Contains(refusal, service.Text(answer))
    End Sub

    <Theory>
    <InlineData("api/status")>
    <InlineData("api/Freight")>
    Public Sub AMissingIdIsNamed(path As String)
        ' Without an id, both routes answer a one-element array naming the missing id, even though
        ' no token headers are sent.
        Assert.Equal("[""missing idnumber""]", service.Text(service.Send(HttpMethod.Get, path, Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub TechnicianLookupGivesTheActiveTechniciansInOrder()
        ' Calls the service class directly rather than over HTTP; comparing compact JSON text
        ' means both the order of the technicians and the field names must match.
        Dim technicians = JArray.Parse(New opstartserviceordre().teknikeropslag(service.ConnectionString("RSSQL")))
        Assert.Equal("[{""Initialer"":""AB"",""Navn"":""Anders Berg""},{""Initialer"":""KL"",""Navn"":""Karen Larsen""}]", technicians.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    <Fact>
    Public Sub LoglExceptionWritesAnErrorEntry()
        ' A new Guid makes the text unique, so an entry left by an earlier run cannot satisfy the
        ' check.
        Dim text = "order 42 failed " & Guid.NewGuid().ToString()
        Call New WebApiApplication().LoglException(text)
        Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "logs", "error.log")
        ' FileShare.ReadWrite lets the test read the log while the logger may still hold it open
        ' for writing.
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Contains("ERROR mivoTo.WebApiApplication " & text, reader.ReadToEnd())
        End Using
    End Sub
End Class
