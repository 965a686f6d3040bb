' Moves repair orders between the local SQL Server database and an external service partner,
' mapping table rows to the request and status objects of the imported namespaces and back.
' nordebexStatus and GetOrder read data out: the first builds a JSON status report for one
' customer order number, and the second collects pending orders from two source tables and marks
' each one as fetched so later calls skip it. PostOrdre, DATStatus and DATOfferreply write
' incoming objects into tables and return an inserted id, "OK", or an "Error " text instead of
' throwing when an insert fails. Each query opens its own connection from the "RSSQL" connection
' string, except the shop lookup in GetOrder, which uses "C5". CleanInput strips punctuation from
' free-text fault descriptions before they are sent out.
Imports System.Configuration
Imports System.Data.SqlClient
Imports mivoTo.nordebex.objects.Status
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' The class holds no fields, so each method depends only on its arguments, the configuration file
''' and the database.
''' </summary>
Public Class DATservice

    ''' <summary>
    ''' Takes the customer order number, finds the internal order number for it, and then runs
    ''' separate queries for statuses, repair details, an optional offer with images, and used
    ''' parts. It returns the assembled Request as JSON, or "{}" when no upload row matches.
    ''' </summary>
    Public Function nordebexStatus(ByVal id As Integer) As String


        ' These objects start empty and are filled by the later queries. Any section whose query
        ' finds nothing is still serialized with its default values.
        Dim ret As New mivoTo.nordebex.objects.Status.Request
        Dim statusData As New mivoTo.nordebex.objects.Status.Statusinfo
        Dim offerData As New mivoTo.nordebex.objects.Status.Offer
        Dim statuslist As New List(Of mivoTo.nordebex.objects.Status.StatusEntry)
        Dim usedparts As New List(Of mivoTo.nordebex.objects.Status.Usedpart)
        ' Set to 10 when any status row has status 10. It is never reset, so one such row anywhere
        ' in the history is enough to include the offer.
        Dim er As Integer = 0
        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim dsService As New DataSet
            Dim orderCommand As SqlCommand
            databaseConnection.Open()

            ' Only upload rows with the fixed OSS customer code and an assigned internal
            ' Ordrenummer count. An order that was posted but has no internal number yet therefore
            ' returns "{}".
            orderCommand = New SqlCommand("SELECT * from tbl_oss_upload_ftp  where Kundeordrenr=@ID and OSSKundenr='OSS0097' and (Ordrenummer IS NOT NULL) " _
                           , databaseConnection)
            orderCommand.Parameters.AddWithValue("ID", id.ToString)
            Dim sqlDataAdapter1 As New SqlDataAdapter(orderCommand)
            sqlDataAdapter1.Fill(dsService, "DAT_service_ordre")
            If dsService.Tables(0).Rows.Count > 0 Then
                Using stat As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim dsstate As New DataSet
                    Dim sqlCommand1 As SqlCommand
                    stat.Open()

                    sqlCommand1 = New SqlCommand("SELECT * from  tbl_repairOrder_status  where Ordrenummer =@Ordrenummer" _
                                   , stat)
                    ' If several upload rows match, only the first row's internal order number is
                    ' used by this query and every later query.
                    sqlCommand1.Parameters.AddWithValue("Ordrenummer", dsService.Tables(0).Rows(0)("ordrenummer").ToString)
                    Dim sqlDataAdapter2 As New SqlDataAdapter(sqlCommand1)
                    sqlDataAdapter2.Fill(dsstate, " tbl_repairOrder_status")

                    ' Example: status rows with Status 5, 10 and 12 give three StatusEntry items
                    ' in table order, and er becomes 10 at the second row.
                    For Each r In dsstate.Tables(0).Rows
                        If (r.Item("Status").ToString = 10) Then
                            er = 10
                        End If


                        Dim s As New mivoTo.nordebex.objects.Status.StatusEntry
                        ' StatusNo comes from the UrlsStatus column, not the Status column that is
                        ' tested above. YourOrderNo echoes the caller's id on every entry.
                        s.StatusNo = r.Item("UrlsStatus").ToString
                        s.StatusDescription = r.Item("beskrivelse").ToString
                        s.StatusDate = r.Item("status_date").ToString
                        s.YourOrderNo = id.ToString
                        statuslist.Add(s)


                    Next
                End Using

                ' Payment code and price come from the repair order but are used only by the offer
                ' block. If no repair row exists, they stay "" and 0.
                Dim scode As String = ""
                Dim price As Decimal = 0
                Using repair As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim resultpairorder As New DataSet
                    Dim sqlCommand1 As SqlCommand
                    repair.Open()

                    sqlCommand1 = New SqlCommand("SELECT * from tbl_repairOrder where Ordrenummer =@Ordrenummer" _
                                   , repair)
                    sqlCommand1.Parameters.AddWithValue("Ordrenummer", dsService.Tables(0).Rows(0)("ordrenummer").ToString)
                    Dim sqlDataAdapter2 As New SqlDataAdapter(sqlCommand1)
                    sqlDataAdapter2.Fill(resultpairorder, "tbl_repairOrder")
                    ' Only the first repair order row is read. If there is none, WorkDescription,
                    ' ParcelNo and NewIMEI stay unset in the output.
                    If resultpairorder.Tables(0).Rows.Count > 0 Then
                        statusData.WorkDescription = resultpairorder.Tables(0).Rows(0)("Udførtarb").ToString
                        statusData.ParcelNo = resultpairorder.Tables(0).Rows(0)("PakkenrUd").ToString
                        statusData.NewIMEI = resultpairorder.Tables(0).Rows(0)("ImeiUd").ToString
                        scode = resultpairorder.Tables(0).Rows(0)("Betalesaf").ToString
                        price = resultpairorder.Tables(0).Rows(0)("Totalpris")
                    End If

                End Using
                ' The offer, its price and its images are queried only when a status 10 was seen.
                ' Otherwise the Offer section keeps its defaults.
                If (er = 10) Then
                    Using offerC As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                        Dim Offerresult As New DataSet
                        Dim sqlCommand1 As SqlCommand
                        offerC.Open()

                        ' Sorting by tilbudnr descending and reading Rows(0) selects the offer
                        ' with the highest number, so older offers for the same order are ignored.
                        sqlCommand1 = New SqlCommand("SELECT * from Tilbud  where OrderNr =@Ordrenummer order by tilbudnr desc" _
                                   , offerC)
                        sqlCommand1.Parameters.AddWithValue("Ordrenummer", dsService.Tables(0).Rows(0)("ordrenummer").ToString)
                        Dim sqlDataAdapter2 As New SqlDataAdapter(sqlCommand1)
                        sqlDataAdapter2.Fill(Offerresult, "Tilbud")
                        If Offerresult.Tables(0).Rows.Count > 0 Then
                            offerData.PayBy = scode
                            offerData.Price = price
                            offerData.OfferDescription = Offerresult.Tables(0).Rows(0)("Tilbudtekst").ToString


                            ' billeder

                            Using images As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                                Dim imageResult As New DataSet
                                Dim sqlCommand3 As SqlCommand
                                images.Open()

                                ' Images are read in id order, so the link list keeps the order in
                                ' which the images were stored. Each link is a fixed base address
                                ' followed by the row's Guid.
                                sqlCommand3 = New SqlCommand("Select * from Skadebilleder where Ordrenr = @Ordrenummer order by id " _
                                               , images)
                                sqlCommand3.Parameters.AddWithValue("Ordrenummer", dsService.Tables(0).Rows(0)("ordrenummer").ToString)
                                Dim sqlDataAdapter3 As New SqlDataAdapter(sqlCommand3)
                                sqlDataAdapter3.Fill(imageResult, "Skadebilleder")

                                For Each Line In imageResult.Tables(0).Rows
                                    offerData.ImageLink.Add("https://images.example/" + Line.item("Guid").ToString)
                                Next
                            End Using

                        End If
                    End Using


                End If

                Using pp As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim resultpart As New DataSet
                    Dim sqlCommand1 As SqlCommand

                    pp.Open()

                    ' Used parts are queried whether or not an offer exists. Each line part
                    ' becomes one Usedpart with its quantity and warranty as text.
                    sqlCommand1 = New SqlCommand("Select * from  Tbl_repairorder_lineparts  where Ordrenummer =@Ordrenummer" _
                                   , pp)
                    sqlCommand1.Parameters.AddWithValue("Ordrenummer", dsService.Tables(0).Rows(0)("ordrenummer").ToString)
                    Dim sqlDataAdapter2 As New SqlDataAdapter(sqlCommand1)
                    sqlDataAdapter2.Fill(resultpart, " Tbl_repairorder_lineparts")

                    For Each t In resultpart.Tables(0).Rows
                        Dim s As New mivoTo.nordebex.objects.Status.Usedpart
                        s.partNo = t.Item("varenummer").ToString
                        s.partDescription = t.Item("varetekst").ToString
                        s.partQty = t.Item("antal").ToString
                        s.Warranty = t.Item("Garanti").ToString
                        usedparts.Add(s)
                    Next
                End Using
                ' The outer connection has been held open across all of the nested queries. Each
                ' nested query used its own connection, so none depended on it after the first
                ' fill.
                databaseConnection.Close()
                ret.Statusinfo = statusData
                ret.Offer = offerData

                ret.UsedParts = usedparts
                ret.Status = statuslist

                ' Serialized with Json.NET default settings, so property names appear exactly as
                ' the Request type declares them.
                Return JsonConvert.SerializeObject(ret)
            End If
            ' Reached only when no upload row matched. The caller receives an empty JSON object
            ' instead of an error.
            Return "{}"
        End Using
    End Function

    ''' <summary>
    ''' Builds outgoing order requests from two sources: ExternData rows joined with
    ''' tbl_repairOrder, and packing-list rows joined with service orders and a customer table from
    ''' the C5 database. After each row is added to the result, it is marked EdiHentet so the next
    ''' call's query no longer selects it.
    ''' </summary>
    Public Function GetOrder() As List(Of mivoTo.nordebex.objects.ordreopret.Request)
        Dim result As New List(Of mivoTo.nordebex.objects.ordreopret.Request)

        Dim count As Integer = 0
        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


            Dim dataset1 As New DataSet
            Dim sqlCommand1 As SqlCommand

            databaseConnection.Open()
            dataset1.Reset()
            ' Pending means EdiHentet is still NULL. The fixed vendor value and cutoff date
            ' restrict the set, and rows are processed newest id first.
            sqlCommand1 = New SqlCommand("select  * from ExternData where  Vendernr = 'Extern' and EdiHentet is null and dato > '2017-08-20' order by id desc", databaseConnection)

            Dim sqlDataAdapter1 As New SqlDataAdapter(sqlCommand1)
            sqlDataAdapter1.Fill(dataset1, "ExternData")

            For Each row In dataset1.Tables(0).Rows
                Dim header As New mivoTo.nordebex.objects.ordreopret.HeaderInfo
                Dim orderinfo As New mivoTo.nordebex.objects.ordreopret.OrderInfo
                Dim Ins As New mivoTo.nordebex.objects.ordreopret.Insurance
                Dim ownerinfo As New mivoTo.nordebex.objects.ordreopret.OwnerInfo
                Dim shopinfo As New mivoTo.nordebex.objects.ordreopret.Shopinfo
                Dim Prodinfo As New mivoTo.nordebex.objects.ordreopret.ProdInfo
                Dim shipinfo As New mivoTo.nordebex.objects.ordreopret.Shopinfo
                Dim acc As New List(Of mivoTo.nordebex.objects.ordreopret.Accessory)

                Using repairConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


                    Dim repairData As New DataSet
                    Dim repairCommand As SqlCommand

                    repairConnection.Open()
                    repairData.Reset()
                    ' Expects exactly one repair order per Ordrenummer. Every read below uses
                    ' Rows(0), so a missing repair row throws and stops the whole method.
                    repairCommand = New SqlCommand("select * from tbl_repairOrder where  ordrenummer =@ordrenummer", repairConnection)
                    repairCommand.Parameters.AddWithValue("ordrenummer", row.Item("ordrenummer").ToString)

                    Dim repairAdapter As New SqlDataAdapter(repairCommand)
                    repairAdapter.Fill(repairData, "tbl_repairOrder")

                    'ShopInfo -----------------------------------------------------------------------

                    'Deb.nr

                    header.DebitorNumber = "D37843"
                    ' The comparison is exact and case-sensitive. Any other aftalenr, including
                    ' NULL, becomes "nordebex".
                    If repairData.Tables(0).Rows(0)("aftalenr").ToString = "lorvaNo" Then
                        header.ProjectName = "lorvaNo"
                    Else
                        header.ProjectName = "nordebex"
                    End If


                    orderinfo.CustomerOrderNumber = row.Item("ordrenummer").ToString
                    ' Fault text and remark are cleaned separately and then joined with CRLF. The
                    ' line break survives because it is added after cleaning.
                    orderinfo.DefectDescription = CleanInput(repairData.Tables(0).Rows(0)("Fejlbeskrivelse").ToString) + vbCrLf + CleanInput(row.Item("Remark").ToString)

                    ' OrderDate and POP are assigned from the raw column objects. Their conversion
                    ' depends on the target property types.
                    orderinfo.OrderDate = row.Item("dato")
                    orderinfo.POP = repairData.Tables(0).Rows(0)("Salgsdato")

                    Prodinfo.ImeiNumber = repairData.Tables(0).Rows(0)("ImeiInd").ToString
                    Prodinfo.LockCode = repairData.Tables(0).Rows(0)("laasekode").ToString
                    Prodinfo.Manufacturer = row.Item("Producent").ToString
                    Prodinfo.ModelCode = row.Item("Model").ToString
                    Prodinfo.ObjectName = row.Item("Nokiaprod").ToString
                    Prodinfo.SerialNumber = repairData.Tables(0).Rows(0)("SerialnrInd").ToString

                    ' The accessory column is split on commas without trimming. "A, B" gives types
                    ' "A" and " B", and an empty value gives one accessory with an empty type.
                    For Each acnr In row.item("Tilbehør").split(",")
                        Dim a As New mivoTo.nordebex.objects.ordreopret.Accessory
                        a.Type = acnr
                        acc.Add(a)
                    Next

                    Prodinfo.Accessories = acc


                    ' A bit column converts to the text "True". Any other value, including NULL,
                    ' leaves the Insurance object as constructed, and it is still attached to the
                    ' request.
                    If repairData.Tables(0).Rows(0)("Forsikring").ToString = "True" Then

                        Ins.Deductible = repairData.Tables(0).Rows(0)("Selvrisiko").ToString
                        Ins.EmailAddress = ""
                        Ins.InsuranceNr = repairData.Tables(0).Rows(0)("Policenr").ToString
                        Ins.Name = repairData.Tables(0).Rows(0)("Forsikringselskab").ToString
                        Ins.PreApprovedAmount = ""
                    End If


                    ownerinfo.Address = repairData.Tables(0).Rows(0)("EjerAdresse").ToString
                    ownerinfo.City = repairData.Tables(0).Rows(0)("EjerBy").ToString
                    ownerinfo.CustomerID = ""
                    ownerinfo.DeliveryMethod = ""
                    ownerinfo.EmailAddress = repairData.Tables(0).Rows(0)("EjerEmail").ToString
                    ownerinfo.Name = repairData.Tables(0).Rows(0)("EjerNavn").ToString
                    ownerinfo.PostalCode = repairData.Tables(0).Rows(0)("EjerPost").ToString
                    ' CDate parses the text form of the sale date, so the row needs a date the
                    ' current culture can read. A NULL becomes "" and CDate throws.
                    ownerinfo.PurchaseDate = CDate(repairData.Tables(0).Rows(0)("Salgsdato").ToString)
                    ownerinfo.TelephoneNr = repairData.Tables(0).Rows(0)("EjerMobil").ToString

                    ' Only payment form "G" is reported as warranty. Every other code, including
                    ' NULL, gives "False".
                    If repairData.Tables(0).Rows(0)("BetalingsForm").ToString = "G" Then
                        ownerinfo.Warranty = "True"
                    Else
                        ownerinfo.Warranty = "False"
                    End If

                    shopinfo.Address = repairData.Tables(0).Rows(0)("ButikAdresse").ToString
                    shopinfo.City = repairData.Tables(0).Rows(0)("ButikBy").ToString
                    shopinfo.EmailAddress = repairData.Tables(0).Rows(0)("ButikEmail").ToString
                    shopinfo.Name = repairData.Tables(0).Rows(0)("Butik").ToString
                    shopinfo.OrderNo = repairData.Tables(0).Rows(0)("ButikOrdreNummer").ToString
                    shopinfo.PostalCode = repairData.Tables(0).Rows(0)("ButikPost").ToString
                    shopinfo.TelephoneNr = ""

                    shipinfo.Address = repairData.Tables(0).Rows(0)("LeverTilAdresse").ToString
                    shipinfo.City = repairData.Tables(0).Rows(0)("LeverTilBy").ToString
                    ' The ship-to email reuses the shop email column. Phone numbers are sent empty
                    ' for both the shop and the ship-to address.
                    shipinfo.EmailAddress = repairData.Tables(0).Rows(0)("ButikEmail").ToString
                    shipinfo.Name = repairData.Tables(0).Rows(0)("Levertil").ToString
                    shipinfo.PostalCode = repairData.Tables(0).Rows(0)("LeverTilPost").ToString
                    shipinfo.TelephoneNr = ""
                    count = count + 1

                End Using
                ' Accessories travel inside ProdInfo. This source also fills ShiptoInfo, which the
                ' packing-list source below leaves out.
                Dim r As New mivoTo.nordebex.objects.ordreopret.Request With _
                    {.ShopInfo = shopinfo,
                     .ShiptoInfo = shipinfo,
                     .HeaderInfo = header,
                     .Insurance = Ins,
                     .OrderInfo = orderinfo,
                     .OwnerInfo = ownerinfo,
                     .ProdInfo = Prodinfo
                    }

                ' The request is added to the result before the source row is marked. Marking uses
                ' its own connection, and each update commits on its own.
                result.Add(r)
                Using up As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    up.Open()
                    ' Setting EdiHentet removes the row from the pending filter above. If a later
                    ' row throws, rows already marked are not selected again, even though this
                    ' call's list is never returned.
                    Dim command51 As New System.Data.SqlClient.SqlCommand("update  ExternData set  EdiHentet='true' where id =@id", up)
                    command51.Parameters.AddWithValue("id", row.item("id").ToString)
                    command51.ExecuteNonQuery()
                    up.Close()

                End Using

            Next
        End Using


        ' The second pass uses a new connection and appends to the same result list. Orders from
        ' both sources come back in one list, ExternData rows first.
        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


            Dim dataset1 As New DataSet
            Dim sqlCommand1 As SqlCommand

            databaseConnection.Open()
                dataset1.Reset()
            ' The second source is packing-list rows for one fixed ship-to name after a fixed
            ' cutoff. They are always sent under project "lorvaNo".
            sqlCommand1 = New SqlCommand("select * from  tbl_LorvaNo_pakkeliste where  Levertil = 'Ingram Micro Services GmbH' and EdiHentet is null and dato > '2017-04-01' order by id desc", databaseConnection)

            Dim sqlDataAdapter1 As New SqlDataAdapter(sqlCommand1)
            sqlDataAdapter1.Fill(dataset1, " tbl_LorvaNo_pakkeliste")

            For Each row In dataset1.Tables(0).Rows
                Dim header As New mivoTo.nordebex.objects.ordreopret.HeaderInfo
                Dim orderinfo As New mivoTo.nordebex.objects.ordreopret.OrderInfo
                Dim Ins As New mivoTo.nordebex.objects.ordreopret.Insurance
                Dim ownerinfo As New mivoTo.nordebex.objects.ordreopret.OwnerInfo
                Dim shopinfo As New mivoTo.nordebex.objects.ordreopret.Shopinfo
                Dim Prodinfo As New mivoTo.nordebex.objects.ordreopret.ProdInfo
                Dim acc As New List(Of mivoTo.nordebex.objects.ordreopret.Accessory)

                Using serviceConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


                    Dim serviceData As New DataSet
                    Dim serviceCommand As SqlCommand

                    serviceConnection.Open()
                    serviceData.Reset()
                    ' Packing-list Ordrenummer is matched against the service order's
                    ' CustomerOrderNumber, and only the first matching service order is used.
                    serviceCommand = New SqlCommand("select * from LorvaNo_Serivceorder where  CustomerOrderNumber =@CustomerOrderNumber", serviceConnection)
                    serviceCommand.Parameters.AddWithValue("CustomerOrderNumber", row.Item("Ordrenummer").ToString)
                    Dim serviceAdapter As New SqlDataAdapter(serviceCommand)
                    serviceAdapter.Fill(serviceData, "LorvaNo_Serivceorder")

                    'ShopInfo -----------------------------------------------------------------------

                    'Deb.nr

                    header.DebitorNumber = "D40505"
                        ' The debitor number and project are fixed for every packing-list order,
                        ' unlike the first source, which picks the project per row.
                        header.ProjectName = "lorvaNo"


                        ' Here the outgoing customer order number is the packing list's shop order
                        ' number, not the Ordrenummer used for the lookup above.
                        orderinfo.CustomerOrderNumber = row.Item("ButikOrdreNummer").ToString
                        orderinfo.DefectDescription = CleanInput(serviceData.Tables(0).Rows(0)("CustFaultDescription").ToString)

                        ' OrderDate goes through CDate while POP keeps the raw column value, so a
                        ' NULL OrderDate throws here.
                        orderinfo.OrderDate = CDate(serviceData.Tables(0).Rows(0)("OrderDate"))
                        orderinfo.POP = serviceData.Tables(0).Rows(0)("PurchaseDate")

                        Prodinfo.ImeiNumber = serviceData.Tables(0).Rows(0)("ImeiNumber").ToString
                        Prodinfo.LockCode = serviceData.Tables(0).Rows(0)("LOCK_CODE").ToString
                        Prodinfo.Manufacturer = serviceData.Tables(0).Rows(0)("BrandName").ToString
                        Prodinfo.ModelCode = serviceData.Tables(0).Rows(0)("ModelCode").ToString
                        Prodinfo.ObjectName = serviceData.Tables(0).Rows(0)("ObjectName").ToString
                        Prodinfo.SerialNumber = serviceData.Tables(0).Rows(0)("SerialNumber").ToString

                        ' Insurance is filled only for the exact OrderType "Insurance", with a
                        ' fixed company name and the case number. Other types leave the object
                        ' empty.
                        If serviceData.Tables(0).Rows(0)("OrderType").ToString = "Insurance" Then

                            Ins.Deductible = ""
                            Ins.EmailAddress = ""
                            Ins.InsuranceNr = serviceData.Tables(0).Rows(0)("INSURANCE_CASE_NO").ToString
                            Ins.Name = "Willis"
                            Ins.PreApprovedAmount = ""
                        End If


                        ownerinfo.Address = serviceData.Tables(0).Rows(0)("Address").ToString
                        ownerinfo.City = serviceData.Tables(0).Rows(0)("Town").ToString
                        ownerinfo.CustomerID = ""
                        ownerinfo.DeliveryMethod = serviceData.Tables(0).Rows(0)("DeliveryMethod").ToString
                        ownerinfo.EmailAddress = serviceData.Tables(0).Rows(0)("EmailAddress").ToString
                        ownerinfo.Name = serviceData.Tables(0).Rows(0)("Name").ToString
                        ownerinfo.PostalCode = serviceData.Tables(0).Rows(0)("PostalCode").ToString
                        ownerinfo.PurchaseDate = CDate(serviceData.Tables(0).Rows(0)("PurchaseDate").ToString)
                        ownerinfo.TelephoneNr = serviceData.Tables(0).Rows(0)("MobilePhoneNr").ToString

                        ' Warranty is "True" only for the exact text "Repair Within Warranty". Any
                        ' other order type, including "Insurance", gives "False".
                        If serviceData.Tables(0).Rows(0)("OrderType").ToString = "Repair Within Warranty" Then
                            ownerinfo.Warranty = "True"
                        Else
                            ownerinfo.Warranty = "False"
                    End If

                    ' Shop details come from a different database: the "C5" connection string is
                    ' matched on the service order's FromScCode. A missing customer row throws at
                    ' Rows(0).
                    Using wecpro As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("C5").ConnectionString)
                        Dim ds1 As New DataSet
                        Dim sc As SqlCommand

                        wecpro.Open()
                        ds1.Reset()
                        sc = New SqlCommand("select * from CUSTTABLE where  OSSNUMBER = @OSSNUMBER", wecpro)
                        sc.Parameters.AddWithValue("OSSNUMBER", serviceData.Tables(0).Rows(0)("FromScCode").ToString)

                        Dim sqlda As New SqlDataAdapter(sc)
                        sqlda.Fill(ds1, "CUSTTABLE")

                        shopinfo.Address = ds1.Tables(0).Rows(0)("ADDRESS1").ToString
                       shopinfo.City = ds1.Tables(0).Rows(0)("ZIPCITY").ToString
                       shopinfo.EmailAddress = ds1.Tables(0).Rows(0)("EMAIL").ToString
                       shopinfo.Name = ds1.Tables(0).Rows(0)("NAME").ToString
                       ' The shop order number is the service order's CustomerOrderNumber, which
                       ' is the same value that matched the packing-list row.
                       shopinfo.OrderNo = serviceData.Tables(0).Rows(0)("CustomerOrderNumber").ToString
                       ' City and PostalCode both take the combined ZIPCITY column.
                       shopinfo.PostalCode =  ds1.Tables(0).Rows(0)("ZIPCITY").ToString
                        shopinfo.TelephoneNr = ""

                    End Using

                    ' No ShiptoInfo is set here, so this property keeps whatever default the
                    ' Request type gives it.
                    Dim r As New mivoTo.nordebex.objects.ordreopret.Request With _
                        {.ShopInfo = shopinfo,
                         .HeaderInfo = header,
                         .Insurance = Ins,
                         .OrderInfo = orderinfo,
                         .OwnerInfo = ownerinfo,
                         .ProdInfo = Prodinfo
                        }

                    result.Add(r)
                    count = count + 1

                End Using
                ' This update runs after the service connection is disposed. It marks the
                ' packing-list row with the same EdiHentet flag the pending query tests.
                Using up As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    up.Open()
                    Dim command51 As New System.Data.SqlClient.SqlCommand("update  tbl_LorvaNo_pakkeliste set  EdiHentet='true' where id =@id", up)
                    command51.Parameters.AddWithValue("id", row.item("id").ToString)
                    command51.ExecuteNonQuery()
                    up.Close()

                End Using

            Next
        End Using

        ' The list can be empty when neither source has pending rows. Each entry was already
        ' marked as fetched before it was returned.
        Return result
    End Function


    ''' <summary>
    ''' Inserts one incoming order into tbl_oss_upload_ftp and returns the new id as text. It
    ''' returns "is created" when DAT_service_ordre already has that customer order number, and
    ''' "Error " plus the message when the insert fails.
    ''' </summary>
    Public Function PostOrdre(json As nordebex.objects.ordre.Class1) As String

        Dim result As String = ""

        Using RSSQL As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim ds As New DataSet
            Dim sc As SqlCommand

            RSSQL.Open()
            ds.Reset()
            ' The duplicate check reads DAT_service_ordre, and the insert goes to
            ' tbl_oss_upload_ftp. A repeat post is rejected only if the first order already
            ' appears in DAT_service_ordre.
            sc = New SqlCommand("select * from DAT_service_ordre where  CustomerOrderNumber = @CustomerOrderNumber  " _
                                , RSSQL)

            sc.Parameters.AddWithValue("CustomerOrderNumber", json.Request.OrderInfo.CustomerOrderNumber)

            Dim SDA As New SqlDataAdapter(sc)
            SDA.Fill(ds, "DAT_service_ordre")
            If ds.Tables(0).Rows.Count > 0 Then
                Return "is created"
            End If

            ' OUTPUT Inserted.id makes ExecuteScalar return the identity of the new row, which
            ' becomes this method's return value.
            Dim associateCmd As SqlCommand = New SqlCommand("INSERT INTO  tbl_oss_upload_ftp (OSSKundenr,Projectname,Kundeordrenr,OpretDato,SalgsDato,Fejlbeskrivelse,FejlKode,Model,Type,Producent,Imei,Serialnr,Laasekode,Tilbehor,Forsikringsnr,Forsikringselskab,ForsikringsEmail,Maxpris,Selvrisiko,EjerNavn,EjerAdresse,EjerPostnr,EjerBy,EjerTlf,EjerEmail,Garanti,Returslutkunde,Kunderefnr,Shopnavn,ShopAdresse,ShopPostnr,ShopBy,ShopTlf,ShopEmail,Levnavn,levadresse,levco,levpostnr,levby,LeveringEmail,Komentar) OUTPUT Inserted.id VALUES (@OSSKundenr,@Projectname,@Kundeordrenr,@OpretDato,@SalgsDato,@Fejlbeskrivelse,@FejlKode,@Model,@Type,@Producent,@Imei,@Serialnr,@Laasekode,@Tilbehor,@Forsikringsnr,@Forsikringselskab,@ForsikringsEmail,@Maxpris,@Selvrisiko,@EjerNavn,@EjerAdresse,@EjerPostnr,@EjerBy,@EjerTlf,@EjerEmail,@Garanti,@Returslutkunde,@Kunderefnr,@Shopnavn,@ShopAdresse,@ShopPostnr,@ShopBy,@ShopTlf,@ShopEmail,@Levnavn,@levadresse,@levco,@levpostnr,@levby,@LeveringEmail,@Komentar)", RSSQL)
            associateCmd.Parameters.AddWithValue("Projectname", json.Request.HeaderInfo.ProjectName)
            ' The fixed OSS customer code is the same value that nordebexStatus filters on, so
            ' rows written here are the ones it can report on later.
            associateCmd.Parameters.AddWithValue("OSSKundenr", "OSS0097")
            associateCmd.Parameters.AddWithValue("Kundeordrenr", json.Request.OrderInfo.CustomerOrderNumber)

            associateCmd.Parameters.AddWithValue("OpretDato", json.Request.OrderInfo.OrderDate)
            ' A missing purchase date is stored as DBNull instead of being passed as Nothing.
            associateCmd.Parameters.AddWithValue("SalgsDato", If(json.Request.OrderInfo.POP.HasValue, json.Request.OrderInfo.POP, DBNull.Value))
            associateCmd.Parameters.AddWithValue("Fejlbeskrivelse", json.Request.OrderInfo.DefectDescription)
            associateCmd.Parameters.AddWithValue("FejlKode", json.Request.OrderInfo.DefectCode)
            associateCmd.Parameters.AddWithValue("Model", json.Request.ProdInfo.ModelCode)
            associateCmd.Parameters.AddWithValue("Type", json.Request.ProdInfo.ObjectName)
            associateCmd.Parameters.AddWithValue("Producent", json.Request.ProdInfo.Manufacturer)
            associateCmd.Parameters.AddWithValue("Imei", json.Request.ProdInfo.ImeiNumber)
            associateCmd.Parameters.AddWithValue("Serialnr", json.Request.ProdInfo.SerialNumber)
            associateCmd.Parameters.AddWithValue("Laasekode", json.Request.ProdInfo.LockCode)

            associateCmd.Parameters.AddWithValue("Forsikringsnr", json.Request.Insurance.InsuranceNr)
            associateCmd.Parameters.AddWithValue("Forsikringselskab", json.Request.Insurance.Name)
            associateCmd.Parameters.AddWithValue("ForsikringsEmail", json.Request.Insurance.EmailAddress)
            associateCmd.Parameters.AddWithValue("Maxpris", json.Request.Insurance.PreApprovedAmount)
            associateCmd.Parameters.AddWithValue("Selvrisiko", json.Request.Insurance.Deductible)


            associateCmd.Parameters.AddWithValue("EjerNavn", json.Request.OwnerInfo.Name)
            associateCmd.Parameters.AddWithValue("EjerAdresse", json.Request.OwnerInfo.Address)
            associateCmd.Parameters.AddWithValue("EjerPostnr", json.Request.OwnerInfo.PostalCode)
            associateCmd.Parameters.AddWithValue("EjerBy", json.Request.OwnerInfo.City)
            associateCmd.Parameters.AddWithValue("EjerTlf", json.Request.OwnerInfo.TelephoneNr)
            associateCmd.Parameters.AddWithValue("EjerEmail", json.Request.OwnerInfo.EmailAddress)

            ' Only the exact value "Y" counts as warranty. "y", "True" or an empty value are
            ' stored as "False".
            If (json.Request.OwnerInfo.Warranty = "Y") Then
                associateCmd.Parameters.AddWithValue("Garanti", "True")
            Else
                associateCmd.Parameters.AddWithValue("Garanti", "False")
            End If

            ' Return to the end customer is "True" only when the delivery method is exactly "1".
            If (json.Request.OwnerInfo.DeliveryMethod = "1") Then
                associateCmd.Parameters.AddWithValue("Returslutkunde", "True")
            Else
                associateCmd.Parameters.AddWithValue("Returslutkunde", "False")
            End If

            associateCmd.Parameters.AddWithValue("Kunderefnr", json.Request.ShopInfo.OrderNo)
            associateCmd.Parameters.AddWithValue("Shopnavn", json.Request.ShopInfo.Name)
            associateCmd.Parameters.AddWithValue("ShopAdresse", json.Request.ShopInfo.Address)
            associateCmd.Parameters.AddWithValue("ShopPostnr", json.Request.ShopInfo.PostalCode)
            associateCmd.Parameters.AddWithValue("ShopBy", json.Request.ShopInfo.City)
            associateCmd.Parameters.AddWithValue("ShopTlf", json.Request.ShopInfo.TelephoneNr)
            associateCmd.Parameters.AddWithValue("ShopEmail", json.Request.ShopInfo.EmailAddress)

            associateCmd.Parameters.AddWithValue("Levnavn", json.Request.ShipToInfo.Name)
            associateCmd.Parameters.AddWithValue("levadresse", json.Request.ShipToInfo.Address)
            associateCmd.Parameters.AddWithValue("levpostnr", json.Request.ShipToInfo.PostalCode)
            associateCmd.Parameters.AddWithValue("levby", json.Request.ShipToInfo.City)
            associateCmd.Parameters.AddWithValue("levco", json.Request.ShipToInfo.TelephoneNr)
            associateCmd.Parameters.AddWithValue("LeveringEmail", json.Request.ShipToInfo.EmailAddress)
            associateCmd.Parameters.AddWithValue("Komentar", json.Request.GeneralInfo)


            ' Accessory types are joined with "-" and the trailing dash is removed. Types "CHG"
            ' and "BOX" give "CHG-BOX-" and then "CHG-BOX", and no accessories give "".
            Dim acc As String = ""

            For Each a In json.Request.ProdInfo.Accessories
                acc = acc + a.Type + "-"
            Next

            If acc.Length > 0 Then
                acc = acc.Substring(0, acc.Length - 1)
            End If


            associateCmd.Parameters.AddWithValue("Tilbehor", acc)

            ' Only the insert is guarded. A failure in the duplicate check above is not caught
            ' here and reaches the caller.
            Try

                result = associateCmd.ExecuteScalar
            Catch ex As Exception
                Return "Error " + ex.Message
            End Try


        End Using

        ' Holds the inserted id returned by ExecuteScalar, converted to a string on assignment.
        Return result
    End Function

    ''' <summary>
    ''' Stores a status update for an order that exists in ExternData. For each status entry, it
    ''' writes one status row with the shared Statusinfo and Offer fields, one parts row per used
    ''' part linked to that status id, and one ExternStatus event. It returns "OK", "order not
    ''' found", or "Error " plus the message at the first failed insert, with no transaction around
    ''' earlier inserts.
    ''' </summary>
    Public Function DATStatus(ByVal id As Integer, ByVal json As mivoTo.nordebex.objects.Status.Class1) As String

        ' {"Statusinfo":{"WorkDescCode":null,"WorkDescription":null,"ParcelNo":null,"PickingDate":null,"ArrivalDate":null,"OrderResult":null,"NewIMEI":null,"AssetNumber":null,"FaultCode":null,"ShippingCondition":null,"Terminal":null,"MalfunctionDescription":null,"PoNumber":null,"TaskCode":null,"workdesc":null},"Offer":{"PayBy":null,"Price":null,"OfferDescription":null,"ImageLink":null},"UsedParts":[{"Warranty":null,"partNo":null,"partDescription":null,"partQty":null}]}


        '"Statusinfo":{"WorkDescCode":null,"WorkDescription":null,"ParcelNo":null,"PickingDate":null,"ArrivalDate":null,
        '"OrderResult":null,"NewIMEI":null,"AssetNumber":null,"FaultCode":null,"ShippingCondition":null,"Terminal":null,
        '"MalfunctionDescription":null,"PoNumber":null,"TaskCode":null,"workdesc":null},

        ',"StatusNo"
        ',"StatusDate"
        ',"StatusDescription"
        ',"YourOrderNo"

        '"Offer":{"PayBy":null,"Price":null,"OfferDescription":null,"ImageLink":null},


        '"UsedParts":[{"Warranty":null,"partNo":null,"partDescription":null,"partQty":null}]

        Dim result As String

        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim ds As New DataSet
            Dim sc As SqlCommand

            databaseConnection.Open()
            ds.Reset()
            ' The integer id is matched against ExternData.Ordrenummer and is also stored as
            ' Ordrenummer and Externordrenr on every row written below.
            sc = New SqlCommand("select * from ExternData where  Ordrenummer = @id" _
                                , databaseConnection)

            sc.Parameters.AddWithValue("id", id)

            Dim SDA As New SqlDataAdapter(sc)
            SDA.Fill(ds, "ExternData")
            If ds.Tables(0).Rows.Count > 0 Then

                ' An empty Status list skips the loop, so the call writes nothing and still
                ' returns "OK".
                For Each statusItem As mivoTo.nordebex.objects.Status.StatusEntry In json.Request.Status

                    Dim command As New System.Data.SqlClient.SqlCommand("INSERT INTO DAT_service_Status (StatusNo, StatusDate, StatusDescription, WorkDescCode, WorkDescription, ParcelNo, OrderResult, NewIMEI, OfferPrice, OfferPayBy, OfferDescription,Ordrenummer,DatOrdrenummer,ImageLink) OUTPUT Inserted.id VALUES (@StatusNo, @StatusDate, @StatusDescription, @WorkDescCode, @WorkDescription, @ParcelNo, @OrderResult, @NewIMEI, @OfferPrice, @OfferPayBy, @OfferDescription,@Ordrenummer,@DatOrdrenummer, @ImageLink)", databaseConnection)
                    command.Parameters.AddWithValue("StatusNo", statusItem.StatusNo)
                    command.Parameters.AddWithValue("StatusDate", statusItem.StatusDate)
                    command.Parameters.AddWithValue("StatusDescription", statusItem.StatusDescription)

                    ' Statusinfo and Offer values are repeated on every status row. Three status
                    ' entries give three rows with identical work and offer columns.
                    command.Parameters.AddWithValue("WorkDescCode", json.Request.Statusinfo.WorkDescCode)
                    command.Parameters.AddWithValue("WorkDescription", json.Request.Statusinfo.WorkDescription)
                    command.Parameters.AddWithValue("ParcelNo", json.Request.Statusinfo.ParcelNo)
                    command.Parameters.AddWithValue("OrderResult", json.Request.Statusinfo.OrderResult)
                    command.Parameters.AddWithValue("NewIMEI", json.Request.Statusinfo.NewIMEI)


                    command.Parameters.AddWithValue("OfferPrice", json.Request.Offer.Price)
                    command.Parameters.AddWithValue("OfferPayBy", json.Request.Offer.PayBy)
                    command.Parameters.AddWithValue("OfferDescription", json.Request.Offer.OfferDescription)

                    command.Parameters.AddWithValue("Ordrenummer", id)
                    ' The partner's own order number is taken from each status entry, not from the
                    ' top level of the request.
                    command.Parameters.AddWithValue("DatOrdrenummer", statusItem.YourOrderNo)
                    ' Links are joined with two trailing spaces each. Links "a" and "b" give "a  b
                    ' ", and the trailing spaces are stored as well.
                    Dim imagelink As String = ""
                    For Each link As String In json.Request.Offer.ImageLink


                        imagelink = imagelink + link + "  "


                    Next
                    command.Parameters.AddWithValue("ImageLink", imagelink)

                    Try

                        ' Captures the new DAT_service_Status id so the parts inserted next can
                        ' reference it as Statusid.
                        result = command.ExecuteScalar

                    Catch ex As Exception
                        Return "Error " + ex.Message
                    End Try

                    ' Parts are inserted once per status entry, so two status entries and three
                    ' used parts give six part rows.
                    For Each pp As mivoTo.nordebex.objects.Status.Usedpart In json.Request.UsedParts
                        ' The command outputs Inserted.Statusid, which is the same id just passed
                        ' in. Reassigning result therefore keeps every following part linked to
                        ' the same status row.
                        Dim ppCmd As SqlCommand = New SqlCommand("INSERT INTO DAT_service_Status_parts ( Statusid, partNo, partDescription, partQty, Warranty) OUTPUT Inserted.Statusid VALUES (@Statusid, @partNo, @partDescription, @partQty, @Warranty)", databaseConnection)
                        ppCmd.Parameters.AddWithValue("Statusid", result)
                        ppCmd.Parameters.AddWithValue("partNo", pp.partNo)
                        ppCmd.Parameters.AddWithValue("partDescription", pp.partDescription)
                        ppCmd.Parameters.AddWithValue("partQty", pp.partQty)
                        ppCmd.Parameters.AddWithValue("Warranty", pp.Warranty)
                        Try

                            result = ppCmd.ExecuteScalar

                        Catch ex As Exception
                            Return "Error " + ex.Message
                        End Try
                    Next

                    ' Mirrors the status entry into ExternStatus as an event. The status number
                    ' becomes EventType and the status date becomes EventDateTime.
                    Dim s2Cmd As SqlCommand = New SqlCommand("INSERT INTO ExternStatus ( Ordrenummer, EventDateTime, EventType, EventInformation, Externordrenr) OUTPUT Inserted.Ordrenummer VALUES (@Ordrenummer, @EventDateTime, @EventType, @EventInformation, @Externordrenr)", databaseConnection)
                    s2Cmd.Parameters.AddWithValue("Ordrenummer", id)
                    s2Cmd.Parameters.AddWithValue("EventDateTime", statusItem.StatusDate)
                    s2Cmd.Parameters.AddWithValue("EventType", statusItem.StatusNo)
                    s2Cmd.Parameters.AddWithValue("EventInformation", statusItem.StatusDescription)
                    s2Cmd.Parameters.AddWithValue("Externordrenr", id)
                    ' This insert is not inside a Try, so a failure here throws to the caller
                    ' instead of returning an "Error " text.
                    s2Cmd.ExecuteScalar()


                Next
                Return "OK"
            Else
                Return "order not found"
            End If
        End Using

    End Function

    ''' <summary>
    ''' Removes every character in the class, which covers common punctuation, the hyphen, the
    ''' underscore, tab and the escaped control characters. Letters, digits, spaces and line breaks
    ''' stay, so "Wi-Fi, no sound!" becomes "WiFi no sound".
    ''' </summary>
    Public Function CleanInput(ByVal strIn As String) As String
        Try
            ' Replace invalid characters with empty strings.
            Return Regex.Replace(strIn, "[`~!@#$%^&*()_\-=+\[\]\{\}\|;:,'´./<>?\b\t\34]", "")
        Catch
            ' Any exception from Regex.Replace, including a Nothing input, gives an empty string
            ' instead of failing the caller.
            Return [String].Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns every stored offer reply ordered by id, with no filter by order, so callers receive
    ''' the complete history each time.
    ''' </summary>
    Public Function nordebexOfferreply() As List(Of mivoTo.nordebex.objects.Status.Offerreply)
        Dim s As New List(Of mivoTo.nordebex.objects.Status.Offerreply)
        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim replies As New DataSet
            databaseConnection.Open()
            Dim adapter As New SqlDataAdapter(New SqlCommand("SELECT * FROM DAT_service_Offerreply ORDER BY id", databaseConnection))
            adapter.Fill(replies, "DAT_service_Offerreply")
            For Each row In replies.Tables(0).Rows
                ' Offerreply, Price and Comment are passed as text, while DateTime is assigned
                ' from the raw column value.
                s.Add(New mivoTo.nordebex.objects.Status.Offerreply With {.Offerreply = row("Offerreply").ToString, .Price = row("Price").ToString, .DateTime = row("DateTime"), .Comment = row("Comment").ToString})
            Next
        End Using
        Return s
    End Function


    ''' <summary>
    ''' Stores one offer reply and returns the new id as text, or "Error " plus the message when the
    ''' insert fails. Rows stored here are the ones nordebexOfferreply returns.
    ''' </summary>
    Public Function DATOfferreply(ByVal value As mivoTo.nordebex.objects.Status.Offerreply) As String

        Using databaseConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            databaseConnection.Open()
            ' DateTime is bracketed in the column list, so the column name is read as an
            ' identifier and not as a type name.
            Dim command As New SqlCommand("INSERT INTO DAT_service_Offerreply (Offerreply, Price, [DateTime], Comment) OUTPUT Inserted.id VALUES (@Offerreply, @Price, @DateTime, @Comment)", databaseConnection)
            command.Parameters.AddWithValue("Offerreply", value.Offerreply)
            command.Parameters.AddWithValue("Price", value.Price)
            command.Parameters.AddWithValue("DateTime", value.DateTime)
            command.Parameters.AddWithValue("Comment", value.Comment)
            Try
                Return command.ExecuteScalar().ToString()
            Catch ex As Exception
                Return "Error " + ex.Message
            End Try
        End Using
    End Function


End Class
