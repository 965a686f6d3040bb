Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit

<Collection("service")>
Public Class FreightTests
    Private ReadOnly service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    ''' <summary>A booking as partners send it: every field a string, none left out.</summary>
    Private Shared Function Booking(carrier As String, postType As String, Optional omdeling As String = "False") As JObject
        Dim fields As New JObject
        For Each name In {"Modtager", "ModtagerStreet", "ModtagerZip", "ModtagerCity", "ModtagerLand", "ModtagerEmail", "ModtagerMobil", "Afsender", "AfsenderStreet", "AfsenderZip", "AfsenderCity", "AfsenderLand", "AfsenderEmail", "AfsenderMobil", "Services", "kundenr", "Tekniker", "akuttype"}
            fields(name) = ""
        Next
        fields("fragtfirma") = carrier : fields("erhverv") = postType : fields("omdeling") = omdeling
        fields("Modtager") = "Ann Hansen" : fields("ModtagerStreet") = "Vej 1" : fields("ModtagerZip") = "8000" : fields("ModtagerCity") = "Aarhus C"
        fields("Afsender") = "Shop Aarhus" : fields("AfsenderStreet") = "Gade 2" : fields("AfsenderZip") = "8000" : fields("AfsenderCity") = "Aarhus C"
        fields("Afdeling") = "1" : fields("ordrenr") = "42"
        Return fields
    End Function

    Private Function Book(request As JObject, Optional mime As String = Nothing) As JObject
        Dim headers = If(mime Is Nothing, Nothing, New Dictionary(Of String, String) From {{"Mime", mime}})
        Dim answer = service.Send(HttpMethod.Post, "api/Freight", request, headers:=headers)
        Assert.Equal(HttpStatusCode.Accepted, answer.StatusCode)
        Return JObject.Parse(service.Text(answer))
    End Function

    Private Shared Function Label(parcel As JToken) As String
        Return Encoding.GetEncoding(28591).GetString(Convert.FromBase64String(parcel("label").ToString()))
    End Function

    <Fact>
    Public Sub GlsBookingGivesTheConsignmentAndItsLabelAndStoresTheParcel()
        Dim parcel = Book(Booking("GLS", "Business"))
        Dim consignment = parcel("pnnr").ToString()
        Assert.Matches("^[0-9]+$", consignment)
        Assert.StartsWith("%PDF", Label(parcel))
        Assert.Contains("(Consignment " & consignment & ")", Label(parcel))
        Assert.Contains("(Vej 1)", Label(parcel))
        Assert.Equal({consignment, "Business", "True", "Ann Hansen"}, service.Rows("SELECT Postdk_nummer, Post_type, EDI, Sendt_til FROM PakkeNummer WHERE pakkenr = @p0", consignment).Single().Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub PostnordBookingNumbersFromTheCounterWithACheckDigit()
        Dim counter = CLng(service.Rows("SELECT SSCC FROM SSCC_nr").Single()(0))
        Dim digits = Right("000000000" & counter, 9)
        digits = digits.Substring(0, 1) & "5712239" & digits
        Dim sum = Enumerable.Range(0, 17).Sum(Function(i) CInt(digits.Substring(i, 1)) * If(i Mod 2 = 0, 3, 1))
        Dim parcel = Book(Booking("POSTNORD", "MyPack Collect"))
        Assert.Equal("00" & digits & ((10 - sum Mod 10) Mod 10), parcel("pnnr").ToString())
        Assert.StartsWith("%PDF", Label(parcel))
        Assert.Contains("(Z 19   Service )", Label(parcel))
        Assert.Contains("(Kolli-id \(00\) " & parcel("pnnr").ToString() & ")", Label(parcel))
        Assert.Equal(counter + 1, CLng(service.Rows("SELECT SSCC FROM SSCC_nr").Single()(0)))
        Dim png = Book(Booking("POSTNORD", "Privatpakke"), "png")
        Assert.Equal(New Byte() {137, 80, 78, 71}, Convert.FromBase64String(png("label").ToString()).Take(4))
        Dim together = Enumerable.Range(0, 8).Select(Function(i) Task.Run(Function() Book(Booking("POSTNORD", "Return Pick Up")))).ToArray()
        Assert.Equal(8, together.Select(Function(t) t.Result("pnnr").ToString()).Distinct().Count())
    End Sub

    <Fact>
    Public Sub MyPackCollectWithDeliveryIsStoredAndReprintedAsMyPackHome()
        Dim parcel = Book(Booking("POSTNORD", "MyPack Collect", "True"))
        Assert.Contains("(Z 17   Service 63)", Label(parcel))
        Assert.Equal("MyPack Home", service.Rows("SELECT Post_type FROM PakkeNummer WHERE pakkenr = @p0", parcel("pnnr").ToString()).Single()(0))
        Dim reprint = service.Send(HttpMethod.Get, "api/Freight/" & parcel("pnnr").ToString(), Nothing)
        Assert.Equal(HttpStatusCode.Accepted, reprint.StatusCode)
        Dim again = JObject.Parse(service.Text(reprint))
        Assert.Equal(parcel("pnnr"), again("pnnr"))
        Assert.Contains("(PostNord MyPack Home)", Label(again))
        Assert.Contains("(Z 17   Service 63)", Label(again))
        Assert.Contains("(Z 17   Service 63)", Label(Book(Booking("POSTNORD", "MyPack Home"))))
    End Sub

    <Fact>
    Public Sub ReturnPickUpGetsANumberAndNoLabel()
        Dim request = Booking("POSTNORD", "Return Pick Up")
        request.Remove("Tekniker") : request.Remove("Afdeling")
        Dim parcel = Book(request)
        Assert.Equal(20, parcel("pnnr").ToString().Length)
        Assert.Equal(JTokenType.Null, parcel("label").Type)
        Assert.Equal({"Return Pick Up", DBNull.Value, DBNull.Value}, service.Rows("SELECT Post_type, tek, Afding FROM PakkeNummer WHERE pakkenr = @p0", parcel("pnnr").ToString()).Single())
    End Sub
End Class
