' Stand-in for the s2industries.ZUGFeRD library: the invoice that RalleTor fills, written by Save
' as CII (CiiWriter.vb) or UBL (UblWriter.vb) XML. Only the members that RalleTor uses.

Public Class InvoiceDescriptor
    Public InvoiceNo As String
    Public InvoiceDate As Date?
    Public Currency As CurrencyCodes
    Public Type As InvoiceType
    Public SellerOrderReferencedDocument As SellerOrderReferencedDocument
    Public ActualDeliveryDate As Date?
    Public BusinessProcess As String
    Public Seller As New Party
    Public Buyer As New Party
    Public CreditorBankAccounts As New List(Of BankAccount)
    Public ReferenceOrderNo, OrderNo, InvoiceReferencedDocumentID As String
    Public LineTotalAmount, ChargeTotalAmount, AllowanceTotalAmount, TaxBasisAmount, TaxTotalAmount, GrandTotalAmount, TotalPrepaidAmount, DuePayableAmount As Decimal
    Public Taxes As New List(Of Tax)
    Public PaymentTerms As New List(Of PaymentTerms)
    Public IsTest As Boolean
    Public Notes As New List(Of Note)
    Public AdditionalReferencedDocuments As New List(Of AdditionalReferencedDocument)
    Public PaymentMeansTypeCode As PaymentMeansTypeCodes
    Public PaymentMeansInformation As String
    Public TradeAllowanceCharges As New List(Of TradeAllowanceCharge)
    Public TradeLineItems As New List(Of TradeLineItem)

    Public Shared Function CreateInvoice(invoiceNo As String, invoiceDate As Date?, currency As CurrencyCodes) As InvoiceDescriptor
        Return New InvoiceDescriptor With {.InvoiceNo = invoiceNo, .InvoiceDate = invoiceDate, .Currency = currency}
    End Function

    Public Sub AddInvoiceReferencedDocument(id As String)
        InvoiceReferencedDocumentID = id
    End Sub

    Public Sub AddAdditionalReferencedDocument(id As String, typeCode As AdditionalReferencedDocumentTypeCode, issueDate As Date?, name As String, referenceTypeCode As ReferenceTypeCodes?, Optional attachmentBinaryObject As Byte() = Nothing, Optional filename As String = Nothing)
        AdditionalReferencedDocuments.Add(New AdditionalReferencedDocument With {.ID = id, .TypeCode = typeCode, .IssueDate = issueDate, .Name = name, .ReferenceTypeCode = referenceTypeCode, .AttachmentBinaryObject = attachmentBinaryObject, .Filename = filename})
    End Sub

    Public Sub SetSeller(name As String, postcode As String, city As String, street As String, country As CountryCodes)
        Seller = New Party With {.Name = name, .Postcode = postcode, .City = city, .Street = street, .Country = country}
    End Sub

    Public Sub SetSellerContact(name As String, orgunit As String, emailAddress As String, phoneno As String, faxno As String)
        Seller.SetContact(name, orgunit, emailAddress, phoneno, faxno)
    End Sub

    Public Sub SetSellerElectronicAddress(address As String, scheme As ElectronicAddressSchemeIdentifiers)
        Seller.ElectronicAddress = address
        Seller.ElectronicAddressScheme = scheme
    End Sub

    Public Sub AddSellerTaxRegistration(no As String, scheme As TaxRegistrationSchemeID)
        Seller.TaxRegistrations.Add((no, scheme))
    End Sub

    ' RalleTor passes no global ID of the buyer.
    Public Sub SetBuyer(name As String, postcode As String, city As String, street As String, country As CountryCodes, id As String, Optional globalID As GlobalID = Nothing)
        ' The globalID argument is dropped and only id is stored, as the buyer's ID; the library
        ' also keeps the global ID on the buyer.
        Buyer = New Party With {.Name = name, .Postcode = postcode, .City = city, .Street = street, .Country = country, .ID = New GlobalID With {.ID = id}}
    End Sub

    Public Sub SetBuyerContact(name As String, Optional orgunit As String = "", Optional emailAddress As String = "", Optional phoneno As String = "", Optional faxno As String = "")
        Buyer.SetContact(name, orgunit, emailAddress, phoneno, faxno)
    End Sub

    Public Sub SetBuyerElectronicAddress(address As String, scheme As ElectronicAddressSchemeIdentifiers)
        Buyer.ElectronicAddress = address
        Buyer.ElectronicAddressScheme = scheme
    End Sub

    Public Sub AddBuyerTaxRegistration(no As String, scheme As TaxRegistrationSchemeID)
        Buyer.TaxRegistrations.Add((no, scheme))
    End Sub

    Public Sub SetPaymentMeans(paymentCode As PaymentMeansTypeCodes, Optional information As String = "")
        PaymentMeansTypeCode = paymentCode
        PaymentMeansInformation = information
    End Sub

    Public Sub AddNote(content As String, Optional subjectCode As SubjectCodes? = Nothing)
        Notes.Add(New Note With {.Content = content, .SubjectCode = subjectCode})
    End Sub

    Public Sub AddTradeAllowanceCharge(isDiscount As Boolean, basisAmount As Decimal, currency As CurrencyCodes, actualAmount As Decimal, reason As String, taxTypeCode As TaxTypes, taxCategoryCode As TaxCategoryCodes, taxPercent As Decimal)
        TradeAllowanceCharges.Add(New TradeAllowanceCharge With {.ChargeIndicator = Not isDiscount, .BasisAmount = basisAmount, .Currency = currency, .ActualAmount = actualAmount, .Reason = reason, .TaxType = taxTypeCode, .TaxCategoryCode = taxCategoryCode, .TaxPercent = taxPercent})
    End Sub

    ' RalleTor leaves the exemption reason code and the tax point date empty.
    Public Sub AddApplicableTradeTax(basisAmount As Decimal, percent As Decimal, taxAmount As Decimal, typeCode As TaxTypes, categoryCode As TaxCategoryCodes, Optional exemptionReasonCode As String = Nothing, Optional taxPointDate As Date? = Nothing, Optional exemptionReason As String = Nothing)
        ' exemptionReasonCode and taxPointDate never reach the Tax, so neither writer can emit
        ' them; the library stores both on the tax it adds.
        Taxes.Add(New Tax With {.BasisAmount = basisAmount, .Percent = percent, .TaxAmount = taxAmount, .TypeCode = typeCode, .CategoryCode = categoryCode, .ExemptionReason = exemptionReason})
    End Sub

    Public Function AddTradeLineItem(name As String) As TradeLineItem
        Dim item As New TradeLineItem With {.LineID = TradeLineItems.Count + 1, .Name = name}
        TradeLineItems.Add(item)
        Return item
    End Function

    Public Sub Save(fileName As String, version As ZUGFeRDVersion, profile As Profile, format As ZUGFeRDFormats)
        Dim doc As XDocument = If(format = ZUGFeRDFormats.UBL, UblWriter.Write(Me, version, profile), CiiWriter.Write(Me, version, profile))
        ' Each literal declares the prefixes it uses; the file declares them once, at its root.
        For Each declaration In doc.Descendants.Attributes.Where(Function(a) a.IsNamespaceDeclaration).ToList
            declaration.Remove()
            doc.Root.SetAttributeValue(declaration.Name, declaration.Value)
        Next
        doc.Save(fileName)
    End Sub
