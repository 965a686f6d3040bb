Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Xunit

<Collection("service")>
Public Class OrderTests
    Private ReadOnly service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    ''' <summary>
    ''' The GET answers a JSON array whose first element is a string holding the orders array, so
    ''' that element is parsed a second time.
    ''' </summary>
    Private Function Orders() As JArray
        Dim answer = service.Send(HttpMethod.Get, "api/ordre", Nothing)
        Return JArray.Parse(JArray.Parse(service.Text(answer))(0).ToString())
    End Function

    <Fact>
    Public Sub CollectGivesTheNewOrdersOnce()
        Dim found = Orders()
        ' The loaded test rows hold exactly two new orders, and they come back in the order
        ' checked below.
        Assert.Equal(2, found.Count)
        Dim extern = found(0)
        Assert.Equal("nordebex", extern("HeaderInfo")("ProjectName").ToString())
        Assert.Equal("1001", extern("OrderInfo")("CustomerOrderNumber").ToString())
        ' Two stored lines of defect text come back as one string joined by CRLF.
        Assert.Equal("Screen cracked" & vbCrLf & "Customer says dropped it", extern("OrderInfo")("DefectDescription").ToString())
        Assert.Equal({"Charger", "Case"}, extern("ProdInfo")("Accessories").Select(Function(a) a("Type").ToString()))
        Assert.Equal("Lager Vest", extern("ShiptoInfo")("Name").ToString())
        Assert.Equal("Lagervej 9", extern("ShiptoInfo")("Address").ToString())
        ' A JSON boolean true renders as "True" through JToken.ToString, so the warranty is
        ' compared as text.
        Assert.Equal("True", extern("OwnerInfo")("Warranty").ToString())
        Assert.Equal("POL-9", extern("Insurance")("InsuranceNr").ToString())
        Dim packed = found(1)
        Assert.Equal("lorvaNo", packed("HeaderInfo")("ProjectName").ToString())
        Assert.Equal("BO-77", packed("OrderInfo")("CustomerOrderNumber").ToString())
        Assert.Equal("No power at all", packed("OrderInfo")("DefectDescription").ToString())
        Assert.Equal({"Samsung", "SM-1", "Galaxy"}, {"Manufacturer", "ModelCode", "ObjectName"}.Select(Function(f) packed("ProdInfo")(f).ToString()))
        Assert.Equal("Mobilbutikken Vejle", packed("ShopInfo")("Name").ToString())
        Assert.Equal("LN-77", packed("ShopInfo")("OrderNo").ToString())
        Assert.Equal("Willis", packed("Insurance")("Name").ToString())
        ' A second collection gives an empty list, so each order is handed out only once; this
        ' test needs to be the first in the collection to call the GET.
        Assert.Empty(Orders())
    End Sub

    ''' <summary>
    ''' Builds a complete create request in which only the customer order number varies, so each
    ''' test can use a number that no other test posts.
    ''' </summary>
    Private Function NewOrder(customerOrderNumber As String) As JObject
        ' The number is spliced into the JSON text unescaped, so it must not contain quotes;
        ' Warranty "Y" and the empty insurance fields are what the stored row below reflects.
        Return JObject.Parse("{""Request"":{""HeaderInfo"":{""DebitorNumber"":""D1"",""ProjectName"":""P""},""OrderInfo"":{""CustomerOrderNumber"":""" & customerOrderNumber & """,""OrderDate"":""2026-12-01"",""POP"":""2026-01-02"",""DefectDescription"":""Screen"",""DefectCode"":""1""}," &
            """ProdInfo"":{""ModelCode"":""M"",""ObjectName"":""Phone"",""Manufacturer"":""X"",""ImeiNumber"":""1"",""SerialNumber"":""2"",""LockCode"":""0000"",""Accessories"":[{""Type"":""Charger""},{""Type"":""Case""}]}," &
            """Insurance"":{""InsuranceNr"":"""",""Name"":"""",""EmailAddress"":"""",""PreApprovedAmount"":"""",""Deductible"":""""}," &
            """OwnerInfo"":{""Name"":""Ann"",""Address"":""Vej 1"",""PostalCode"":""8000"",""City"":""Aarhus"",""TelephoneNr"":""1"",""EmailAddress"":""a@b.example"",""Warranty"":""Y"",""DeliveryMethod"":""1"",""CustomerID"":""""}," &
            """ShopInfo"":{""OrderNo"":""S1"",""Name"":""Shop"",""Address"":""Gade 2"",""PostalCode"":""8000"",""City"":""Aarhus"",""TelephoneNr"":""2"",""EmailAddress"":""s@b.example""}," &
            """ShipToInfo"":{""OrderNo"":"""",""Name"":""Lager"",""Address"":""Vej 9"",""PostalCode"":""7100"",""City"":""Vejle"",""TelephoneNr"":""3"",""EmailAddress"":""l@b.example""},""GeneralInfo"":""""}}")
    End Function

    <Fact>
    Public Sub CreateGivesTheNewIdOnceForACustomerOrderNumber()
        Dim answer = service.Send(HttpMethod.Post, "api/ordre", NewOrder("7001"))
        Assert.Equal(HttpStatusCode.Created, answer.StatusCode)
        ' A successful create answers the new id as a bare JSON number, which CInt reads directly.
        Dim id = CInt(JToken.Parse(service.Text(answer)))
        ' The row shows how the request is mapped: the accessory types are joined with "-" into
        ' "Charger-Case", the sale date is taken from POP rather than OrderDate, and Warranty "Y"
        ' is stored as True.
        Dim stored = service.Rows("SELECT Kundeordrenr, Tilbehor, SalgsDato, Garanti, Returslutkunde FROM tbl_oss_upload_ftp WHERE id = @p0", id).Single()
        Assert.Equal({"7001", "Charger-Case", New Date(2026, 1, 2), True, True}, stored)
        ' A second post with the same customer order number is refused with 400 and the JSON
        ' string "is created", even though every other field is the same.
        Dim again = service.Send(HttpMethod.Post, "api/ordre", NewOrder("7001"))
        Assert.Equal(HttpStatusCode.BadRequest, again.StatusCode)
        Assert.Equal("""is created""", service.Text(again))
    End Sub

    <Fact>
    Public Sub CreateAnswersAMissingFieldWithTheDatabaseError()
        Dim order = NewOrder("7002")
        ' Setting the property to a JSON null leaves one of the insert's parameters unsupplied,
        ' and the SQL error text, prefixed with "Error", is returned as a JSON string.
        order("Request")("ShopInfo")("Name") = Nothing
        Dim answer = service.Send(HttpMethod.Post, "api/ordre", order)
        Assert.Equal(HttpStatusCode.BadRequest, answer.StatusCode)
        Assert.StartsWith("""Error The parameterized query", service.Text(answer))
    End Sub

    <Fact>
    Public Sub StatusGivesStatusesNewestOfferImagesAndParts()
        ' Order 5001 is in the loaded test rows; the answer is a JSON string holding the status
        ' object, hence the double parse.
        Dim status = JObject.Parse(JToken.Parse(service.Text(service.Send(HttpMethod.Get, "api/status/5001", Nothing))).ToString())
        Assert.Equal({"20", "40"}, status("Status").Select(Function(s) s("StatusNo").ToString()))
        Assert.Equal("5001", status("Status")(0)("YourOrderNo").ToString())
        Assert.Equal("Replaced display", status("Statusinfo")("WorkDescription").ToString())
        Assert.Equal("New display", status("Offer")("OfferDescription").ToString())
        ' Commas are replaced before comparing, so the check holds whichever decimal separator the
        ' service's culture writes.
        Assert.Equal("749.5", status("Offer")("Price").ToString().Replace(",", "."))
        Assert.Equal({"https://images.example/front.jpg", "https://images.example/back.jpg"}, status("Offer")("ImageLink").Select(Function(l) l.ToString()))
        Assert.Equal("DSP-1", status("UsedParts")(0)("partNo").ToString())
        Assert.Equal("True", status("UsedParts")(0)("Warranty").ToString())
    End Sub

    <Fact>
    Public Sub StatusLeavesTheOfferOutBeforeStatus10AndAnswersAnUnknownOrderWithNothing()
        ' Order 5002 has a single status below 10, so the Offer object is still present but its
        ' fields are null.
        Dim status = JObject.Parse(JToken.Parse(service.Text(service.Send(HttpMethod.Get, "api/status/5002", Nothing))).ToString())
        Assert.Single(status("Status"))
        Assert.Equal(JTokenType.Null, status("Offer")("OfferDescription").Type)
        ' An unknown order gives the JSON string "{}" rather than an error status.
        Assert.Equal("""{}""", service.Text(service.Send(HttpMethod.Get, "api/status/9999", Nothing)))
    End Sub

    <Fact>
    Public Sub ReportStatusStoresStatusPartsAndEvents()
        Dim report = JObject.Parse("{""Request"":{""Status"":[{""StatusNo"":""50"",""StatusDate"":""2026-12-03 10:00:00"",""StatusDescription"":""Repaired"",""YourOrderNo"":""A1""}]," &
            """Statusinfo"":{""WorkDescCode"":""W1"",""WorkDescription"":""Display"",""ParcelNo"":""P1"",""OrderResult"":""OK"",""NewIMEI"":""""}," &
            """Offer"":{""Price"":""0"",""PayBy"":"""",""OfferDescription"":"""",""ImageLink"":[""a"",""b""]}," &
            """UsedParts"":[{""partNo"":""DSP-1"",""partDescription"":""Display"",""partQty"":""1"",""Warranty"":""Y""}]}}")
        ' Order 1001 is in the loaded rows; the status number, parts and description in the report
        ' are what the joined query below checks.
        Dim answer = service.Send(HttpMethod.Put, "api/status/1001", report)
        Assert.Equal(HttpStatusCode.Accepted, answer.StatusCode)
        Assert.Equal("""OK""", service.Text(answer))
        ' Single also proves the joins give exactly one row, so the status, its one part and its
        ' external event are each stored once for the order.
        Dim stored = service.Rows("SELECT s.StatusNo, s.DatOrdrenummer, s.ImageLink, p.partNo, e.EventType, e.EventInformation FROM DAT_service_Status s JOIN DAT_service_Status_parts p ON p.Statusid = s.id JOIN ExternStatus e ON e.Ordrenummer = s.Ordrenummer WHERE s.Ordrenummer = 1001").Single()
        ' The image links are stored as one string with each link followed by two spaces ("a  b
        ' "), and the event takes StatusNo as its type and StatusDescription as its information.
        Assert.Equal({"50", "A1", "a  b  ", "DSP-1", "50", "Repaired"}, stored)
        ' The same report for an order number with no row is refused with 400 and the JSON string
        ' "order not found".
        Dim unknown = service.Send(HttpMethod.Put, "api/status/4242", report)
        Assert.Equal(HttpStatusCode.BadRequest, unknown.StatusCode)
        Assert.Equal("""order not found""", service.Text(unknown))
    End Sub
End Class
