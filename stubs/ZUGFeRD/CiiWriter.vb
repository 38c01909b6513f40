' Stand-in for the s2industries.ZUGFeRD library: writes an InvoiceDescriptor as UN/CEFACT Cross
' Industry Invoice (D16B); for ZUGFeRD 1 the same body goes under the root of its 1.0 namespace.

Friend Module CiiWriter
    Private ReadOnly Ferd As XNamespace = "urn:ferd:CrossIndustryDocument:invoice:1p0"

    Friend Function Write(d As InvoiceDescriptor, version As ZUGFeRDVersion, profile As Profile) As XDocument
        ' Amounts, quantities and percents go in as Decimal values, which LINQ to XML writes with
        ' the scale the value holds (19D gives "19", 19.00D gives "19.00"); the library formats
        ' them to a fixed number of decimal places. An attachment always gets mimeCode
        ' "application/pdf" here, while the library derives the mime code from the file name.
        Dim doc As XDocument =
            <?xml version="1.0" encoding="utf-8"?>
            <rsm:CrossIndustryInvoice>
                <rsm:ExchangedDocumentContext>
                    <ram:TestIndicator><udt:Indicator><%= d.IsTest %></udt:Indicator></ram:TestIndicator>
                    <%= Opt(<ram:BusinessProcessSpecifiedDocumentContextParameter/>, Opt(<ram:ID/>, d.BusinessProcess)) %>
                    <ram:GuidelineSpecifiedDocumentContextParameter><ram:ID><%= GuidelineID(version, profile) %></ram:ID></ram:GuidelineSpecifiedDocumentContextParameter>
                </rsm:ExchangedDocumentContext>
                <rsm:ExchangedDocument>
                    <ram:ID><%= d.InvoiceNo %></ram:ID>
                    <ram:TypeCode><%= Code(d.Type) %></ram:TypeCode>
                    <%= DateElement(<ram:IssueDateTime/>, d.InvoiceDate) %>
                    <%= From n In d.Notes Select <ram:IncludedNote><ram:Content><%= n.Content %></ram:Content><%= Opt(<ram:SubjectCode/>, n.SubjectCode) %></ram:IncludedNote> %>
                </rsm:ExchangedDocument>
                <rsm:SupplyChainTradeTransaction>
                    <%= From l In d.TradeLineItems Select Line(l) %>
                    <ram:ApplicableHeaderTradeAgreement>
                        <%= Opt(<ram:BuyerReference/>, d.ReferenceOrderNo) %>
                        <%= TradeParty(<ram:SellerTradeParty/>, d.Seller) %>
                        <%= TradeParty(<ram:BuyerTradeParty/>, d.Buyer) %>
                        <%= Opt(<ram:SellerOrderReferencedDocument/>, Opt(<ram:IssuerAssignedID/>, d.SellerOrderReferencedDocument?.ID)) %>
                        <%= Opt(<ram:BuyerOrderReferencedDocument/>, Opt(<ram:IssuerAssignedID/>, d.OrderNo)) %>
                        <%= From a In d.AdditionalReferencedDocuments Select
                            <ram:AdditionalReferencedDocument>
                                <ram:IssuerAssignedID><%= a.ID %></ram:IssuerAssignedID>
                                <ram:TypeCode><%= Code(a.TypeCode) %></ram:TypeCode>
                                <%= Opt(<ram:Name/>, a.Name) %>
                                <%= If(a.AttachmentBinaryObject Is Nothing, Nothing,
                                    <ram:AttachmentBinaryObject mimeCode="application/pdf" filename=<%= a.Filename %>><%= Convert.ToBase64String(a.AttachmentBinaryObject) %></ram:AttachmentBinaryObject>) %>
                                <%= Opt(<ram:ReferenceTypeCode/>, a.ReferenceTypeCode) %>
                                <%= DateElement(<ram:FormattedIssueDateTime/>, a.IssueDate, GetXmlNamespace(qdt)) %>
                            </ram:AdditionalReferencedDocument> %>
                    </ram:ApplicableHeaderTradeAgreement>
                    <ram:ApplicableHeaderTradeDelivery>
                        <%= Opt(<ram:ActualDeliverySupplyChainEvent/>, DateElement(<ram:OccurrenceDateTime/>, d.ActualDeliveryDate)) %>
                    </ram:ApplicableHeaderTradeDelivery>
                    <ram:ApplicableHeaderTradeSettlement>
                        <ram:InvoiceCurrencyCode><%= Code(d.Currency) %></ram:InvoiceCurrencyCode>
                        <%= From b In d.CreditorBankAccounts Select
                            <ram:SpecifiedTradeSettlementPaymentMeans>
                                <ram:TypeCode><%= Code(d.PaymentMeansTypeCode) %></ram:TypeCode>
                                <%= Opt(<ram:Information/>, d.PaymentMeansInformation) %>
                                <ram:PayeePartyCreditorFinancialAccount>
                                    <ram:IBANID><%= b.IBAN %></ram:IBANID>
                                    <%= Opt(<ram:AccountName/>, b.Name) %>
                                </ram:PayeePartyCreditorFinancialAccount>
                                <%= Opt(<ram:PayeeSpecifiedCreditorFinancialInstitution/>, Opt(<ram:BICID/>, b.BIC)) %>
                            </ram:SpecifiedTradeSettlementPaymentMeans> %>
                        <%= From t In d.Taxes Select
                            <ram:ApplicableTradeTax>
                                <ram:CalculatedAmount><%= t.TaxAmount %></ram:CalculatedAmount>
                                <ram:TypeCode><%= Code(t.TypeCode) %></ram:TypeCode>
                                <%= Opt(<ram:ExemptionReason/>, t.ExemptionReason) %>
                                <ram:BasisAmount><%= t.BasisAmount %></ram:BasisAmount>
                                <ram:CategoryCode><%= Code(t.CategoryCode) %></ram:CategoryCode>
                                <ram:RateApplicablePercent><%= t.Percent %></ram:RateApplicablePercent>
                            </ram:ApplicableTradeTax> %>
                        <%= From a In d.TradeAllowanceCharges Select AllowanceCharge(a) %>
                        <%= From p In d.PaymentTerms Select
                            <ram:SpecifiedTradePaymentTerms>
                                <%= Opt(<ram:Description/>, p.Description) %>
                                <%= DateElement(<ram:DueDateDateTime/>, p.DueDate) %>
                            </ram:SpecifiedTradePaymentTerms> %>
                        <ram:SpecifiedTradeSettlementHeaderMonetarySummation>
                            <ram:LineTotalAmount><%= d.LineTotalAmount %></ram:LineTotalAmount>
                            <ram:ChargeTotalAmount><%= d.ChargeTotalAmount %></ram:ChargeTotalAmount>
                            <ram:AllowanceTotalAmount><%= d.AllowanceTotalAmount %></ram:AllowanceTotalAmount>
                            <ram:TaxBasisTotalAmount><%= d.TaxBasisAmount %></ram:TaxBasisTotalAmount>
                            <ram:TaxTotalAmount currencyID=<%= Code(d.Currency) %>><%= d.TaxTotalAmount %></ram:TaxTotalAmount>
                            <ram:GrandTotalAmount><%= d.GrandTotalAmount %></ram:GrandTotalAmount>
                            <ram:TotalPrepaidAmount><%= d.TotalPrepaidAmount %></ram:TotalPrepaidAmount>
                            <ram:DuePayableAmount><%= d.DuePayableAmount %></ram:DuePayableAmount>
                        </ram:SpecifiedTradeSettlementHeaderMonetarySummation>
                        <%= Opt(<ram:InvoiceReferencedDocument/>, Opt(<ram:IssuerAssignedID/>, d.InvoiceReferencedDocumentID)) %>
                    </ram:ApplicableHeaderTradeSettlement>
                </rsm:SupplyChainTradeTransaction>
            </rsm:CrossIndustryInvoice>
        ' For ZUGFeRD 1 only the root and the rsm elements move to the 1.0 namespace, and every
        ' ram, udt and qdt element keeps its D16B name and namespace. The library instead writes
        ' the 1.0 schema's own element names and namespaces, such as HeaderExchangedDocument and
        ' SpecifiedSupplyChainTradeTransaction.
        If version = ZUGFeRDVersion.Version1 Then
            For Each element In doc.Root.DescendantsAndSelf.Where(Function(e) e.Name.Namespace = GetXmlNamespace(rsm))
                element.Name = Ferd + element.Name.LocalName
            Next
            doc.Root.Name = Ferd + "CrossIndustryDocument"
            doc.Root.SetAttributeValue(XNamespace.Xmlns + "rsm", Ferd.NamespaceName)
        End If
        Return doc
    End Function

    ''' <summary>
    ''' The element holding the date as format 102 (yyyyMMdd); Nothing for no date.
    ''' </summary>
    Private Function DateElement(element As XElement, value As Date?, Optional ns As XNamespace = Nothing) As XElement
        If Not value.HasValue Then Return Nothing
        element.Add(<<%= If(ns, GetXmlNamespace(udt)) + "DateTimeString" %> format="102"><%= value.Value.ToString("yyyyMMdd") %></>)
        Return element
    End Function

    Private Function TradeParty(element As XElement, p As Party) As XElement
        element.Add(Opt(<ram:ID/>, p.ID?.ID),
                    <ram:Name><%= p.Name %></ram:Name>,
                    If(p.ContactName Is Nothing, Nothing,
                        <ram:DefinedTradeContact>
                            <%= Opt(<ram:PersonName/>, p.ContactName) %>
                            <%= Opt(<ram:DepartmentName/>, p.OrgUnit) %>
                            <%= Opt(<ram:TelephoneUniversalCommunication/>, Opt(<ram:CompleteNumber/>, p.Phone)) %>
                            <%= Opt(<ram:FaxUniversalCommunication/>, Opt(<ram:CompleteNumber/>, p.Fax)) %>
                            <%= Opt(<ram:EmailURIUniversalCommunication/>, Opt(<ram:URIID/>, p.Email)) %>
                        </ram:DefinedTradeContact>),
                    <ram:PostalTradeAddress>
                        <%= Opt(<ram:PostcodeCode/>, p.Postcode) %>
                        <%= Opt(<ram:LineOne/>, p.Street) %>
                        <%= Opt(<ram:CityName/>, p.City) %>
                        <ram:CountryID><%= Code(p.Country) %></ram:CountryID>
                    </ram:PostalTradeAddress>,
                    Opt(<ram:URIUniversalCommunication/>, Opt(<ram:URIID schemeID=<%= Code(p.ElectronicAddressScheme) %>/>, p.ElectronicAddress)),
                    From t In p.TaxRegistrations Select <ram:SpecifiedTaxRegistration><ram:ID schemeID=<%= Code(t.Scheme) %>><%= t.No %></ram:ID></ram:SpecifiedTaxRegistration>)
        Return element
    End Function

    Private Function AllowanceCharge(a As TradeAllowanceCharge) As XElement
        Return <ram:SpecifiedTradeAllowanceCharge>
                   <ram:ChargeIndicator><udt:Indicator><%= a.ChargeIndicator %></udt:Indicator></ram:ChargeIndicator>
                   <%= Opt(<ram:CalculationPercent/>, a.ChargePercentage) %>
                   <ram:BasisAmount><%= a.BasisAmount %></ram:BasisAmount>
                   <ram:ActualAmount><%= a.ActualAmount %></ram:ActualAmount>
                   <%= Opt(<ram:ReasonCode/>, a.ReasonCode) %>
                   <%= Opt(<ram:Reason/>, a.Reason) %>
                   <%= If(a.TaxCategoryCode Is Nothing, Nothing,
                       <ram:CategoryTradeTax>
                           <ram:TypeCode><%= Code(a.TaxType) %></ram:TypeCode>
                           <ram:CategoryCode><%= Code(a.TaxCategoryCode) %></ram:CategoryCode>
                           <ram:RateApplicablePercent><%= a.TaxPercent %></ram:RateApplicablePercent>
                       </ram:CategoryTradeTax>) %>
               </ram:SpecifiedTradeAllowanceCharge>
    End Function

    Private Function Line(l As TradeLineItem) As XElement
        Return <ram:IncludedSupplyChainTradeLineItem>
                   <ram:AssociatedDocumentLineDocument><ram:LineID><%= l.LineID %></ram:LineID></ram:AssociatedDocumentLineDocument>
                   <ram:SpecifiedTradeProduct>
                       <%= Opt(<ram:SellerAssignedID/>, l.SellerAssignedID) %>
                       <ram:Name><%= l.Name %></ram:Name>
                       <%= Opt(<ram:Description/>, l.Description) %>
                       <%= From c In l.ProductCharacteristics Select
                           <ram:ApplicableProductCharacteristic>
                               <ram:Description><%= c.Description %></ram:Description>
                               <ram:Value><%= c.Value %></ram:Value>
                           </ram:ApplicableProductCharacteristic> %>
                   </ram:SpecifiedTradeProduct>
                   <ram:SpecifiedLineTradeAgreement>
                       <ram:NetPriceProductTradePrice>
                           <ram:ChargeAmount><%= l.NetUnitPrice %></ram:ChargeAmount>
                           <ram:BasisQuantity unitCode=<%= Code(l.UnitCode) %>><%= l.UnitQuantity %></ram:BasisQuantity>
                       </ram:NetPriceProductTradePrice>
                   </ram:SpecifiedLineTradeAgreement>
                   <ram:SpecifiedLineTradeDelivery>
                       <ram:BilledQuantity unitCode=<%= Code(l.UnitCode) %>><%= l.BilledQuantity %></ram:BilledQuantity>
                   </ram:SpecifiedLineTradeDelivery>
                   <ram:SpecifiedLineTradeSettlement>
                       <ram:ApplicableTradeTax>
                           <ram:TypeCode><%= Code(l.TaxType) %></ram:TypeCode>
                           <ram:CategoryCode><%= Code(l.TaxCategoryCode) %></ram:CategoryCode>
                           <ram:RateApplicablePercent><%= l.TaxPercent %></ram:RateApplicablePercent>
                       </ram:ApplicableTradeTax>
                       <%= From a In l.TradeAllowanceCharges Select AllowanceCharge(a) %>
                       <ram:SpecifiedTradeSettlementLineMonetarySummation>
                           <ram:LineTotalAmount><%= l.LineTotalAmount %></ram:LineTotalAmount>
                       </ram:SpecifiedTradeSettlementLineMonetarySummation>
                   </ram:SpecifiedLineTradeSettlement>
               </ram:IncludedSupplyChainTradeLineItem>
    End Function
End Module
