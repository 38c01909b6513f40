' Stand-in for the s2industries.ZUGFeRD library: the code lists RalleTor uses, with just the
' members it uses, and the helpers that both writers share.

Public Enum CurrencyCodes
    EUR
End Enum

Public Enum InvoiceType
    Invoice
    CreditNote
End Enum

Public Enum AdditionalReferencedDocumentTypeCode
    InvoiceDataSheet
    ReferenceDocument
End Enum

Public Enum ReferenceTypeCodes
    Invoice_object_identifier
    Application_specific_type_or_version
    License_order_number
End Enum

Public Enum SubjectCodes
    AAK
End Enum

Public Enum ElectronicAddressSchemeIdentifiers
    EmailAddress
End Enum

Public Enum TaxRegistrationSchemeID
    Unknown
    VA
    FC
End Enum

Public Enum PaymentMeansTypeCodes
    SEPACreditTransfer
End Enum

Public Enum TaxTypes
    VAT
End Enum

Public Enum TaxCategoryCodes
    S
    E
    AE
End Enum

Public Enum AllowanceReasonCodes
    DiscountsAndRebates
End Enum

Public Enum QuantityCodes
    None
    One
    Hour
    Minute_UK_hours
    MilliliteL
    Litre
    Kilogram
    Gram
End Enum

Public Enum CountryCodes
    AT
    BE
    CZ
    DE
    DK
    ES
    FR
    IT
    LU
    NL
    PL
End Enum

Public Enum Profile
    Basic
    Comfort
    XRechnung
End Enum

Public Enum ZUGFeRDVersion
    Version1
    Version20
    Version23
End Enum

Public Enum ZUGFeRDFormats
    CII
    UBL
End Enum

Friend Module Codes
    ' The members whose name is not the code they stand for; every other member is written as its name.
    Private ReadOnly CodeOf As New Dictionary(Of String, String) From {
        {"Invoice", "380"}, {"CreditNote", "381"}, {"InvoiceDataSheet", "130"}, {"ReferenceDocument", "916"},
        {"SEPACreditTransfer", "58"}, {"DiscountsAndRebates", "95"}, {"EmailAddress", "EM"},
        {"One", "C62"}, {"Hour", "HUR"}, {"Minute_UK_hours", "MIN"}, {"MilliliteL", "MLT"},
        {"Litre", "LTR"}, {"Kilogram", "KGM"}, {"Gram", "GRM"}}

    Friend Function Code(value As Object) As String
        Dim name As String = value.ToString
        Return If(CodeOf.ContainsKey(name), CodeOf(name), name)
    End Function

    ''' <summary>
    ''' The element with the value added, an enum member as its code; Nothing for no value or "",
    ''' so that an element wrapping another that is left out is left out too.
    ''' </summary>
    Friend Function Opt(element As XElement, value As Object) As XElement
        If value Is Nothing OrElse value.Equals("") Then Return Nothing
        element.Add(If(TypeOf value Is [Enum], Code(value), value))
        Return element
    End Function

    Friend Function GuidelineID(version As ZUGFeRDVersion, profile As Profile) As String
        If version = ZUGFeRDVersion.Version1 Then Return "urn:ferd:CrossIndustryDocument:invoice:1p0:" & profile.ToString.ToLower
        Select Case profile
            Case Profile.Basic
                Return "urn:cen.eu:en16931:2017#compliant#urn:factur-x.eu:1p0:basic"
            Case Profile.Comfort
                Return "urn:cen.eu:en16931:2017"
            Case Else
                Return "urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0"
        End Select
    End Function
End Module
