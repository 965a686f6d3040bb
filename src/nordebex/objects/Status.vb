' Nested data classes build one request graph (Rootobject to Class1 to Request), which holds a
' list of status entries, one status info, one offer and a list of used parts, plus a separate
' Offerreply type. Child objects and lists start as New instances, so every level of a fresh graph
' already exists.
Namespace nordebex.objects
Public Class Status

    Public Class Rootobject
        Public Property Property1 As New Class1
    End Class

    Public Class Class1
        Public Property Request As New Request
    End Class

    Public Class Request
        ''' <summary>
        ''' Starts as an empty list, so entries can be added without a null check, while each
        ''' StatusEntry field starts as Nothing.
        ''' </summary>
        Public Property Status As New List(Of StatusEntry)
        Public Property Statusinfo As New Statusinfo
        Public Property Offer As New Offer
        ''' <summary>
        ''' The empty parentheses are an empty parameter list, so this is one List property, not an
        ''' array.
        ''' </summary>
        Public Property UsedParts() As New List(Of Usedpart)
    End Class

    Public Class StatusEntry
        Public Property StatusNo As String
        Public Property StatusDate As String
        Public Property StatusDescription As String
        Public Property YourOrderNo As String

    End Class

    Public Class Statusinfo
        Public Property WorkDescCode As String
        Public Property WorkDescription As String
        Public Property ParcelNo As String
        Public Property OrderResult As String
        Public Property NewIMEI As String
    End Class
    Public Class Offer
        Public Property Price As String
        Public Property PayBy As String
        Public Property OfferDescription As String
        Public Property ImageLink As New List(Of String)
    End Class

    Public Class Usedpart
        Public Property partNo As String
        Public Property partDescription As String
        Public Property partQty As String
        Public Property Warranty As String
    End Class
    Public Class Offerreply
        Public Property Offerreply As String
        Public Property Price As String
        Public Property DateTime As DateTime
        Public Property Comment As String
    End Class
End Class
End Namespace
