''' <summary>
''' Defines plain data classes with no methods or logic. Rootobject wraps a single Ordre, and Ordre
''' holds one order's fields as public auto-properties that callers set and read directly. Both
''' classes are nested, so outside code names them RsRepairTabel.Rootobject and RsRepairTabel.Ordre.
''' </summary>
Public Class RsRepairTabel

#Region "model"

    ''' <summary>
    ''' No constructor assigns Property1, so a new instance holds Nothing until a caller sets an
    ''' Ordre.
    ''' </summary>
    Public Class Rootobject
        Public Property Property1 As Ordre
    End Class

    ''' <summary>
    ''' No property validates its input, so String and Object properties accept empty values and
    ''' Nothing as given.
    ''' </summary>
    Public Class Ordre
        Public Property Ordrenummer As Integer
        Public Property ButikKundeNummer As String
        Public Property Butik As String
        Public Property AltButikNr As String
        Public Property ButikAdresse As String
        Public Property ButikAdresse2 As String
        Public Property BytikCo As String
        Public Property ButikPost As String
        Public Property ButikBy As String
        Public Property ButikLandeKode As String
        Public Property ButikEmail As String
        Public Property ButikOrdreNummer As String
        Public Property AltButikReference As String
        Public Property AftaleNr As String
        Public Property Levertil As String
        Public Property LeverTilAdresse As String
        Public Property LeverTilAdresse2 As String
        Public Property LeverTilCo As String
        Public Property LeverTilPost As String
        Public Property LeverTilBy As String
        Public Property LeverTilLandekode As String
        Public Property EjerNavn As String
        Public Property EjerAdresse As String
        Public Property EjerAdresse2 As String
        Public Property EjerPost As String
        Public Property EjerBy As String
        Public Property EjerLandekode As String
        Public Property EjerMobil As String
        Public Property EjerEmail As String
        Public Property LeveringsForm As String
        Public Property Producent As String
        Public Property Model As String
        ''' <summary>
        ''' The brackets are needed because Type is a reserved word in Visual Basic, but callers
        ''' still write order.Type.
        ''' </summary>
        Public Property [Type] As String
        Public Property ProductKode As String
        Public Property ImeiInd As String
        Public Property ImeiUd As String
        Public Property SerialnrInd As String
        Public Property SerialnrUd As String
        Public Property Komentar As String
        Public Property Fejlbeskrivelse As String
        Public Property Udførtarb As String
        ''' <summary>
        ''' Date is a value type, so an unset date reads as Date.MinValue rather than Nothing, and a
        ''' check for a missing date must compare against that.
        ''' </summary>
        Public Property Salgsdato As Date
        Public Property BetalingsForm As String
        Public Property OpretDato As Date
        Public Property AfslutDato As Date
        Public Property LastupDate As Date
        Public Property OrdreStatus As String
        Public Property Status As Integer
        Public Property PakkenrInd As String
        Public Property PakkenrUd As String
        Public Property Policenr As String
        Public Property PoliceDato As Date
        Public Property OpretteAF As String
        Public Property Tekniker As String
        Public Property BoxNR As String
        Public Property Afdeling As Integer
        ''' <summary>
        ''' Single keeps about seven significant digits, so amounts are stored as binary
        ''' approximations and sums can show small rounding differences.
        ''' </summary>
        Public Property ArbejdesLøn As Single
        Public Property ResDelePris As Single
        Public Property FragtPris As Single
        Public Property OptagetAfBruger As String
        Public Property Laast As Integer
        Public Property Totalpris As Single
        Public Property Externkundenr As String
        ''' <summary>
        ''' Unlike the Single price properties, this one is a String and must be parsed before it is
        ''' used in arithmetic.
        ''' </summary>
        Public Property Maxpris As String
        Public Property SkadeAarsag As String
        Public Property KundeBem As String
        Public Property Tilbehor As String
        Public Property Operatør As String
        Public Property OprettetAfMail As String
        Public Property EAN As String
        ''' <summary>
        ''' Boolean properties read False until assigned.
        ''' </summary>
        Public Property Forsikring As Boolean
        Public Property FirstAidType As String
        Public Property oprettetAfBruger As String
        Public Property Forsikringselskab As String
        Public Property Betalesaf As String
        Public Property Selvrisiko As Single
        Public Property Repfuldfort As Boolean
        Public Property HDRetur As Boolean
        Public Property laasekode As String
        Public Property SelvrisikoEjsend As Boolean
        Public Property UrlsID As String
        Public Property GSXSoldTo As String
        ''' <summary>
        ''' Typed as Object, it accepts any value, so readers must cast it or check its runtime
        ''' type.
        ''' </summary>
        Public Property Liquid As Object
        Public Property Xpos As String
    End Class
#End Region
End Class
