' Plain data containers with no behavior: a flat shipping request holding receiver and sender
' fields as strings, a two-string class, and a nested shipment model rooted at GLS that owns an
' Addresses object, a parcel list and a Services object. GLS and Addresses create their nested
' members with auto-property initializers, so a new GLS can be filled through its property chain
' without assigning sub-objects first. Instances share no state and need no call order.
Namespace nordebex.objects
Public Class FragtClass
 
    ''' <summary>
    ''' Every field is a String, so values such as zip codes or customer numbers keep any leading
    ''' zeros and are not validated or converted here.
    ''' </summary>
    Public Class Request
      Property fragtfirma As String
        Property Modtager As String
        Property ModtagerStreet As String
        Property ModtagerZip As String
        Property ModtagerCity As String
        Property ModtagerLand As String
        Property ModtagerEmail As String
        Property ModtagerMobil As String
        Property Afsender As String
        Property AfsenderStreet As String
        Property AfsenderZip As String
        Property AfsenderCity As String
        Property AfsenderLand As String
        Property AfsenderEmail As String
        Property AfsenderMobil As String
        Property Services As String
        Property erhverv As String
        Property omdeling As String
        Property kundenr As String
        Property Afdeling As String
        Property Tekniker As String
        Property akuttype As String
        Property ordrenr As String


    End Class

    Public Class PN
        Property pnnr As String
        Property label As String
    End Class
    Public Class GLS

        Public Property UserName As String
        Public Property Password As String
        Public Property Customerid As String
        Public Property Contactid As String
        Public Property ShipmentDate As String
        Public Property Reference As String
        Public Property System As String
        Public Property LabelSize As String
        ''' <summary>
        ''' Created on construction, so Addresses.Pickup, AlternativeShipper and Delivery are not
        ''' Nothing unless a caller replaces them.
        ''' </summary>
        Public Property Addresses As New Addresses
        ''' <summary>
        ''' Starts as an empty list, not Nothing, so a count of zero means no parcels were added.
        ''' </summary>
        Public Property Parcels As New List(Of Parcel)
        Public Property Services As New Services

    End Class
    ''' <summary>
    ''' Each of the three addresses gets its own Delivery instance, so setting a field on Pickup
    ''' leaves Delivery unchanged.
    ''' </summary>
    Public Class Addresses
        Public Property Pickup As New Delivery
        Public Property AlternativeShipper As New Delivery
        Public Property Delivery As New Delivery
    End Class

    Public Class Delivery

        Public Property Name1 As String
        Public Property Name2 As String
        Public Property Name3 As String
        Public Property Street1 As String
        Public Property CountryNum As String
        Public Property ZipCode As String
        Public Property City As String
        Public Property Contact As String
        Public Property Email As String
        Public Property Mobile As String
    End Class

    ''' <summary>
    ''' Options are Strings, not Booleans, so the value meaning on or off is set by whatever code
    ''' fills them.
    ''' </summary>
    Public Class Services
        Public Property ShopDelivery As String
        Public Property NotificationEmail As String
        Public Property Deposit As String
        Public Property ShopReturn As String
        Public Property PickAndReturn As String
        Public Property Express10 As String
        Public Property Express12 As String
        Public Property AddresseeOnly As String
        Public Property DirectShop As String
        Public Property PrivateDelivery As String
        Public Property G24 As String
        Public Property FlexDelivery As String
        Public Property ThinkGreen As String
        Public Property SameDay As String

    End Class
    ''' <summary>
    ''' The two Single amounts default to 0 when unset, while the String fields default to Nothing.
    ''' </summary>
    Public Class Parcel
        Public Property Weight As String
        Public Property Reference As String
        Public Property Comment As String
        Public Property Cashservice As Single
        Public Property AddOnLiabilityService As Single
    End Class
End Class
End Namespace
