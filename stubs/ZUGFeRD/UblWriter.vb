' Stand-in for the s2industries.ZUGFeRD library: writes an InvoiceDescriptor as a UBL 2.1 Invoice,
' or CreditNote for a credit note.

Friend Module UblWriter
    Friend Function Write(d As InvoiceDescriptor, version As ZUGFeRDVersion, profile As Profile) As XDocument
        Dim credit As Boolean = d.Type = InvoiceType.CreditNote
        Dim kind As String = If(credit, "CreditNote", "Invoice")
        Dim root As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:" & kind & "-2"
        Dim currency As String = Code(d.Currency)
        ' As in the CII writer, Decimal amounts and quantities come out with the scale they hold
        ' rather than the library's fixed decimal places. An attachment always gets mimeCode
        ' "application/pdf" here, where the library derives it from the file name.
        Return <?xml version="1.0" encoding="utf-8"?>
               <<%= root + kind %>>
                   <cbc:CustomizationID><%= GuidelineID(version, profile) %></cbc:CustomizationID>
                   <%= Opt(<cbc:ProfileID/>, d.BusinessProcess) %>
                   <cbc:ID><%= d.InvoiceNo %></cbc:ID>
                   <%= Opt(<cbc:IssueDate/>, UblDate(d.InvoiceDate)) %>
                   <%= If(credit, Nothing, Opt(<cbc:DueDate/>, UblDate(d.PaymentTerms.FirstOrDefault()?.DueDate))) %>
                   <<%= GetXmlNamespace(cbc) + (kind & "TypeCode") %>><%= Code(d.Type) %></>
                   <%= From n In d.Notes Select <cbc:Note><%= If(n.SubjectCode.HasValue, "#" & Code(n.SubjectCode) & "#", "") & n.Content %></cbc:Note> %>
                   <cbc:DocumentCurrencyCode><%= currency %></cbc:DocumentCurrencyCode>
                   <%= Opt(<cbc:BuyerReference/>, d.ReferenceOrderNo) %>
                   <%= If(d.OrderNo Is Nothing AndAlso d.SellerOrderReferencedDocument Is Nothing, Nothing,
                       <cac:OrderReference>
                           <cbc:ID><%= If(d.OrderNo, "NA") %></cbc:ID>
                           <%= Opt(<cbc:SalesOrderID/>, d.SellerOrderReferencedDocument?.ID) %>
                       </cac:OrderReference>) %>
                   <%= Opt(<cac:BillingReference/>, Opt(<cac:InvoiceDocumentReference/>, Opt(<cbc:ID/>, d.InvoiceReferencedDocumentID))) %>
                   <%= From a In d.AdditionalReferencedDocuments Select
                       <cac:AdditionalDocumentReference>
                           <cbc:ID schemeID=<%= If(a.ReferenceTypeCode.HasValue, Code(a.ReferenceTypeCode), Nothing) %>><%= a.ID %></cbc:ID>
                           <%= Opt(<cbc:IssueDate/>, UblDate(a.IssueDate)) %>
                           <cbc:DocumentTypeCode><%= Code(a.TypeCode) %></cbc:DocumentTypeCode>
                           <%= Opt(<cbc:DocumentDescription/>, a.Name) %>
                           <%= If(a.AttachmentBinaryObject Is Nothing, Nothing,
                               <cac:Attachment>
                                   <cbc:EmbeddedDocumentBinaryObject mimeCode="application/pdf" filename=<%= a.Filename %>><%= Convert.ToBase64String(a.AttachmentBinaryObject) %></cbc:EmbeddedDocumentBinaryObject>
                               </cac:Attachment>) %>
                       </cac:AdditionalDocumentReference> %>
                   <cac:AccountingSupplierParty><%= Party(d.Seller) %></cac:AccountingSupplierParty>
                   <cac:AccountingCustomerParty><%= Party(d.Buyer) %></cac:AccountingCustomerParty>
                   <%= Opt(<cac:Delivery/>, Opt(<cbc:ActualDeliveryDate/>, UblDate(d.ActualDeliveryDate))) %>
                   <%= From b In d.CreditorBankAccounts Select
                       <cac:PaymentMeans>
                           <cbc:PaymentMeansCode name=<%= d.PaymentMeansInformation %>><%= Code(d.PaymentMeansTypeCode) %></cbc:PaymentMeansCode>
                           <cac:PayeeFinancialAccount>
                               <cbc:ID><%= b.IBAN %></cbc:ID>
                               <%= Opt(<cbc:Name/>, b.Name) %>
                               <%= Opt(<cac:FinancialInstitutionBranch/>, Opt(<cbc:ID/>, b.BIC)) %>
                           </cac:PayeeFinancialAccount>
                       </cac:PaymentMeans> %>
                   <%= From p In d.PaymentTerms Select Opt(<cac:PaymentTerms/>, Opt(<cbc:Note/>, p.Description)) %>
                   <%= From a In d.TradeAllowanceCharges Select AllowanceCharge(a) %>
                   <cac:TaxTotal>
                       <cbc:TaxAmount currencyID=<%= currency %>><%= d.TaxTotalAmount %></cbc:TaxAmount>
                       <%= From t In d.Taxes Select
                           <cac:TaxSubtotal>
                               <cbc:TaxableAmount currencyID=<%= currency %>><%= t.BasisAmount %></cbc:TaxableAmount>
                               <cbc:TaxAmount currencyID=<%= currency %>><%= t.TaxAmount %></cbc:TaxAmount>
                               <%= TaxCategory(<cac:TaxCategory/>, t.CategoryCode, t.Percent, t.TypeCode, t.ExemptionReason) %>
                           </cac:TaxSubtotal> %>
                   </cac:TaxTotal>
                   <cac:LegalMonetaryTotal>
                       <cbc:LineExtensionAmount currencyID=<%= currency %>><%= d.LineTotalAmount %></cbc:LineExtensionAmount>
                       <cbc:TaxExclusiveAmount currencyID=<%= currency %>><%= d.TaxBasisAmount %></cbc:TaxExclusiveAmount>
                       <cbc:TaxInclusiveAmount currencyID=<%= currency %>><%= d.GrandTotalAmount %></cbc:TaxInclusiveAmount>
                       <cbc:AllowanceTotalAmount currencyID=<%= currency %>><%= d.AllowanceTotalAmount %></cbc:AllowanceTotalAmount>
                       <cbc:ChargeTotalAmount currencyID=<%= currency %>><%= d.ChargeTotalAmount %></cbc:ChargeTotalAmount>
                       <cbc:PrepaidAmount currencyID=<%= currency %>><%= d.TotalPrepaidAmount %></cbc:PrepaidAmount>
                       <cbc:PayableAmount currencyID=<%= currency %>><%= d.DuePayableAmount %></cbc:PayableAmount>
                   </cac:LegalMonetaryTotal>
                   <%= From l In d.TradeLineItems Select
                       <<%= GetXmlNamespace(cac) + (kind & "Line") %>>
                           <cbc:ID><%= l.LineID %></cbc:ID>
                           <<%= GetXmlNamespace(cbc) + If(credit, "CreditedQuantity", "InvoicedQuantity") %> unitCode=<%= Code(l.UnitCode) %>><%= l.BilledQuantity %></>
                           <cbc:LineExtensionAmount currencyID=<%= currency %>><%= l.LineTotalAmount %></cbc:LineExtensionAmount>
                           <%= From a In l.TradeAllowanceCharges Select AllowanceCharge(a) %>
                           <cac:Item>
                               <%= Opt(<cbc:Description/>, l.Description) %>
                               <cbc:Name><%= l.Name %></cbc:Name>
                               <%= Opt(<cac:SellersItemIdentification/>, Opt(<cbc:ID/>, l.SellerAssignedID)) %>
                               <%= TaxCategory(<cac:ClassifiedTaxCategory/>, l.TaxCategoryCode, l.TaxPercent, l.TaxType) %>
                               <%= From c In l.ProductCharacteristics Select
                                   <cac:AdditionalItemProperty>
                                       <cbc:Name><%= c.Description %></cbc:Name>
                                       <cbc:Value><%= c.Value %></cbc:Value>
                                   </cac:AdditionalItemProperty> %>
                           </cac:Item>
                           <cac:Price>
                               <cbc:PriceAmount currencyID=<%= currency %>><%= l.NetUnitPrice %></cbc:PriceAmount>
                               <cbc:BaseQuantity unitCode=<%= Code(l.UnitCode) %>><%= l.UnitQuantity %></cbc:BaseQuantity>
                           </cac:Price>
                       </> %>
               </>
    End Function

    Private Function UblDate(value As Date?) As String
        Return If(value.HasValue, value.Value.ToString("yyyy-MM-dd"), Nothing)
    End Function

    Private Function TaxCategory(element As XElement, category As TaxCategoryCodes, percent As Decimal, type As TaxTypes, Optional exemptionReason As String = Nothing) As XElement
        element.Add(<cbc:ID><%= Code(category) %></cbc:ID>,
                    <cbc:Percent><%= percent %></cbc:Percent>,
                    Opt(<cbc:TaxExemptionReason/>, exemptionReason),
                    <cac:TaxScheme><cbc:ID><%= Code(type) %></cbc:ID></cac:TaxScheme>)
        Return element
    End Function

    Private Function Party(p As Party) As XElement
        Return <cac:Party>
                   <%= Opt(<cbc:EndpointID schemeID=<%= Code(p.ElectronicAddressScheme) %>/>, p.ElectronicAddress) %>
                   <%= Opt(<cac:PartyIdentification/>, Opt(<cbc:ID/>, p.ID?.ID)) %>
                   <cac:PartyName><cbc:Name><%= p.Name %></cbc:Name></cac:PartyName>
                   <cac:PostalAddress>
                       <%= Opt(<cbc:StreetName/>, p.Street) %>
                       <%= Opt(<cbc:CityName/>, p.City) %>
                       <%= Opt(<cbc:PostalZone/>, p.Postcode) %>
                       <cac:Country><cbc:IdentificationCode><%= Code(p.Country) %></cbc:IdentificationCode></cac:Country>
                   </cac:PostalAddress>
                   <%= From t In p.TaxRegistrations Select
                       <cac:PartyTaxScheme>
                           <cbc:CompanyID><%= t.No %></cbc:CompanyID>
                           <cac:TaxScheme><cbc:ID><%= If(t.Scheme = TaxRegistrationSchemeID.VA, "VAT", Code(t.Scheme)) %></cbc:ID></cac:TaxScheme>
                       </cac:PartyTaxScheme> %>
                   <cac:PartyLegalEntity><cbc:RegistrationName><%= p.Name %></cbc:RegistrationName></cac:PartyLegalEntity>
                   <%= If(p.ContactName Is Nothing, Nothing,
                       <cac:Contact>
                           <%= Opt(<cbc:Name/>, p.ContactName) %>
                           <%= Opt(<cbc:Telephone/>, p.Phone) %>
                           <%= Opt(<cbc:Telefax/>, p.Fax) %>
                           <%= Opt(<cbc:ElectronicMail/>, p.Email) %>
                       </cac:Contact>) %>
               </cac:Party>
    End Function

    Private Function AllowanceCharge(a As TradeAllowanceCharge) As XElement
        Return <cac:AllowanceCharge>
                   <cbc:ChargeIndicator><%= a.ChargeIndicator %></cbc:ChargeIndicator>
                   <%= Opt(<cbc:AllowanceChargeReasonCode/>, a.ReasonCode) %>
                   <%= Opt(<cbc:AllowanceChargeReason/>, a.Reason) %>
                   <%= Opt(<cbc:MultiplierFactorNumeric/>, a.ChargePercentage) %>
                   <cbc:Amount currencyID=<%= Code(a.Currency) %>><%= a.ActualAmount %></cbc:Amount>
                   <cbc:BaseAmount currencyID=<%= Code(a.Currency) %>><%= a.BasisAmount %></cbc:BaseAmount>
                   <%= If(a.TaxCategoryCode Is Nothing, Nothing, TaxCategory(<cac:TaxCategory/>, a.TaxCategoryCode, a.TaxPercent, a.TaxType)) %>
               </cac:AllowanceCharge>
    End Function
End Module