End Class

Public Class Party
    Public ID As GlobalID
    Public Name, Postcode, City, Street As String
    Public Country As CountryCodes
    Public ContactName, OrgUnit, Email, Phone, Fax As String
    Public ElectronicAddress As String
    Public ElectronicAddressScheme As ElectronicAddressSchemeIdentifiers
    Public TaxRegistrations As New List(Of (No As String, Scheme As TaxRegistrationSchemeID))

    Friend Sub SetContact(name As String, orgunit As String, emailAddress As String, phoneno As String, faxno As String)
        ContactName = name
        OrgUnit = orgunit
        Email = emailAddress
        Phone = phoneno
        Fax = faxno
    End Sub
End Class

Public Class GlobalID
    Public ID As String
End Class

Public Class SellerOrderReferencedDocument
    Public ID As String
End Class

Public Class BankAccount
    Public IBAN, BIC, BankName, Bankleitzahl, Name As String
End Class

Public Class PaymentTerms
    Public DueDate As Date?
    Public Description As String
End Class

Public Class Note
    Public Content As String
    Public SubjectCode As SubjectCodes?
End Class

Public Class AdditionalReferencedDocument
    Public ID, Name, Filename As String
    Public TypeCode As AdditionalReferencedDocumentTypeCode
    Public IssueDate As Date?
    Public ReferenceTypeCode As ReferenceTypeCodes?
    Public AttachmentBinaryObject As Byte()
End Class

Public Class Tax
    Public BasisAmount, Percent, TaxAmount As Decimal
    Public TypeCode As TaxTypes
    Public CategoryCode As TaxCategoryCodes
    Public ExemptionReason As String
End Class

''' <summary>
''' A document allowance carries its tax category; a line allowance its percent and reason code.
''' </summary>
Public Class TradeAllowanceCharge
    Public ChargeIndicator As Boolean
    Public Currency As CurrencyCodes
    Public BasisAmount, ActualAmount As Decimal
    Public ChargePercentage As Decimal?
    Public Reason As String
    Public ReasonCode As AllowanceReasonCodes?
    Public TaxType As TaxTypes
    Public TaxCategoryCode As TaxCategoryCodes?
    Public TaxPercent As Decimal
End Class

Public Class AssociatedDocument
    Public Notes As New List(Of Note)
End Class

Public Class TradeLineItem
    Public LineID As Integer
    Public SellerAssignedID, Name, Description As String
    Public BilledQuantity, UnitQuantity, NetUnitPrice, LineTotalAmount, TaxPercent As Decimal
    Public UnitCode As QuantityCodes
    Public TaxType As TaxTypes
    Public TaxCategoryCode As TaxCategoryCodes
    Public AssociatedDocument As New AssociatedDocument
    Public TradeAllowanceCharges As New List(Of TradeAllowanceCharge)
    Public ProductCharacteristics As New List(Of (Description As String, Value As String))

    Public Sub AddSpecifiedTradeAllowance(currency As CurrencyCodes, basisAmount As Decimal, actualAmount As Decimal, chargePercentage As Decimal, reason As String, reasonCode As AllowanceReasonCodes)
        TradeAllowanceCharges.Add(New TradeAllowanceCharge With {.Currency = currency, .BasisAmount = basisAmount, .ActualAmount = actualAmount, .ChargePercentage = chargePercentage, .Reason = reason, .ReasonCode = reasonCode})
    End Sub

    Public Sub AddApplicableProductCharacteristic(description As String, value As String)
        ProductCharacteristics.Add((description, value))
    End Sub
End Class
