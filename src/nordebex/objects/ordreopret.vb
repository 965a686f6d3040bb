' Plain data holders for an order request, with no logic of their own: a Rootobject holds Class1
' entries, each Class1 holds Request entries, and each Request groups header, order, product,
' insurance, owner, shop and ship-to details. Every list and nested-object property is created
' with New, so callers can fill them straight away, while String properties start as Nothing.
Namespace nordebex.objects
Public Class ordreopret

    Public Class Rootobject
        ''' <summary>
        ''' Starts as an empty list, so entries can be added without creating the list first.
        ''' </summary>
        Public Property Property1 As New List(Of Class1)
    End Class

    Public Class Class1
        Public Property Request As New List(Of Request)
    End Class

    Public Class Request

        ''' <summary>
        ''' Each nested info object is created along with its Request, so an assignment such as
        ''' setting HeaderInfo.DebitorNumber needs no prior New.
        ''' </summary>
        Public Property HeaderInfo As New HeaderInfo

        Public Property OrderInfo As New OrderInfo

        Public Property ProdInfo As New ProdInfo

        Public Property Insurance As New Insurance

        Public Property OwnerInfo As New OwnerInfo
        Public Property ShopInfo As New Shopinfo
        ''' <summary>
        ''' Uses the Shopinfo type, so the ship-to address carries the same fields, OrderNo
        ''' included.
        ''' </summary>
        Public Property ShiptoInfo As New Shopinfo
        Public Property GeneralInfo As String

    End Class

    Public Class HeaderInfo
        Public Property DebitorNumber As String
        Public Property ProjectName As String
    End Class

    Public Class OrderInfo
        Public Property CustomerOrderNumber As String
        ''' <summary>
        ''' A non-nullable Date, so it holds Date.MinValue until set, unlike POP and PurchaseDate,
        ''' which stay Nothing.
        ''' </summary>
        Public Property OrderDate As Date
        Public Property POP As Date?
        Public Property DefectDescription As String
        Public Property DefectCode As String
    End Class

    Public Class ProdInfo

        Public Property ModelCode As String
        Public Property ObjectName As String
        Public Property Manufacturer As String
        Public Property ImeiNumber As String
        Public Property SerialNumber As String
        Public Property LockCode As String
        Public Property Accessories As New List(Of Accessory)

    End Class

    Public Class Accessory
        Public Property Type As String
    End Class

    Public Class Insurance

        Public Property InsuranceNr As String
        Public Property Name As String
        Public Property EmailAddress As String
        ''' <summary>
        ''' Amounts are stored as strings, and nothing here parses or validates them.
        ''' </summary>
        Public Property PreApprovedAmount As String
        Public Property Deductible As String

    End Class

    Public Class OwnerInfo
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
