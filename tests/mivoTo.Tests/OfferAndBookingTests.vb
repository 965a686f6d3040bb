Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Xunit runs every class in the "service" collection one after another on a single shared
''' ServiceFixture, so these tests see the same database rows, including those written by the order
''' and sign-in tests.
''' </summary>
<Collection("service")>
Public Class OfferAndBookingTests
    Private ReadOnly service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    <Fact>
    Public Sub AnOfferReplyIsStoredWithAnIdAndListed()
        Dim reply = JObject.Parse("{""Offerreply"":""Accepted"",""Price"":""499"",""DateTime"":""2026-12-04T10:30:00"",""Comment"":""Go ahead""}")
        Dim answer = service.Send(HttpMethod.Post, "api/Offerreply", reply)
        Assert.Equal(HttpStatusCode.Accepted, answer.StatusCode)
        ' The POST answers the new row's id as a JSON value; parsing it and taking ToString
        ' accepts either a bare number or a quoted numeric string.
        Assert.True(IsNumeric(JToken.Parse(service.Text(answer)).ToString()))
        Dim listed = service.Send(HttpMethod.Get, "api/Offerreply", Nothing)
        Assert.Equal(HttpStatusCode.Accepted, listed.StatusCode)
        Dim replies = JArray.Parse(service.Text(listed))
        Assert.Contains(replies, Function(r) r("Offerreply").ToString() = "Accepted" AndAlso r("Price").ToString() = "499" AndAlso CDate(r("DateTime")) = New Date(2026, 12, 4, 10, 30, 0) AndAlso r("Comment").ToString() = "Go ahead")
    End Sub

    <Fact>
    Public Sub AnOfferReplyTheDatabaseRefusesAnswers400()
        ' The body has no Comment, so the insert runs without its @Comment parameter and the
        ' database's error text comes back in a 400 answer.
        Dim answer = service.Send(HttpMethod.Post, "api/Offerreply", JObject.Parse("{""Offerreply"":""Accepted"",""Price"":""499"",""DateTime"":""2026-12-04T10:30:00""}"))
        Assert.Equal(HttpStatusCode.BadRequest, answer.StatusCode)
        Assert.Contains("expects the parameter '@Comment'", service.Text(answer))
    End Sub

    <Fact>
    Public Sub BookingSlotsCountTheDepartmentsBookingsInTheRange()
        ' Nothing as the fourth argument sends the request without the UserName and Token headers.
        Dim answer = service.Send(HttpMethod.Post, "api/Booking", JObject.Parse("{""Fradato"":""2026-12-01"",""tildato"":""2026-12-15"",""Afdeling"":1}"), Nothing)
        ' The answer is a JSON string whose text is itself JSON, so JToken.Parse unwraps the
        ' string and JObject.Parse reads the object holding the Respons array.
        Dim slots = JObject.Parse(JToken.Parse(service.Text(answer)).ToString())("Respons")
        ' Each slot is reduced to date, time and count, so the check expects exactly these two
        ' slots for department 1 within the range, in this order.
        Assert.Equal({"2026-12-10 09:00 2", "2026-12-11 13:00 1"}, slots.Select(Function(s) CDate(s("dato")).ToString("yyyy-MM-dd") & " " & CDate(s("tid")).ToString("HH:mm") & " " & s("antal").ToString()))
    End Sub
End Class
