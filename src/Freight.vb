' Books parcels with two carriers and produces their labels, recording each successful booking as
' a row in the PakkeNummer table of the RSSQL database. GLS builds a shipment object from the
' request and from stored login and department rows, posts it as JSON through SendRequest, and
' returns the carrier's consignment id and PDF. Postnord makes its own parcel number locally:
' DanSSCCnr takes the next counter value through Hent_SSCC_nr, wraps it in fixed digits and
' appends the digit from SSCC_CheckCiffer, and both the stored row and a Stimulsoft label template
' then use that number. Postnordreprint renders the same template again for a number that is
' already stored.
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Web
Imports mivoTo.nordebex.objects
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary

''' <summary>
''' Each method opens and disposes its own connections, so the only state kept between calls is the
''' pair of SSCC properties below.
''' </summary>
Public Class Freight

    ''' <summary>
    ''' Returns the carrier's consignment id and label. A missing login row, a missing department
    ''' row or a carrier reply without PDF or ConsignmentId ends in an exception before anything is
    ''' stored.
    ''' </summary>
    Public Function GLS(value As nordebex.objects.FragtClass.Request) As nordebex.objects.FragtClass.PN
        Dim objGLS As New nordebex.objects.FragtClass.GLS

        Using db As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim dsGLS_Login As New DataSet
            Dim commGLS_Login As SqlCommand
            Dim adapGLS_Login As SqlDataAdapter
            db.Open()
            ' Only the first row with GLSType 'Hi3G' is used; with no such row, Rows(0) throws
            ' IndexOutOfRangeException.
            commGLS_Login = New SqlCommand("SELECT * FROM  GLS_Login where  GLSType ='Hi3G'", db)
            adapGLS_Login = New SqlDataAdapter(commGLS_Login)
            adapGLS_Login.Fill(dsGLS_Login, "GLS_Login")
            objGLS.UserName = dsGLS_Login.Tables(0).Rows(0)("UserName").ToString
            objGLS.Password = dsGLS_Login.Tables(0).Rows(0)("Password").ToString
            objGLS.Contactid = dsGLS_Login.Tables(0).Rows(0)("Contactid").ToString
            objGLS.Customerid = dsGLS_Login.Tables(0).Rows(0)("Customerid").ToString
        End Using
        ' The shipment date is the server's local date as eight digits: year, then month, then
        ' day.
        objGLS.ShipmentDate = Format(Now, "yyyyMMdd")
        objGLS.Reference = value.ordrenr
            ' Defaults to "N" and becomes "Y" only in the return pick-up branch.
            objGLS.Services.PickAndReturn = "N"
        ' A return pick-up collects from the sender, so the sender fills both the pickup address
        ' and the alternative shipper. Every other type has no pickup address and names the
        ' department as shipper.
        If value.erhverv = "Return Pick Up" Then
            objGLS.Addresses.Pickup.Name1 = value.Afsender
            objGLS.Addresses.Pickup.Street1 = value.AfsenderStreet
            objGLS.Addresses.Pickup.CountryNum = "208"
            objGLS.Addresses.Pickup.ZipCode = value.AfsenderZip
            objGLS.Addresses.Pickup.City = value.AfsenderCity
            objGLS.Addresses.Pickup.Contact = Nothing
                objGLS.Addresses.Pickup.Email = value.AfsenderEmail
            objGLS.Addresses.Pickup.Mobile = value.AfsenderMobil
                objGLS.Services.PickAndReturn = "Y"
                objGLS.Addresses.AlternativeShipper.Name1 = value.Afsender
                objGLS.Addresses.AlternativeShipper.Street1 = value.AfsenderStreet
                objGLS.Addresses.AlternativeShipper.ZipCode = value.AfsenderZip
                objGLS.Addresses.AlternativeShipper.City = value.AfsenderCity
                objGLS.Addresses.AlternativeShipper.CountryNum = "208"
        Else
            ' Setting Pickup to Nothing drops it from the JSON entirely, because the serializer
            ' settings below ignore null values.
            objGLS.Addresses.Pickup = Nothing
                Using db2 As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

                    Dim dsAfdeling As New DataSet


                    Dim commAfdeling As SqlCommand
                    Dim adapAfdeling As SqlDataAdapter
                    db2.Open()
                    commAfdeling = New SqlCommand("SELECT * FROM  Afdeling where  AfdelingsKode = @AfdelingsKode", db2)
                    ' A missing department code is sent as an empty string; if no department row
                    ' matches, Rows(0) throws.
                    commAfdeling.Parameters.AddWithValue("@AfdelingsKode", If(value.Afdeling, ""))
                    adapAfdeling = New SqlDataAdapter(commAfdeling)
                    adapAfdeling.Fill(dsAfdeling, "Afdeling")
                    ' The shipper name is a fixed text prefix followed by the department's name.
                    objGLS.Addresses.AlternativeShipper.Name1 = "Contoso " & dsAfdeling.Tables(0).Rows(0)("AfdelingsNavn").ToString
                    objGLS.Addresses.AlternativeShipper.Street1 = dsAfdeling.Tables(0).Rows(0)("AfdelingsAdresse").ToString
                    objGLS.Addresses.AlternativeShipper.ZipCode = dsAfdeling.Tables(0).Rows(0)("Afdelingspost").ToString
                    objGLS.Addresses.AlternativeShipper.City = dsAfdeling.Tables(0).Rows(0)("AfdelingsBy").ToString
                    objGLS.Addresses.AlternativeShipper.CountryNum = "208"
                End Using
            End If
            ' The delivery address always comes from the receiver fields, whichever branch ran
            ' above.
            objGLS.Addresses.Delivery.Name1 = value.Modtager
        objGLS.Addresses.Delivery.Street1 = value.ModtagerStreet
        objGLS.Addresses.Delivery.CountryNum = "208"
        objGLS.Addresses.Delivery.ZipCode = value.ModtagerZip
        objGLS.Addresses.Delivery.City = value.ModtagerCity
            objGLS.Addresses.Delivery.Contact = Nothing 'ikke sendt
            objGLS.Addresses.Delivery.Email = value.ModtagerEmail
        objGLS.Addresses.Delivery.Mobile = value.ModtagerMobil
        Dim objParcel As New nordebex.objects.FragtClass.Parcel
        With objParcel
            ' Every shipment is sent as a single parcel with a fixed weight of "1", whatever the
            ' request holds.
            .Weight = "1"
        End With
        objGLS.Parcels.Add(objParcel)
        objGLS.Services.NotificationEmail = "" 'brugt hvis der sendes en email til afsender her

        Dim GLSSettings = New JsonSerializerSettings()
        ' Null members are left out of the JSON, which is how the Nothing pickup and contact
        ' fields above are omitted rather than sent as explicit nulls.
        GLSSettings.NullValueHandling = NullValueHandling.Ignore
        Dim createShipmentUri = New Uri(ConfigurationManager.AppSettings("GLSCreateShipment"))


        Dim jsonDataBytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(objGLS, GLSSettings))

        ' SendRequest also returns the body of error replies, so content may be an error document
        ' rather than a booking.
        Dim content = SendRequest(createShipmentUri, jsonDataBytes, "application/json", "POST")

        Dim response = JToken.Parse(content)
        ' SelectToken gives Nothing for a missing token, so a reply without PDF or ConsignmentId
        ' throws NullReferenceException here, and no row is inserted.
        Dim ret = response.SelectToken("PDF").ToString
        Dim retPNnr = response.SelectToken("ConsignmentId").ToString
        Dim retPN As New nordebex.objects.FragtClass.PN
        retPN.pnnr = retPNnr
        retPN.label = ret

        ' The booking is stored only after the carrier has accepted it. If this insert fails, the
        ' shipment already exists with the carrier, but the caller gets the exception instead of
        ' the id.
        Using dbinsert As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            dbinsert.Open()
            Dim commInsert As New SqlCommand("INSERT INTO PakkeNummer (Sendt_til,Sendt_fra,Brugt,Dato,SCID,pakkenr,Akut_type,Sendt_til_adresse,Sendt_til_by,sendt_fra_adresse,Sendt_fra_by,Postdk_nummer,Post_type,SMS,SMSnr,Sendt_til_post,Sendt_til_land,Sendt_fra_post,Sendt_fra_land,Afding, tek, Email,AkutOrdrenr,EDI) VALUES (@Sendt_til,@Sendt_fra,@Brugt,@Dato,@SCID,@pakkenr,@Akut_type,@Sendt_til_adresse,@Sendt_til_by,@sendt_fra_adresse,@Sendt_fra_by,@Postdk_nummer,@Post_type,@SMS ,@SMSnr,@Sendt_til_post ,@Sendt_til_land,@Sendt_fra_post,@Sendt_fra_land,@Afding, @tek, @Email,@AkutOrdrenr,@EDI)", dbinsert)

            ' In VB, comparing a String to Nothing with = is also true for an empty string, so
            ' both Nothing and "" are stored as NULL. IIf evaluates both branches, which changes
            ' nothing here because neither branch has side effects.
            commInsert.Parameters.AddWithValue("@Afding", IIf(value.Afdeling = Nothing, DBNull.Value, value.Afdeling))
            commInsert.Parameters.AddWithValue("@tek", IIf(value.Tekniker = Nothing, DBNull.Value, value.Tekniker))
            commInsert.Parameters.AddWithValue("@Email", IIf(value.ModtagerEmail = Nothing, DBNull.Value, value.ModtagerEmail))
                commInsert.Parameters.AddWithValue("@brugt", "True")
            commInsert.Parameters.AddWithValue("@sendt_fra ", IIf(value.Afsender = Nothing, DBNull.Value, value.Afsender))
            commInsert.Parameters.AddWithValue("@sendt_fra_adresse", IIf(value.AfsenderStreet = Nothing, DBNull.Value, value.AfsenderStreet))
            commInsert.Parameters.AddWithValue("@sendt_fra_post", IIf(value.AfsenderZip = Nothing, DBNull.Value, value.AfsenderZip))
            commInsert.Parameters.AddWithValue("@sendt_fra_by", IIf(value.AfsenderCity = Nothing, DBNull.Value, value.AfsenderCity))
            commInsert.Parameters.AddWithValue("@sendt_fra_land", "DK")


            commInsert.Parameters.AddWithValue("@SCID", IIf(value.kundenr = Nothing, DBNull.Value, value.kundenr))
            commInsert.Parameters.AddWithValue("@sendt_til", IIf(value.Modtager = Nothing, DBNull.Value, value.Modtager))
            commInsert.Parameters.AddWithValue("@sendt_til_adresse", IIf(value.ModtagerStreet = Nothing, DBNull.Value, value.ModtagerStreet))
            commInsert.Parameters.AddWithValue("@sendt_til_post", IIf(value.ModtagerZip = Nothing, DBNull.Value, value.ModtagerZip))
            commInsert.Parameters.AddWithValue("@sendt_til_by", IIf(value.ModtagerCity = Nothing, DBNull.Value, value.ModtagerCity))
            commInsert.Parameters.AddWithValue("@sendt_til_land", "DK")

            ' The carrier's consignment id fills both number columns.
            commInsert.Parameters.AddWithValue("@postdk_nummer", retPNnr)
                commInsert.Parameters.AddWithValue("@pakkenr", retPNnr)

                commInsert.Parameters.AddWithValue("@post_type", IIf(value.erhverv = Nothing, DBNull.Value, value.erhverv))
            commInsert.Parameters.AddWithValue("@Akut_type", IIf(value.akuttype = Nothing, DBNull.Value, value.akuttype))
            commInsert.Parameters.AddWithValue("@AkutOrdrenr", IIf(value.ordrenr = Nothing, DBNull.Value, value.ordrenr))
            ' For GLS bookings the SMS column is empty and SMSnr takes the sender's mobile.
            ' Postnord instead fills these columns with the chosen notification channel and the
            ' receiver's contact.
            commInsert.Parameters.AddWithValue("@SMS", "")
            commInsert.Parameters.AddWithValue("@SMSnr", IIf(value.AfsenderMobil = Nothing, DBNull.Value, value.AfsenderMobil))
            ' The date is bound as text in server local time (year-month-day hour:minute:second),
            ' so SQL Server does the conversion to the column type.
            commInsert.Parameters.AddWithValue("@dato", Format(Now, "yyyy-MM-dd HH:mm:ss"))
                ' EDI is set only in this insert; Postnord's insert has no EDI column.
                commInsert.Parameters.AddWithValue("@EDI", "True")
            ' ExecuteScalar only runs the insert here; its result is discarded.
            commInsert.ExecuteScalar()
            dbinsert.Close()
        End Using
        Return retPN
    End Function

    ''' <summary>
    ''' Sends the bytes as the request body and returns the response body as text, whether the
    ''' server answered with a success or an error status.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim request As WebRequest = WebRequest.Create(uri)
        request.PreAuthenticate = True
        request.AuthenticationLevel = Net.Security.AuthenticationLevel.MutualAuthRequested
        request.ContentType = contentType
        request.Method = method
        ' ContentLength must be set before GetRequestStream, because the body is then written in
        ' one piece.
        request.ContentLength = jsonDataBytes.Length

        Dim stream = request.GetRequestStream()
        stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        stream.Close()
        Dim responseStream As Stream
        Dim response As WebResponse
        Try
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
        Catch ex As WebException
            response = ex.Response
            responseStream = response.GetResponseStream()
        End Try

        ' StreamReader uses a byte order mark if there is one and otherwise reads the body as
        ' UTF-8.
        Dim sr = New StreamReader(responseStream)
        Dim content = sr.ReadToEnd()

        sr.Close()
        ' Closing the response releases the underlying connection for reuse.
        response.Close()

        Return content
    End Function

    ''' <summary>
    ''' Books a Postnord parcel without calling any carrier service. It makes a 20-digit number,
    ''' stores the booking, and, unless the type is a return pick-up, renders a label in the
    ''' requested format and returns it as base64.
    ''' </summary>
    Public Function Postnord(value As nordebex.objects.FragtClass.Request, ByVal exportFormat As StiExportFormat) As nordebex.objects.FragtClass.PN
        Dim pnnr As String = ""
        Dim Kundenr As String

        Dim Z As String = "18"
        Dim Tilvalg = ""
        Dim sms = ""
        Dim sms_modt = ""
        ' Z and Tilvalg feed the label template. Collect uses Z 19. MyPack Home uses Z 17 and
        ' service 63, and with omdeling "True" a Collect becomes MyPack Home, the rewritten type
        ' being the one stored.
        If value.erhverv = "MyPack Collect" Then
            Z = "19"
            If value.omdeling = "True" Then
                value.erhverv = "MyPack Home"
                Z = "17"
                Tilvalg = "63"
            End If
        ElseIf value.erhverv = "MyPack Home" Then
            Z = "17"
            Tilvalg = "63"
        End If
        ' Notification prefers the receiver's email (channel EM), then the mobile (ZMS), and
        ' otherwise falls back to a fixed email address, so the SMS columns are never empty. A
        ' Nothing email or mobile counts as empty, because VB's = treats Nothing and "" as equal.
        If Not value.ModtagerEmail = "" Then
            sms = "EM"
            sms_modt = value.ModtagerEmail
        ElseIf Not value.ModtagerMobil = "" Then
            sms = "ZMS"
            sms_modt = value.ModtagerMobil
        Else
            sms = "EM"
            sms_modt = "info@company.example"
        End If


        Kundenr = value.kundenr

        ' The number is taken from the counter before the insert, so a failed insert still uses up
        ' that counter value.
        pnnr = DanSSCCnr()
        Using dbinsert As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            dbinsert.Open()
            Dim commInsert As New SqlCommand("INSERT INTO PakkeNummer (Sendt_til,Sendt_fra,Brugt,Dato,SCID,pakkenr,Akut_type,Sendt_til_adresse,Sendt_til_by,sendt_fra_adresse,Sendt_fra_by,Postdk_nummer,Post_type,SMS,SMSnr,Sendt_til_post,Sendt_til_land,Sendt_fra_post,Sendt_fra_land,Afding, tek, Email,AkutOrdrenr) VALUES (@Sendt_til,@Sendt_fra,@Brugt,@Dato,@SCID,@pakkenr,@Akut_type,@Sendt_til_adresse,@Sendt_til_by,@sendt_fra_adresse,@Sendt_fra_by,@Postdk_nummer,@Post_type,@SMS ,@SMSnr,@Sendt_til_post ,@Sendt_til_land,@Sendt_fra_post,@Sendt_fra_land,@Afding, @tek, @Email,@AkutOrdrenr)", dbinsert)

            ' Fields are bound as they arrive. SqlClient treats a parameter whose value is Nothing
            ' as not supplied, so a field left out is bound as NULL below.
            commInsert.Parameters.AddWithValue("@Afding", value.Afdeling)
            commInsert.Parameters.AddWithValue("@tek", value.Tekniker)
            commInsert.Parameters.AddWithValue("@Email", value.ModtagerEmail)
            commInsert.Parameters.AddWithValue("@brugt", "True")
            commInsert.Parameters.AddWithValue("@sendt_fra ", value.Afsender)
            commInsert.Parameters.AddWithValue("@sendt_fra_adresse", value.AfsenderStreet)
            commInsert.Parameters.AddWithValue("@sendt_fra_post", value.AfsenderZip)
            commInsert.Parameters.AddWithValue("@sendt_fra_by", value.AfsenderCity)
            ' The country defaults to DK only when it is Nothing; an empty string is stored as
            ' given.
            If value.AfsenderLand Is Nothing Then
                commInsert.Parameters.AddWithValue("@sendt_fra_land", "DK")
            Else
                commInsert.Parameters.AddWithValue("@sendt_fra_land", value.AfsenderLand)
            End If
            commInsert.Parameters.AddWithValue("@SCID", Kundenr)
            commInsert.Parameters.AddWithValue("@sendt_til", value.Modtager)
            commInsert.Parameters.AddWithValue("@sendt_til_adresse", value.ModtagerStreet)
            commInsert.Parameters.AddWithValue("@sendt_til_post", value.ModtagerZip)
            commInsert.Parameters.AddWithValue("@sendt_til_by", value.ModtagerCity)
            If value.ModtagerLand Is Nothing Then
                commInsert.Parameters.AddWithValue("@sendt_til_land", "DK")
            Else
                commInsert.Parameters.AddWithValue("@sendt_til_land", value.ModtagerLand)
            End If

            commInsert.Parameters.AddWithValue("@postdk_nummer", pnnr)
            commInsert.Parameters.AddWithValue("@pakkenr", pnnr)

            commInsert.Parameters.AddWithValue("@post_type", value.erhverv)
            commInsert.Parameters.AddWithValue("@Akut_type", value.akuttype)
            commInsert.Parameters.AddWithValue("@AkutOrdrenr", value.ordrenr)
            commInsert.Parameters.AddWithValue("@SMS", sms)
            commInsert.Parameters.AddWithValue("@SMSnr", sms_modt)
            commInsert.Parameters.AddWithValue("@dato", Format(Now, "yyyy-MM-dd HH:mm:ss"))
            For Each parameter As SqlParameter In commInsert.Parameters
                If parameter.Value Is Nothing Then parameter.Value = DBNull.Value
            Next
            commInsert.ExecuteScalar()
        End Using

        Dim retPN As New nordebex.objects.FragtClass.PN
        ' A return pick-up gets no label: label stays unset, and only the number is returned.
        If value.erhverv <> "Return Pick Up" Then

            Dim report As New StiReport()

            ' HttpContext.Current is needed to map the template path, so this only works inside a
            ' web request.
            report.Load(System.Web.HttpContext.Current.Server.MapPath("~/App_Data/PostDK_privatpakker_A4.mrt"))

            ' The template's own connections are replaced, so its data comes from the same RSSQL
            ' database the row was just written to.
            report.Dictionary.Databases.Clear()
            report.Dictionary.Databases.Add(New StiSqlDatabase("Connection", ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString))
            ' nummer links the template to the row just inserted, and Privatpakke gets the type
            ' after any omdeling rewrite.
            report.Dictionary.Variables("nummer").Value = pnnr
            report.Dictionary.Variables("Privatpakke").Value = value.erhverv
            report.Dictionary.Variables("Service").Value = Tilvalg
            report.Dictionary.Variables("Z").Value = Z
            report.Dictionary.Variables("AfdelingsPNnr").Value = "623000006"
            report.Render()
            Using ms = New MemoryStream()
                ' The rendered report is exported into memory in the format the caller chose and
                ' returned as base64 text.
                report.ExportDocument(exportFormat, ms)
                retPN.label = Convert.ToBase64String(ms.ToArray())
            End Using
        End If
        retPN.pnnr = pnnr
        Return retPN
    End Function

    ''' <summary>
    ''' Rebuilds the label for a parcel number that is already stored, without making a new number
    ''' or a new row.
    ''' </summary>
    Public Function Postnordreprint(id As String, ByVal exportFormat As StiExportFormat) As nordebex.objects.FragtClass.PN
        Dim result As New nordebex.objects.FragtClass.PN
        Dim post_type As String
        Dim Z As String = "18"
        Dim Tilvalg = ""
        Using dbPakkeNummer As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim dsPakkeNummer As New DataSet
            Dim commPakkeNummer As SqlCommand
            Dim adapPakkeNummer As SqlDataAdapter
            dbPakkeNummer.Open()
            commPakkeNummer = New SqlCommand("SELECT post_type FROM PakkeNummer where pakkenr = @id", dbPakkeNummer)
            commPakkeNummer.Parameters.AddWithValue("@id", id)
            adapPakkeNummer = New SqlDataAdapter(commPakkeNummer)
            adapPakkeNummer.Fill(dsPakkeNummer, "PakkeNummer")
            ' With no row for the id, Rows(0) throws. A NULL post_type reads as an empty string
            ' and falls through to the default Z of 18 with no service.
            post_type = dsPakkeNummer.Tables(0).Rows(0)("post_type").ToString
        End Using
        ' Uses the same mapping as Postnord but without the omdeling rewrite, because the stored
        ' type already reflects that rewrite.
        If post_type = "MyPack Collect" Then
            Z = "19"
        ElseIf post_type = "MyPack Home" Then
            Z = "17"
            Tilvalg = "63"
        End If


        Dim report As New StiReport()
        report.Load(System.Web.HttpContext.Current.Server.MapPath("~/App_Data/PostDK_privatpakker_A4.mrt"))

        report.Dictionary.Databases.Clear()
        report.Dictionary.Databases.Add(New StiSqlDatabase("Connection", ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString))
        report.Dictionary.Variables("nummer").Value = id
        report.Dictionary.Variables("Privatpakke").Value = post_type
        report.Dictionary.Variables("Service").Value = Tilvalg
        report.Dictionary.Variables("Z").Value = Z
        report.Dictionary.Variables("AfdelingsPNnr").Value = "623000006"
        report.Render()
        Using ms = New MemoryStream()
            report.ExportDocument(exportFormat, ms)
            result.label = Convert.ToBase64String(ms.ToArray())
            result.pnnr = id
        End Using
        Return result


    End Function

    Private m_SSCC_nr As String
    Public Property SSCC_nr() As String
        Get
            Return m_SSCC_nr
        End Get
        Set(ByVal value As String)
            m_SSCC_nr = value
        End Set
    End Property

    ''' <summary>
    ''' Set by Hent_SSCC_nr to each number it hands out, so an instance remembers the last number it
    ''' drew.
    ''' </summary>
    Private m_dataSSCC_nr As String
    Public Property dataSSCC_nr() As String
        Get
            Return m_dataSSCC_nr
        End Get
        Set(ByVal value As String)
            m_dataSSCC_nr = value
        End Set
    End Property

    Public Function Hent_SSCC_nr() As String
        Dim numSSCC As String
        Dim dbSSCC As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
        Dim commSSCC As New SqlCommand
        Try
            numSSCC = ""
            dbSSCC.Open()
            commSSCC.Connection = dbSSCC
            ' Hands out the counter value from before the increment, so the table holds the next
            ' number to use. Reading and incrementing are one statement, so two bookings at once
            ' never get the same number. The update has no filter and increments every row, and
            ' the first row's value is used.
            commSSCC.CommandText = "Update SSCC_nr SET SSCC = SSCC + 1 OUTPUT Inserted.SSCC "
            ' ExecuteScalar returns the post-increment value as an Object, and subtracting 1 uses
            ' late binding. For example, a counter at 1000 becomes 1001 in the table, and "1000"
            ' is returned.
            numSSCC = (commSSCC.ExecuteScalar() - 1).ToString
            dbSSCC.Close()
        Catch ex As Exception
            ' The error goes on to the caller, so no number is made up from an empty counter.
            dbSSCC.Close()
            Throw
        End Try

        ' Assigned only on success; after an exception, dataSSCC_nr keeps its earlier value.
        dataSSCC_nr = numSSCC
        Return numSSCC

    End Function

    ''' <summary>
    ''' Computes a check digit over the first 17 characters, weighting them 3, 1, 3, … from the
    ''' left, and returns what the weighted total needs to reach the next multiple of ten. Any
    ''' characters after the seventeenth are ignored. A shorter string throws
    ''' ArgumentOutOfRangeException, and a non-digit throws InvalidCastException.
    ''' </summary>
    Public Function SSCC_CheckCiffer(ByVal Pakkenr As String) As String
        Dim tmpNum As String
        Dim tmpEndNum As String = ""
        Dim Total As Integer

        ' Even positions (0, 2, … 16) weigh 3 and odd positions weigh 1, so the pattern both
        ' starts and ends with 3.
        tmpNum = CType(Pakkenr.Substring(0, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(1, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(2, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(3, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(4, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(5, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(6, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(7, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(8, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(9, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(10, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(11, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(12, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(13, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(14, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(15, 1), Integer) * 1  'Tal som skal ganges
        Total = Total + tmpNum

        tmpNum = CType(Pakkenr.Substring(16, 1), Integer) * 3  'Tal som skal ganges
        Total = Total + tmpNum

        ' The total is rounded up to a multiple of ten. For 12345678901234567 the weighted total
        ' is 155, Ceiling(15.5) is 16, and 160 − 155 gives 5. A total that is already a multiple
        ' of ten, such as 160, gives 0, so the result is always a single digit.
        Dim tens As Integer = Math.Ceiling(Total / 10)
        tmpEndNum = (tens * 10) - Total


        Return tmpEndNum

    End Function

    ''' <summary>
    ''' Builds a 20-character parcel number: "00", then seventeen digits, then the check digit. Any
    ''' counter error passes through to the caller.
    ''' </summary>
    Public Function DanSSCCnr() As String
        Dim RIDnr As String
        Dim pnr As String
        Dim tjek As String
        Dim tjekpnr As String
        Try
            ' Keeps only the last nine digits of the counter, zero-padded on the left, so 1234
            ' becomes 000001234 and counts past nine digits wrap.
            pnr = Right("000000000" & Hent_SSCC_nr, 9)
            ' The first digit of the padded counter goes in front of the fixed digits, so tjekpnr
            ' has 1 + 7 + 9 = 17 characters and Left(…, 17) takes all of it.
            tjek = Left(pnr, 1)
            tjekpnr = tjek & "5712239" & pnr
            tjek = SSCC_CheckCiffer(Left(tjekpnr, 17))
            ' For example, counter value 1234 gives pnr 000001234 and tjekpnr 05712239000001234.
            ' Its weighted total of 75 gives check digit 5, so the result is 00057122390000012345.
            RIDnr = "00" & Left(tjekpnr, 17) & tjek
        Catch ex As Exception
            ' A failure goes on to the caller rather than an empty number that would be stored
            ' and printed.
            Throw
        End Try

        Return RIDnr

    End Function


End Class
