' Stand-in for GLS's shipment web service: takes the CreateShipment JSON, numbers the
' consignment, renders its label as a one-page PDF from the delivery address and reference, and
' answers {"ConsignmentId", "PDF"}. A shipment without login or delivery address is refused.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Class GlsServer
    Private ReadOnly port As Integer
    Private consignment As Long = 500000000

    Public Sub New(port As Integer)
        Me.port = port
    End Sub

    Public Sub Run()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim status = 200
            Dim answer As String
            Try
                Using reader As New StreamReader(context.Request.InputStream)
                    answer = CreateShipment(JsonDocument.Parse(reader.ReadToEnd()).RootElement, status)
                End Using
            Catch ex As JsonException
                status = 400
                answer = JsonSerializer.Serialize(New With {.Message = ex.Message})
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function CreateShipment(shipment As JsonElement, ByRef status As Integer) As String
        Dim delivery = Field(Field(shipment, "Addresses"), "Delivery")
        Dim address = {"Name1", "Street1", "ZipCode", "City"}.Select(Function(name) Text(delivery, name)).ToArray()
        If Text(shipment, "UserName") = "" OrElse Text(shipment, "Password") = "" Then
            status = 401
            Return JsonSerializer.Serialize(New With {.Message = "Login failed"})
        End If
        If address.Any(Function(part) part = "") Then
            status = 400
            Return JsonSerializer.Serialize(New With {.Message = "Delivery address is missing"})
        End If
        Dim id = Interlocked.Increment(consignment).ToString()
        Dim lines = {"GLS", "Consignment " & id, "Reference " & Text(shipment, "Reference"), "", address(0), address(1), address(2) & " " & address(3)}
        Return JsonSerializer.Serialize(New With {.ConsignmentId = id, .PDF = Convert.ToBase64String(PdfPage.Write(lines, Nothing))})
    End Function

    Private Shared Function Field(element As JsonElement, name As String) As JsonElement
        Dim value As JsonElement
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) Then Return value
        Return Nothing
    End Function

    Private Shared Function Text(element As JsonElement, name As String) As String
        Dim value = Field(element, name)
        Return If(value.ValueKind = JsonValueKind.String, value.GetString().Trim(), "")
    End Function
End Class
