' Defines the data shape of a repair or service order request as plain nested property classes
' with no logic of their own. Rootobject holds a Class1, which holds a Request. Request groups the
' header, order, product, insurance, owner, shop and ship-to sections plus free text in
' GeneralInfo.
Imports mivoTo.nordebex.objects

Namespace nordebex.objects

Public Class ordre

    Public Class Rootobject
        ''' <summary>
        ''' Unlike Request, neither Rootobject nor Class1 creates its inner object, so Property1 and
        ''' Request stay Nothing until assigned.
        ''' </summary>
        Public Property Property1 As Class1
    End Class

    Public Class Class1
        Public Property Request As Request
    End Class

    Public Class Request
        ''' <summary>
        ''' Creates an empty object for every section so callers can set nested fields straight away
        ''' without null checks. GeneralInfo is the only member left as Nothing.
        ''' </summary>
        Public Sub New()
            Me.HeaderInfo = New Headerinfo()
            Me.OrderInfo = New Orderinfo()
            Me.ProdInfo = New Prodinfo()
            Me.Insurance = New Insurance()
            Me.OwnerInfo = New Ownerinfo()
            Me.ShopInfo = New Shopinfo()
            ' ShipToInfo reuses the Shopinfo shape but gets its own instance, so editing one
            ' address never changes the other.
            Me.ShipToInfo = New Shopinfo()
        End Sub
        Public Property HeaderInfo As Headerinfo
        Public Property OrderInfo As Orderinfo
        Public Property ProdInfo As Prodinfo
        Public Property Insurance As Insurance
        Public Property OwnerInfo As Ownerinfo
        Public Property ShopInfo As Shopinfo
        Public Property ShipToInfo As Shopinfo
        Public Property GeneralInfo As String
    End Class

    Public Class Headerinfo
        Public Property DebitorNumber As String
        Public Property ProjectName As String
    End Class

    Public Class Orderinfo
        Public Property CustomerOrderNumber As String
        Public Property OrderDate As Date
        ''' <summary>
        ''' POP is nullable and can be left unset, while the non-nullable OrderDate falls back to
        ''' the Date default when not assigned.
        ''' </summary>
        Public Property POP As Date?
        Public Property DefectDescription As String
        Public Property DefectCode As String
    End Class

    Public Class Prodinfo
        Public Property ModelCode As String
        Public Property ObjectName As String
        Public Property Manufacturer As String
        Public Property ImeiNumber As String
        Public Property SerialNumber As String
        Public Property LockCode As String
        ''' <summary>
        ''' Starts as an empty list, so accessories can be added without creating the list first.
        ''' </summary>
        Public Property Accessories As List(Of Accessory) = New List(Of Accessory)
    End Class

    Public Class Accessory
        Public Property Type As String
    End Class

    Public Class Insurance
        Public Property InsuranceNr As String
        Public Property Name As String
        Public Property EmailAddress As String
        ''' <summary>
        ''' Amounts are kept as strings and are not parsed or checked here.
        ''' </summary>
        Public Property PreApprovedAmount As String
        Public Property Deductible As String
    End Class

    Public Class Ownerinfo
        Public Property Name As String
        Public Property Address As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property TelephoneNr As String
        Public Property EmailAddress As String
        Public Property Warranty As String
        Public Property PurchaseDate As Date?
        Public Property DeliveryMethod As String
        Public Property CustomerID As String
    End Class

    Public Class Shopinfo
        Public Property OrderNo As String
        Public Property Name As String
        Public Property Address As String
        Public Property PostalCode As String
        Public Property City As String
        Public Property TelephoneNr As String
        Public Property EmailAddress As String
    End Class


End Class
End Namespace
