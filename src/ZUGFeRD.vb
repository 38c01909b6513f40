' Converts a tab-separated CSV export of an invoice or credit note into a ZUGFeRD or XRechnung XML
' file with the s2industries.ZUGFeRD library, and can embed up to two PDF files. Main parses the
' command line into Options. Run then validates the values through ParseArgs and calls
' ConvertToXML only if that succeeds; ConvertToXML reads the CSV in two passes and saves an
' InvoiceDescriptor. Module-level fields carry state between these steps: ParseArgs sets the log
' directory and the PDF names that ConvertToXML and WriteProtocol read. WriteProtocol sets the
' error text and return code that Main turns into the process exit code. GetInteger, GetDecimal
' and GetDate turn CSV fields into values and fall back to zero or today's date instead of
' failing.
Imports s2industries.ZUGFeRD
Imports CommandLine

Imports System.IO
Imports System.Text

Module ZUGFeRD
    ''' <summary>
    ''' Directory of ZUGFeRD.log. It stays empty until ParseArgs sets it to the CSV file's directory
    ''' or to the --logpfad value, so anything logged earlier, such as parse errors, goes to the
    ''' working directory.
    ''' </summary>
    Private LOGPath As String = ""
    ''' <summary>
    ''' ParseArgs first sets this to the full path given with --rechpdf so it can check that the
    ''' file exists, then reduces it to the bare file name. ConvertToXML uses it only as the
    ''' attachment name and as the sign that a PDF was given; the bytes are read from the path
    ''' passed in.
    ''' </summary>
    Private RechPDFFileName As String = ""
    ''' <summary>
    ''' Follows the same life cycle as RechPDFFileName, for the --bestpdf file.
    ''' </summary>
    Private BestPDFFileName As String = ""
    ''' <summary>
    ''' Either 0 or -1. WriteProtocol sets -1 on every ERROR message and on any failure to write the
    ''' log, and Main copies the value to the process exit code.
    ''' </summary>
    Private RetCode As Integer = 0
    ''' <summary>
    ''' Holds only the most recent error message, so when several errors are logged only the last
    ''' one reaches standard error.
    ''' </summary>
    Private ErrorMessage As String = ""

    Public Sub Main(ByVal args As String())
        RetCode = 0
        ErrorMessage = ""
        ' The German culture makes IsNumeric, CInt, CDec and Format use a comma as the decimal
        ' separator, so every amount in the CSV must use that notation, e.g. "12,50".
        System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo("de-DE", False)
        ' Automatic help and version output are switched off, so --help and any other unknown
        ' option end up in HandleParseError. Option names match regardless of case, and "--" ends
        ' option parsing.
        Dim result As ParserResult(Of Options) = New Parser(Sub([with] As ParserSettings)
                                                                [with].AutoHelp = False
                                                                [with].AutoVersion = False
                                                                [with].EnableDashDash = True
                                                                [with].CaseSensitive = False
                                                            End Sub).ParseArguments(Of Options)(args)
        ' Exactly one of Run and HandleParseError runs. Both report failure only through RetCode
        ' and ErrorMessage, which are read right after this line.
        result.WithParsed(AddressOf Run).WithNotParsed(AddressOf HandleParseError)
        ' A nonzero code is paired with the last logged message on standard error, so a caller
        ' gets both the exit code -1 and a reason.
        Environment.ExitCode = RetCode
        If (RetCode <> 0) Then Console.Error.WriteLine(ErrorMessage)
    End Sub

    ''' <summary>
    ''' Prints a German usage summary when the console is interactive. With redirected output it
    ''' logs a one-line summary as ERROR instead, which already sets RetCode; the explicit -1 at the
    ''' end covers the interactive branch.
    ''' </summary>
    Private Sub HandleParseError(ByVal errs As IEnumerable(Of [Error]))
        If Not Console.IsOutputRedirected Then
            Console.WriteLine()
            Console.WriteLine("RalleTor V. " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
            Console.WriteLine()
            Console.WriteLine("Aufruf:")
            Console.WriteLine(vbTab & "-c" & vbTab & "--csv" & vbTab & vbTab & "Die umzuwandelnde CSV-Datei")
            Console.WriteLine(vbTab & "-x" & vbTab & "--xml" & vbTab & vbTab & "Die zu erstellende XML-Datei")
            Console.WriteLine(vbTab & "[-p" & vbTab & "--profile]" & vbTab & "ZUGFeRD Profil (Basic, Comfort, XRechnung = Default)")
            Console.WriteLine(vbTab & "[-v" & vbTab & "--version]" & vbTab & "ZUGFeRD Version (1, 20, 23 = Default)")
            Console.WriteLine(vbTab & "[-f" & vbTab & "--format]" & vbTab & "ZUGFeRD Format (UBL, CII = Default)")
            Console.WriteLine(vbTab & "[-r" & vbTab & "--rechpdf]" & vbTab & "Die einzubettende Rechnungs-PDF Datei")
            Console.WriteLine(vbTab & "[-b" & vbTab & "--bestpdf]" & vbTab & "Die einzubettende Bestellungs-PDF Datei")
            Console.WriteLine(vbTab & "[-l" & vbTab & "--logpfad]" & vbTab & "Das Verzeichnis der LOG-Datei")
        Else
            ' LOGPath is still empty here, so this entry goes to ZUGFeRD.log in the working
            ' directory.
            WriteProtocol("ERROR", "Aufruf: -c|--csv CSV-Datei -x|--xml XML-Datei -p|--profile B(asic)|C(omfort)|X(Rechnung) -v|--version 1|20|23 -f|--format UBL|CII -r|--rechpdf Rechnungs-PDF -b|-bestpdf Bestellungs-PDF -l|--logpfad Verzeichnis")
        End If
        RetCode = -1
        Return
    End Sub

    ''' <summary>
    ''' Each option is a sequence, and only its first value is used. ElementAtOrDefault gives
    ''' Nothing for an empty sequence, which ParseArgs reports as a missing file or replaces with a
    ''' default.
    ''' </summary>
    Private Sub Run(ByVal opts As Options)
        Dim ZFProfile As String = opts.ZFProfile.ElementAtOrDefault(0)
        Dim ZFVersion As String = opts.ZFVersion.ElementAtOrDefault(0)
        Dim ZFFormat As String = opts.ZFFormat.ElementAtOrDefault(0)
        ' Profile, version and format go ByRef into ParseArgs, which may replace empty values with
        ' defaults. The same variables then reach ConvertToXML, so the conversion sees the
        ' validated values.
        If (ParseArgs(opts.CSVDatei.ElementAtOrDefault(0), opts.XMLDatei.ElementAtOrDefault(0), ZFProfile, ZFVersion, ZFFormat, opts.RechPDFDatei.ElementAtOrDefault(0), opts.BestPDFDatei.ElementAtOrDefault(0), opts.LOGPfad.ElementAtOrDefault(0))) Then
            ConvertToXML(opts.CSVDatei.ElementAtOrDefault(0), opts.XMLDatei.ElementAtOrDefault(0), ZFProfile, ZFVersion, ZFFormat, opts.RechPDFDatei.ElementAtOrDefault(0), opts.BestPDFDatei.ElementAtOrDefault(0))
        End If
        Return
    End Sub

    ''' <summary>
    ''' Reads the whole CSV, splits it into tab-separated rows whose first field names the record
    ''' type, and walks the rows twice. The first pass creates the descriptor from KOPF and sorts
    ''' POSITION rows into ordinary lines and discounts. The second pass fills in parties, notes,
    ''' totals, taxes, payment terms and line items. Discount rows become document-level allowances
    ''' instead of lines, and zero-rate lines are gathered into one exempt tax entry at the end.
    ''' </summary>
    Private Sub ConvertToXML(ByVal CSVDatei As String, ByVal XMLDatei As String, ByVal ZFProfile As String, ByVal ZFVersionSw As String, ByVal ZFormatSw As String, ByVal RechPDFFile As String, ByVal BestPDFFile As String)
        Try
            ' On .NET this is UTF-8, so the CSV must be in that encoding.
            Dim Encoding As Encoding = Encoding.Default
            ' Run calls this only after ParseArgs succeeded, and ParseArgs leaves a profile that
            ' starts with b, c or x in any case, so the first letter is enough to pick the profile
            ' below.
            Dim SProfile As String = ZFProfile.ToLower.Substring(0, 1)
            Dim desc As InvoiceDescriptor = Nothing
            Dim inhalt As String = ""
            Dim rows As String()
            Dim Words As String()
            ' Rows end at LF. Carriage returns are stripped before splitting, so CRLF and LF files
            ' split the same way.
            Dim LineSeparator As Char() = {ControlChars.Lf}
            Dim FieldSeparator As Char() = {ControlChars.Tab}

            ' Replaced by the KOPF date. After the second pass it serves as the due date of the
            ' default payment term.
            Dim Datum As DateTime = Now
            Dim Rechtyp As String = "R"                         ' R(echnung) G(utschift)
            ' The second pass clears this for rows that become allowances instead of invoice
            ' lines.
            Dim Positions_OK As Boolean = True
            ' Set in the first pass by any SF row. In the second pass every zero-rate line then
            ' gets category S with this rate instead of being exempt, wherever the SF row stands
            ' in the file.
            Dim FahrzeugSteuer_gesetzt As Boolean = False
            Dim Fahrzeug_Steuer As Decimal = 0
            ' True when the first pass found any discount row. SUMMEN then uses Rabatt_Summe as
            ' the line total and adds the collected allowances.
            Dim Rabatt_Total As Boolean = False
            ' Sum of the totals of all POSITION rows the first pass did not treat as discounts,
            ' except SF rows, which add nothing.
            Dim Rabatt_Summe As Decimal = 0
            ' The position-discount group is filled in the second pass from E discount rows and SA
            ' rows 10, 20 and 30. The deduction is kept positive, the rate is that of the last
            ' such row, and the texts are joined with spaces.
            Dim Rabatt_in_Position As Boolean = False
            Dim Rabatt_Total_Abzug As Decimal = 0
            Dim Rabatt_Total_Steuer As Decimal = 0
            Dim Rabatt_Total_Kommentar As String = ""
            ' The order-discount group is filled the same way from SA rows 40, 50 and 60 and from
            ' the T row with position 9999.
            Dim Rabatt_Auftrag As Boolean = False
            Dim Rabatt_Auftrag_Abzug As Decimal = 0
            Dim Rabatt_Auftrag_Steuer As Decimal = 0
            Dim Rabatt_Auftrag_Kommentar As String = ""
            ' True once an exempt tax entry exists, so the closing step does not add a second one.
            Dim Steuerfrei_gesetzt As Boolean = False
            ' Last nonzero rate of any STEUER row, found in the first pass. KL lines without a
            ' rate of their own use it.
            Dim Kleinmaterial_Steuer As Decimal = 0
            ' Net sum of the exempt lines plus the signed amounts of SA and T discount rows. It is
            ' reported as one exempt tax entry if no STEUER row created one.
            Dim Steuerfrei_Summe As Decimal = 0
            ' Set by a FAHRZEUG row during the second pass, so only lines that come after that row
            ' in the file get the KM-Stand characteristic.
            Dim KMStandEnde As String = ""
            Dim PosNr As Int32
            Dim Satzart As String = ""

            ' The whole file is read at once because it is walked twice.
            Using objReader As StreamReader = New StreamReader(CSVDatei, Encoding)
                inhalt = objReader.ReadToEnd
                objReader.Close()
            End Using

            ' A file holding only whitespace is rejected before any parsing, and WriteProtocol
            ' sets RetCode to -1.
            If (inhalt.Trim = String.Empty) Then
                WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " ist leer")
                Return
            End If

            FahrzeugSteuer_gesetzt = False
            Fahrzeug_Steuer = 0
            Rabatt_Total = False
            Rabatt_Summe = 0.0
            Rabatt_in_Position = False
            Rabatt_Total_Abzug = 0.0
            Rabatt_Total_Steuer = 0.0
            Rabatt_Total_Kommentar = ""
            Rabatt_Auftrag = False
            Rabatt_Auftrag_Abzug = 0.0
            Rabatt_Auftrag_Steuer = 0.0
            Rabatt_Auftrag_Kommentar = ""
            Steuerfrei_gesetzt = False
            Steuerfrei_Summe = 0.0

            inhalt = inhalt.Replace(vbCr, "")
            ' RemoveEmptyEntries drops empty lines, and the checks below drop lines of only spaces
            ' or tabs as well as lines starting with "#".
            rows = inhalt.Split(LineSeparator, StringSplitOptions.RemoveEmptyEntries)
            For row As Integer = 0 To rows.Length - 1
                If (rows(row).Trim = String.Empty) Then Continue For
                If (rows(row).Substring(0, 1) = "#") Then Continue For
                ' StringSplitOptions.None keeps empty fields, so every column keeps its fixed
                ' index. Each record type checks its minimum field count before indexing.
                Words = rows(row).Split(FieldSeparator, StringSplitOptions.None)
                Satzart = Words(0).Trim
                Select Case Satzart
                    ' Columns: 1 invoice number, 2 date, 3 type, 4 seller order reference, and 6
                    ' the referenced invoice for credit notes. If the file has more than one KOPF
                    ' row, the descriptor created by the last one is the one kept.
                    Case "KOPF"
                        If (Words.Length < 6) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz KOPF nicht vollständig")
                            Return
                        End If
                        ' The KOPF date serves as invoice date, delivery date and attachment date.
                        ' The business process is always the PEPPOL billing identifier.
                        desc = InvoiceDescriptor.CreateInvoice(Words(1).Trim, GetDate(Words(2)), CurrencyCodes.EUR)
                        Rechtyp = Words(3).ToUpper.Trim
                        ' Any type letter other than "R" makes a credit note, and only then is
                        ' column 6 added as the referenced invoice.
                        If (Rechtyp <> "R") Then
                            desc.Type = InvoiceType.CreditNote
                            If (Words.Length > 6) AndAlso (Words(6).Trim <> String.Empty) Then
                                desc.AddInvoiceReferencedDocument(Words(6).Trim)
                            End If
                        Else
                            desc.Type = InvoiceType.Invoice
                        End If
                        Datum = GetDate(Words(2))
                        desc.SellerOrderReferencedDocument = New SellerOrderReferencedDocument With {.ID = Words(4).Trim}
                        desc.ActualDeliveryDate = GetDate(Words(2))
                        desc.BusinessProcess = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
                        ' The check uses the bare file name kept by ParseArgs, while the bytes are
                        ' read from the full path passed in. The PDF is attached under the invoice
                        ' number with the KOPF date.
                        If (RechPDFFileName.Trim <> String.Empty) Then
                            Dim filecontent As Byte() = File.ReadAllBytes(RechPDFFile)
                            desc.AddAdditionalReferencedDocument(Words(1).Trim, AdditionalReferencedDocumentTypeCode.InvoiceDataSheet, GetDate(Words(2)), "Beleg", ReferenceTypeCodes.Invoice_object_identifier, filecontent, RechPDFFileName)
                        End If
                        ' Without an order PDF the row is finished. Otherwise the second file is
                        ' attached the same way, as a reference document.
                        If (BestPDFFileName.Trim = String.Empty) Then Continue For
                        Dim filecontent2 As Byte() = File.ReadAllBytes(BestPDFFile)
                        desc.AddAdditionalReferencedDocument(Words(1).Trim, AdditionalReferencedDocumentTypeCode.ReferenceDocument, GetDate(Words(2)), "Beleg", ReferenceTypeCodes.Application_specific_type_or_version, filecontent2, BestPDFFileName)

                    ' Only the rate in column 2 matters in this pass. A zero rate leaves the
                    ' remembered rate unchanged, so the last nonzero rate wins.
                    Case "STEUER"
                        If (Words.Length < 4) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz STEUER nicht vollständig")
                            Return
                        End If
                        Dim steuer As Decimal = GetDecimal(Words(2))
                        If (steuer <> 0.0) Then
                            Kleinmaterial_Steuer = steuer
                        End If

                    Case "POSITION"
                        If (Words.Length < 13) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz POSITION nicht vollständig")
                            Return
                        End If
                        ' Column 9 is the line total and column 10 the rate, and the type letter
                        ' in column 1 picks the case. For an E row the sign decides: it is a
                        ' discount when negative on an invoice or positive on a credit note.
                        ' Example: on an invoice, E rows of 100 and -20 plus an M row of 50 give
                        ' Rabatt_Summe 150 and set the flags. The -20 then becomes a deduction of
                        ' 20 in the second pass.
                        PosNr = GetInteger(Words(2))
                        Dim Gesamtbetrag As Decimal = GetDecimal(Words(9))
                        Dim Steuer As Decimal = GetDecimal(Words(10))
                        Select Case Words(1).ToUpper.Trim
                            Case "E" 'Sonstiges
                                If (Gesamtbetrag < 0.0) Then
                                    If (Rechtyp = "R") Then
                                        Rabatt_Total = True
                                        Rabatt_in_Position = True
                                    Else
                                        Rabatt_Summe += Gesamtbetrag
                                    End If
                                Else
                                    If (Rechtyp = "R") Then
                                        Rabatt_Summe += Gesamtbetrag
                                    Else
                                        Rabatt_Total = True
                                        Rabatt_in_Position = True
                                    End If
                                End If
                            ' The SF row's rate becomes the fallback for zero-rate lines, and its
                            ' own amount is not added to Rabatt_Summe.
                            Case "SF" 'Fahrzeug
                                FahrzeugSteuer_gesetzt = True
                                Fahrzeug_Steuer = Steuer
                            ' The position number picks the discount kind: 10, 20 and 30 feed the
                            ' position discount, and 40, 50 and 60 feed the order discount. Any
                            ' other SA row counts as an ordinary line.
                            Case "SA" 'Auftrag
                                Select Case PosNr
                                    Case 10, 20, 30
                                        Rabatt_Total = True
                                        Rabatt_in_Position = True
                                    Case 40, 50, 60
                                        Rabatt_Total = True
                                        Rabatt_Auftrag = True
                                    Case Else
                                        Rabatt_Summe += Gesamtbetrag
                                End Select
                            ' Only position 9999 of a T row is a discount, of the order kind.
                            ' Other T rows are ordinary lines.
                            Case "T" 'Gesamtrabatt
                                If (PosNr = 9999) Then
                                    Rabatt_Total = True
                                    Rabatt_Auftrag = True
                                Else
                                    Rabatt_Summe = Rabatt_Summe + Gesamtbetrag
                                End If
                            Case Else
                                Rabatt_Summe += Gesamtbetrag
                        End Select
                    ' The other record types are read only in the second pass.
                    Case Else
                        Continue For
                End Select
            Next

            ' Without a KOPF row there is no descriptor to fill, so the second pass cannot run.
            If (desc Is Nothing) Then
                WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau")
                Return
            End If

            ' Rows are applied in file order, so a later row of a type overwrites or adds to what
            ' earlier rows set.
            For row As Integer = 0 To rows.Length - 1
                If (rows(row).Trim = String.Empty) Then Continue For
                If (rows(row).Substring(0, 1) = "#") Then Continue For
                Words = rows(row).Split(FieldSeparator, StringSplitOptions.None)
                Satzart = Words(0).Trim
                Select Case Satzart
                    ' Needs 16 columns: 2 to 6 hold name, address and country, 7 and 8 tax
                    ' registrations, 9 to 12 bank data, 13 and 14 contact data, and 15 an optional
                    ' global ID. Each FIRMA row adds one more creditor bank account.
                    Case "FIRMA"
                        If (Words.Length < 16) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz FIRMA nicht vollständig")
                            Return
                        End If
                        desc.SetSeller(Words(2).Trim, Words(5).Trim, Words(6).Trim, Words(3).Trim, GetCountryCode(Words(4)))
                        If (Words(15).Trim <> String.Empty) Then
                            desc.Seller.ID = New GlobalID With {.ID = Words(15).Trim}
                        End If
                        ' Column 13 goes both into the contact and into the seller's electronic
                        ' address under the e-mail scheme.
                        desc.SetSellerContact(Words(2).Trim, "", Words(13).Trim, Words(14).Trim, "")
                        desc.SetSellerElectronicAddress(Words(13).Trim, ElectronicAddressSchemeIdentifiers.EmailAddress)
                        ' Column 7 is registered with scheme VA and column 8 with scheme FC.
                        ' Either may be empty, and is then skipped.
                        If (Words(7).Trim <> String.Empty) Then
                            desc.AddSellerTaxRegistration(Words(7).Trim, TaxRegistrationSchemeID.VA)
                        End If
                        If (Words(8).Trim <> String.Empty) Then
                            desc.AddSellerTaxRegistration(Words(8).Trim, TaxRegistrationSchemeID.FC)
                        End If
                        ' Payment is always by SEPA credit transfer. Spaces are removed from IBAN
                        ' and BIC, so grouped input is stored in one piece.
                        desc.SetPaymentMeans(PaymentMeansTypeCodes.SEPACreditTransfer, "SEPA-Überweisung")
                        Dim bankAccount = New BankAccount With {
                            .IBAN = Words(9).Replace(" ", "").Trim,
                            .BIC = Words(10).Replace(" ", "").Trim,
                            .BankName = Words(11).Trim,
                            .Bankleitzahl = "",
                            .Name = Words(12).Trim
                        }
                        desc.CreditorBankAccounts.Add(bankAccount)
                    ' Needs 14 columns. Column 1 is passed as the buyer ID and becomes the order
                    ' reference when column 14 is empty or missing. Columns 15 (e-mail address)
                    ' and 16 (order number) are read only when present.
                    Case "KUNDE"
                        If (Words.Length < 14) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz KUNDE nicht vollständig")
                            Return
                        End If
                        desc.SetBuyer(Words(2).Trim, Words(5).Trim, Words(6).Trim, Words(3).Trim, GetCountryCode(Words(4)), Words(1).Trim, Nothing)
                        ' The contact name comes from column 7, or from the buyer name in column 2
                        ' when column 7 is empty.
                        If (Words(7).Trim <> String.Empty) Then
                            desc.SetBuyerContact(Words(7).Trim, "")
                        Else
                            desc.SetBuyerContact(Words(2).Trim, "")
                        End If
                        If (Words.Length > 14) AndAlso (Words(14).Trim <> String.Empty) Then
                            desc.ReferenceOrderNo = Words(14).Trim
                        Else
                            desc.ReferenceOrderNo = Words(1).Trim
                        End If
                        If (Words.Length > 15) Then
                            If (Words(15).Trim <> String.Empty) Then
                                desc.SetBuyerElectronicAddress(Words(15).Trim, ElectronicAddressSchemeIdentifiers.EmailAddress)
                            End If
                        End If
                        ' Column 8 is registered with an unknown scheme and column 9 with scheme
                        ' FC.
                        If (Words(8).Trim <> String.Empty) Then
                            desc.AddBuyerTaxRegistration(Words(8).Trim, TaxRegistrationSchemeID.Unknown)
                        End If
                        If (Words(9).Trim <> String.Empty) Then
                            desc.AddBuyerTaxRegistration(Words(9).Trim, TaxRegistrationSchemeID.FC)
                        End If
                        If (Words.Length > 16) Then
                            If (Words(16).Trim <> String.Empty) Then
                                desc.OrderNo = Words(16).Trim
                            End If
                        End If
                    ' Column 1 becomes a note with subject code AAK, column 2 a referenced
                    ' document, and column 4 the mileage attached to the lines that follow. Column
                    ' 3 is not read.
                    Case "FAHRZEUG"
                        If (Words.Length < 5) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz FAHRZEUG nicht vollständig")
                            Return
                        End If
                        If (Words(1).Trim <> String.Empty) Then
                            desc.AddNote(Words(1).Trim, SubjectCodes.AAK)
                        End If
                        If (Words(2).Trim <> String.Empty) Then
                            desc.AddAdditionalReferencedDocument(Words(2).Trim, AdditionalReferencedDocumentTypeCode.InvoiceDataSheet, Nothing, Nothing, ReferenceTypeCodes.License_order_number)
                        End If
                        If (Words(4).Trim <> String.Empty) Then
                            KMStandEnde = Words(4).Trim
                        End If
                    ' Each row adds one free-text note taken from column 1.
                    Case "KOMMENTAR"
                        If (Words.Length < 3) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz KOMMENTAR nicht vollständig")
                            Return
                        End If
                        desc.AddNote(Words(1).Trim)
                    ' Columns 1 to 8 are line total, charge total, allowance total, tax basis, tax
                    ' total, grand total, prepaid amount and due amount. The row must come after
                    ' all discount POSITION rows, because the allowances below use the sums
                    ' collected up to this point of the second pass.
                    Case "SUMMEN"
                        If (Words.Length < 9) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz SUMMEN nicht vollständig")
                            Return
                        End If
                        desc.ChargeTotalAmount = GetDecimal(Words(2))
                        desc.TaxBasisAmount = GetDecimal(Words(4))
                        desc.TaxTotalAmount = GetDecimal(Words(5))
                        desc.GrandTotalAmount = GetDecimal(Words(6))
                        desc.TotalPrepaidAmount = GetDecimal(Words(7))
                        desc.DuePayableAmount = GetDecimal(Words(8))
                        ' Once any discount row exists, the line total is the first-pass sum of
                        ' ordinary rows. Each discount kind becomes its own allowance, and its
                        ' rate decides category E (zero) or S. The allowance total is their sum.
                        If (Rabatt_Total) Then
                            desc.LineTotalAmount = Rabatt_Summe
                            If (Rabatt_in_Position And (Rabatt_Total_Abzug <> 0.0)) Then
                                desc.AllowanceTotalAmount = Rabatt_Total_Abzug
                                ' Both allowances use Rabatt_Summe as their basis amount and the
                                ' rate of the last discount row of their kind.
                                desc.AddTradeAllowanceCharge(True, Rabatt_Summe, CurrencyCodes.EUR, Rabatt_Total_Abzug, Rabatt_Total_Kommentar.Trim, TaxTypes.VAT, IIf(Rabatt_Total_Steuer = 0.0, TaxCategoryCodes.E, TaxCategoryCodes.S), Rabatt_Total_Steuer)
                            End If
                            If (Rabatt_Auftrag And (Rabatt_Auftrag_Abzug <> 0.0)) Then
                                desc.AllowanceTotalAmount = Rabatt_Total_Abzug + Rabatt_Auftrag_Abzug
                                desc.AddTradeAllowanceCharge(True, Rabatt_Summe, CurrencyCodes.EUR, Rabatt_Auftrag_Abzug, Rabatt_Auftrag_Kommentar.Trim, TaxTypes.VAT, IIf(Rabatt_Auftrag_Steuer = 0.0, TaxCategoryCodes.E, TaxCategoryCodes.S), Rabatt_Auftrag_Steuer)
                            End If
                        Else
                            desc.LineTotalAmount = GetDecimal(Words(1))
                            desc.AllowanceTotalAmount = GetDecimal(Words(3))
                        End If
                        ' Separately from the discount handling, a nonzero column 3 adds an
                        ' "Abschlag" allowance on the column 1 amount. It is exempt when the tax
                        ' total is zero; otherwise its rate is tax total over tax basis as a whole
                        ' percent, so 19,00 on 100,00 gives 19 and 6,99 on 100,00 gives 7. A zero
                        ' basis with a nonzero tax total makes the division throw, which ends the
                        ' conversion through the outer handler.
                        If (GetDecimal(Words(3)) = 0.0) Then Continue For
                        If (GetDecimal(Words(5)) = 0.0) Then
                            desc.AddTradeAllowanceCharge(True, GetDecimal(Words(1)), CurrencyCodes.EUR, GetDecimal(Words(3)), "Abschlag", TaxTypes.VAT, TaxCategoryCodes.E, 0)
                        Else
                            Dim prozent As Decimal = (GetDecimal(Words(5)) * 100) / GetDecimal(Words(4))
                            prozent = System.Math.Round(prozent, 0, MidpointRounding.AwayFromZero)
                            desc.AddTradeAllowanceCharge(True, GetDecimal(Words(1)), CurrencyCodes.EUR, GetDecimal(Words(3)), "Abschlag", TaxTypes.VAT, TaxCategoryCodes.S, prozent)
                        End If
                    ' Column 1 is the net amount, column 2 the rate and column 3 a marker: E makes
                    ' the entry exempt even with a rate, and F adds a note stating the computed
                    ' tax. Tax is rate times net divided by 100, rounded to cents away from zero,
                    ' so 19 % of 105,55 is 20,0545 and becomes 20,05.
                    Case "STEUER"
                        If (Words.Length < 4) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz STEUER nicht vollständig")
                            Return
                        End If
                        Dim TaxType As String = ""
                        Dim TaxFound As Boolean = False
                        Dim Netto As Decimal = GetDecimal(Words(1))
                        Dim taxpercent As Decimal = GetDecimal(Words(2))                           ' Prozentsatz
                        Dim tax As Decimal = 0                                                     ' Betrag
                        Dim CategoryCode As TaxCategoryCodes
                        If (taxpercent = 0.0) Then
                            CategoryCode = TaxCategoryCodes.E
                            TaxType = "ohne UST"
                            tax = 0.0
                            ' An exempt tax entry now exists, so the closing step must not add a
                            ' second one for Steuerfrei_Summe.
                            Steuerfrei_gesetzt = True
                        Else
                            If (Words(3).Trim = "E") Then
                                CategoryCode = TaxCategoryCodes.E
                                TaxType = "ohne UST"
                                tax = 0.0
                                Steuerfrei_gesetzt = True
                            ElseIf (Words(3).Trim = "F") Then
                                CategoryCode = TaxCategoryCodes.S
                                tax = System.Math.Round((taxpercent * Netto) / 100, 2, MidpointRounding.AwayFromZero)
                                desc.AddNote("Rechnung enthält " & Format(tax, "#0.00") & " EUR (Umsatz)Steuer auf Altteile gem. Abschn. 10.5 Abs. 3 UStAE")
                            Else
                                CategoryCode = TaxCategoryCodes.S
                                tax = System.Math.Round((taxpercent * Netto) / 100, 2, MidpointRounding.AwayFromZero)
                            End If
                        End If
                        ' Rows with the same category and rate merge into one entry, so 100 at 19
                        ' % and 50 at 19 % give basis 150 and tax 28,50. A different rate or
                        ' category adds a new entry, and exempt entries also carry the text "ohne
                        ' UST".
                        If (desc.Taxes Is Nothing OrElse desc.Taxes.Count = 0) Then
                            If (CategoryCode = TaxCategoryCodes.E) Then
                                desc.AddApplicableTradeTax(Netto, taxpercent, tax, TaxTypes.VAT, CategoryCode, Nothing, Nothing, TaxType)
                            Else
                                desc.AddApplicableTradeTax(Netto, taxpercent, tax, TaxTypes.VAT, CategoryCode)
                            End If
                        Else
                            For Each tx As Tax In desc.Taxes
                                If (tx.CategoryCode = CategoryCode) AndAlso tx.Percent = taxpercent Then
                                    tx.BasisAmount += Netto
                                    tx.TaxAmount += tax
                                    TaxFound = True
                                End If
                            Next
                            If (Not TaxFound) Then
                                If (CategoryCode = TaxCategoryCodes.E) Then
                                    desc.AddApplicableTradeTax(Netto, taxpercent, tax, TaxTypes.VAT, CategoryCode, Nothing, Nothing, TaxType)
                                Else
                                    desc.AddApplicableTradeTax(Netto, taxpercent, tax, TaxTypes.VAT, CategoryCode)
                                End If
                            End If
                        End If
                    ' Column 3 goes straight through CInt, so an empty or non-numeric value throws
                    ' and ends the conversion through the outer handler. A nonzero column 3 is
                    ' read as the due date; otherwise column 2 is. Both go through GetDate, so
                    ' anything other than six or eight digits yields today. Each row adds one
                    ' payment term with column 1 as its text.
                    Case "KONDITION"
                        If (Words.Length < 4) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz KONDITION nicht vollständig")
                            Return
                        End If
                        If (CInt(Words(3)) <> 0) Then
                            Dim Zahlungsbed As New PaymentTerms With {
                                .DueDate = GetDate(Words(3)),
                                .Description = Words(1).Trim
                            }
                            desc.PaymentTerms.Add(Zahlungsbed)
                        Else
                            Dim Zahlungsbed As New PaymentTerms
                            Zahlungsbed.DueDate = GetDate(Words(2))
                            Zahlungsbed.Description = Words(1).Trim
                            desc.PaymentTerms.Add(Zahlungsbed)
                        End If
                    ' Columns: 1 type, 2 position number, 3 material ID, 4 text, 5 unit code, 6
                    ' content per unit, 7 unit price, 8 quantity, 9 total, 10 rate, 11 the "AT"
                    ' marker and 12 the discount percent. The type letter picks the line
                    ' description. Discount rows clear Positions_OK and feed the allowance sums
                    ' instead of producing a line.
                    Case "POSITION"
                        If (Words.Length < 13) Then
                            WriteProtocol("ERROR", "Die CSV-Datei " & CSVDatei & " hat einen falschen Aufbau, Satz POSITION nicht vollständig")
                            Return
                        End If
                        PosNr = GetInteger(Words(2))
                        Dim Einheitspreis As Decimal = GetDecimal(Words(7))
                        Dim Menge As Decimal = GetDecimal(Words(8))
                        Dim Gesamtbetrag As Decimal = GetDecimal(Words(9))
                        Dim Steuer As Decimal = GetDecimal(Words(10))
                        Dim Position_Kommentar As String = ""
                        Positions_OK = True
                        Select Case Words(1).ToUpper.Trim
                            Case "E" 'Sonstiges
                                Position_Kommentar = "Zubehör/Teile"
                                ' Mirrors the first pass: a negative E row on an invoice, or a
                                ' positive one on a credit note, is stored as a positive
                                ' deduction.
                                If (Gesamtbetrag < 0.0) Then
                                    If (Rechtyp = "R") Then
                                        Positions_OK = False
                                        'berechnen
                                        Gesamtbetrag *= -1
                                        Rabatt_Total_Abzug += Gesamtbetrag
                                        Rabatt_Total_Steuer = Steuer
                                        Rabatt_Total_Kommentar &= Words(4).Trim & " "
                                    End If
                                Else
                                    If (Rechtyp <> "R") Then
                                        Positions_OK = False
                                        'berechnen
                                        Rabatt_Total_Abzug += Gesamtbetrag
                                        Rabatt_Total_Steuer = Steuer
                                        Rabatt_Total_Kommentar &= Words(4).Trim & " "
                                    End If
                                End If
                            Case "F" 'Fahrzeug
                                Position_Kommentar = "Fahrzeug"
                            Case "K" 'Komplettpaket
                                Position_Kommentar = "Komplettpaket"
                            Case "KM" 'Kundenmaterial
                                Position_Kommentar = "Arbeitswert"
                            Case "N" 'Nutzfahrzeug
                                Position_Kommentar = "Arbeitswert"
                            Case "P" 'Pauschale
                                Position_Kommentar = "Arbeitswert"
                            Case "M" 'Material
                                ' A material row without a unit price is billed as one unit at the
                                ' row total, so a total of 45,00 gives price 45,00 and quantity 1.
                                If (Einheitspreis = 0.0) Then
                                    Einheitspreis = Gesamtbetrag
                                    Menge = 1
                                End If
                                Position_Kommentar = "Arbeitswert"
                            Case "KT" 'Kundeneigenteil und Tankstelle
                                Position_Kommentar = "Ersatzteil"
                                If (Words.Length > 11) Then
                                    If (Words(11).ToUpper.Trim = "AT") Then
                                        Position_Kommentar = "AT-Ersatzteil"
                                    End If
                                End If
                            Case "Q" 'Quittung
                                Position_Kommentar = "Ersatzteil"
                                If (Words.Length > 11) Then
                                    If (Words(11).ToUpper.Trim = "AT") Then
                                        Position_Kommentar = "AT-Ersatzteil"
                                    End If
                                End If
                            Case "KL" 'Kleinmaterial
                                Position_Kommentar = "Kleinmaterial"
                                'kumulierte Steuer setzen
                                If (Steuer = 0.0) Then
                                    ' Only a zero rate is replaced, by the last nonzero STEUER
                                    ' rate found in the first pass.
                                    Steuer = Kleinmaterial_Steuer
                                End If
                            Case "W" 'Mietwagen
                                Position_Kommentar = "Mietwagen"
                            Case "SA" 'Auftrag
                                ' An SA row with another position number matches no case here. It
                                ' keeps Positions_OK and an empty description and becomes an
                                ' ordinary line.
                                Select Case PosNr
                                    Case 10, 20, 30
                                        Positions_OK = False
                                        ' The signed amount goes into Steuerfrei_Summe before
                                        ' the sign is flipped. Only the deduction totals get the
                                        ' absolute value.
                                        Steuerfrei_Summe += Gesamtbetrag
                                        If (Gesamtbetrag < 0.0) Then
                                            Gesamtbetrag *= -1
                                        End If
                                        Rabatt_Total_Abzug += Gesamtbetrag
                                        Rabatt_Total_Steuer = Steuer
                                        Rabatt_Total_Kommentar &= Words(4).Trim & " "
                                    Case 40, 50, 60
                                        Positions_OK = False
                                        Steuerfrei_Summe += Gesamtbetrag
                                        If (Gesamtbetrag < 0.0) Then
                                            Gesamtbetrag *= -1
                                        End If
                                        Rabatt_Auftrag_Abzug += Gesamtbetrag
                                        Rabatt_Auftrag_Steuer = Steuer
                                        Rabatt_Auftrag_Kommentar &= Words(4).Trim & " "
                                End Select
                            ' Quantity is set to 1 whatever column 8 says.
                            Case "SF" 'Festpreis
                                Position_Kommentar = "Festpreis"
                                Menge = 1
                            Case "T" 'Gesamtrabatt
                                ' The T row 9999 is handled like the order discount above. Other T
                                ' rows become spare-part lines.
                                If (PosNr = 9999) Then
                                    Positions_OK = False
                                    Steuerfrei_Summe += Gesamtbetrag
                                    If (Gesamtbetrag < 0.0) Then
                                        Gesamtbetrag *= -1
                                    End If
                                    Rabatt_Auftrag_Abzug += Gesamtbetrag
                                    Rabatt_Auftrag_Steuer = Steuer
                                    Rabatt_Auftrag_Kommentar &= Words(4).Trim & " "
                                Else
                                    Position_Kommentar = "Ersatzteil"
                                    If (Words.Length > 11) Then
                                        If (Words(11).ToUpper.Trim = "AT") Then
                                            Position_Kommentar = "AT-Ersatzteil"
                                        End If
                                    End If
                                End If
                        End Select

                        If (Positions_OK) Then
                            Dim Komponente As TradeLineItem = BuildTradeLineItem(desc, Words, PosNr, Einheitspreis, Menge, Gesamtbetrag, Steuer, Position_Kommentar, KMStandEnde)
                            Komponente.TaxType = TaxTypes.VAT
                            ' A zero-rate line gets category S with the SF rate when an SF row
                            ' exists anywhere in the file. Otherwise it is exempt, and its total
                            ' counts toward Steuerfrei_Summe.
                            If (Steuer = 0.0) Then
                                If (FahrzeugSteuer_gesetzt = True) Then
                                    Komponente.TaxCategoryCode = TaxCategoryCodes.S
                                    Komponente.TaxPercent = Fahrzeug_Steuer
                                Else
                                    Komponente.TaxCategoryCode = TaxCategoryCodes.E
                                    Steuerfrei_Summe += Gesamtbetrag
                                End If
                            Else
                                Komponente.TaxCategoryCode = TaxCategoryCodes.S
                            End If

                            ' An "AT" line with a rate gets two more lines after the normal one.
                            ' The first has a tenth of the unit price and the same rate; the
                            ' second has negated quantity and total, rate zero and category AE,
                            ' and also adds to the AE tax entry. Example: unit price 200,00 and
                            ' quantity 2 give an extra line at 20,00 with total 40,00, and a
                            ' reverse line of -40,00 that lowers the AE tax basis by 40,00.
                            If (Words.Length > 11) AndAlso ((Words(11).ToUpper.Trim = "AT") And (Steuer <> 0.0)) Then
                                'Steuern ersetzen
                                Words(12) = "0.0"
                                Einheitspreis = Einheitspreis / 10
                                Einheitspreis = System.Math.Round(Einheitspreis, 2, MidpointRounding.AwayFromZero)
                                Gesamtbetrag = System.Math.Round(Einheitspreis * Menge, 2, MidpointRounding.AwayFromZero)

                                ' The added lines pass an empty mileage, so only the first line of
                                ' the row carries KM-Stand.
                                Dim Komponente_Rabatt As TradeLineItem = BuildTradeLineItem(desc, Words, PosNr, Einheitspreis, Menge, Gesamtbetrag, Steuer, Position_Kommentar, "")
                                Komponente_Rabatt.TaxCategoryCode = TaxCategoryCodes.S
                                Komponente_Rabatt.TaxType = TaxTypes.VAT

                                'Komponente mit steuerfreiem Total abschliessen
                                Menge *= -1
                                Gesamtbetrag *= -1
                                Steuer = 0.0
                                Dim Komponente_Total As TradeLineItem = BuildTradeLineItem(desc, Words, PosNr, Einheitspreis, Menge, Gesamtbetrag, Steuer, Position_Kommentar, "")
                                Komponente_Total.TaxCategoryCode = TaxCategoryCodes.AE
                                Komponente_Total.TaxType = TaxTypes.VAT
                                ' Unlike STEUER rows, AE entries merge by category alone. The
                                ' first AE line creates the entry with zero rate and zero tax.
                                If (desc.Taxes Is Nothing OrElse desc.Taxes.Count = 0) Then
                                    desc.AddApplicableTradeTax(Gesamtbetrag, Decimal.Zero, Decimal.Zero, TaxTypes.VAT, TaxCategoryCodes.AE, Nothing, Nothing)
                                Else
                                    Dim found As Boolean = False
                                    For Each tax As Tax In desc.Taxes
                                        If (tax.CategoryCode = TaxCategoryCodes.AE) Then
                                            tax.BasisAmount += Gesamtbetrag
                                            found = True
                                        End If
                                    Next
                                    If (Not (found)) Then
                                        desc.AddApplicableTradeTax(Gesamtbetrag, Decimal.Zero, Decimal.Zero, TaxTypes.VAT, TaxCategoryCodes.AE, Nothing, Nothing)
                                    End If
                                End If
                            End If
                        End If
                    Case Else
                        Continue For
                End Select
            Next
            ' Without any KONDITION row the invoice is due immediately, on the KOPF date.
            If (desc.PaymentTerms Is Nothing OrElse desc.PaymentTerms.Count = 0) Then
                Dim Zahlungsbed As New PaymentTerms With {
                    .DueDate = Datum,
                    .Description = "Sofort fällig!"
                }
                desc.PaymentTerms.Add(Zahlungsbed)
            End If

            ' With no tax entries at all, the whole tax basis from SUMMEN becomes a single exempt
            ' entry (zero if no SUMMEN row came). That entry also counts as the exempt one, so the
            ' next step adds nothing.
            If ((desc.Taxes Is Nothing OrElse desc.Taxes.Count = 0)) Then
                desc.AddApplicableTradeTax(desc.TaxBasisAmount, Decimal.Zero, Decimal.Zero, TaxTypes.VAT, TaxCategoryCodes.E, Nothing, Nothing, "ohne UST")
                Steuerfrei_gesetzt = True
            End If
            ' Otherwise the collected exempt amount gets its own entry unless a STEUER row already
            ' made one. AE entries from AT lines do not count as exempt here.
            If (Not (Steuerfrei_gesetzt)) And (Steuerfrei_Summe <> 0.0) Then
                desc.AddApplicableTradeTax(Steuerfrei_Summe, Decimal.Zero, Decimal.Zero, TaxTypes.VAT, TaxCategoryCodes.E, Nothing, Nothing, "ohne UST")
            End If

            desc.IsTest = False
            ' Profile stays 0 only when the first letter is none of b, c and x, which ParseArgs
            ' rules out.
            Dim Profile As Profile = 0
            If (SProfile = "b") Then
                Profile = s2industries.ZUGFeRD.Profile.Basic
            ElseIf (SProfile = "c") Then
                Profile = s2industries.ZUGFeRD.Profile.Comfort
            ElseIf (SProfile = "x") Then
                Profile = s2industries.ZUGFeRD.Profile.XRechnung
            End If
            ' Any value other than "1" and "20" selects version 2.3.
            Dim ZFVersion As ZUGFeRDVersion = 0
            If (ZFVersionSw = "1") Then
                ZFVersion = ZUGFeRDVersion.Version1
            ElseIf (ZFVersionSw = "20") Then
                ZFVersion = ZUGFeRDVersion.Version20
            Else
                ZFVersion = ZUGFeRDVersion.Version23
            End If
            ' Only the exact text "CII" selects CII and anything else gives UBL; ParseArgs lets
            ' only "UBL" and "CII" through.
            Dim ZFormat As ZUGFeRDFormats = 0
            If ZFormatSw = "CII" Then
                ZFormat = ZUGFeRDFormats.CII
            Else
                ZFormat = ZUGFeRDFormats.UBL
            End If

            ' By this point ParseArgs has already moved aside any existing file with this name.
            desc.Save(XMLDatei, ZFVersion, Profile, ZFormat)

            WriteProtocol("INFO", XMLDatei & " ZUGFeRD " & ZFVersion.ToString & " erfolgreich geschrieben")
        Catch objErr As Exception
            WriteProtocol("ERROR", "ConvertToXML: " & objErr.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one line item to desc from a POSITION row's fields and the values the caller has
    ''' already adjusted, and returns it so the caller can set the tax category. feld is the
    ''' caller's own array, so an empty text in feld(4) replaced here is also seen by further lines
    ''' built from the same row.
    ''' </summary>
    Private Function BuildTradeLineItem(ByRef desc As InvoiceDescriptor, ByVal feld As String(), ByVal PosNr As Integer, ByVal NettoEpreis As Decimal, ByVal menge As Decimal, ByVal total As Decimal, ByVal steuer As Decimal, ByVal kommentar As String, ByVal KMStandEnde As String) As TradeLineItem
        Try
            Dim MatID As String = ""
            If (feld(3).Trim <> String.Empty) Then
                MatID = feld(3).Trim
            End If

            ' feld(12) is a discount in percent; zero means no discount.
            Dim Rabatt As Decimal = GetDecimal(feld(12))
            Dim Abzug As Decimal = 0.0
            Dim Gesamt_netto As Decimal = 0.0
            If (feld(4).Trim = "") Then
                feld(4) = kommentar
            End If

            ' Runs of spaces collapse to a single space, so "A  B   C" becomes "A B C".
            Dim Bemerkung As String = String.Join(" ", feld(4).Split(New Char() {" "}, StringSplitOptions.RemoveEmptyEntries))

            Dim pos As TradeLineItem = desc.AddTradeLineItem(Bemerkung)
            pos.SellerAssignedID = MatID
            pos.Name = Bemerkung
            pos.BilledQuantity = menge
            pos.LineTotalAmount = total
            pos.TaxPercent = steuer
            If (kommentar.Trim <> String.Empty) Then
                pos.Description = kommentar
            End If
            ' Arbeitswert lines use the code "M", which GetQuantityCode maps to None.
            ' Kleinmaterial lines use One, and all other lines take the code in feld(5).
            If (kommentar = "Arbeitswert") Then
                pos.UnitCode = GetQuantityCode("M")
            ElseIf (kommentar = "Kleinmaterial") Then
                pos.UnitCode = GetQuantityCode("0")
            Else
                pos.UnitCode = GetQuantityCode(feld(5))
            End If

            ' A line with an amount but no quantity is billed as one unit, and the discount below
            ' also uses quantity 1.
            If (menge = 0.0) And (Not (total = 0.0)) Then
                menge = 1
                pos.BilledQuantity = 1
            End If

            ' A zero-amount line is kept, with quantity 0 and its notes removed.
            If (total = 0.0) Then
                pos.Name = Bemerkung
                pos.BilledQuantity = 0
                pos.AssociatedDocument.Notes.Clear()
            End If

            ' A missing or zero content per unit counts as 1.
            pos.UnitQuantity = GetDecimal(feld(6))											' Inhalt pro Mengeneinheit
            If (pos.UnitQuantity = 0.0) Then pos.UnitQuantity = 1.0

            pos.NetUnitPrice = NettoEpreis													' Einzelpreis
            ' The discount is computed from the rounded line value. Example: unit price 12,345
            ' times 3 is 37,035, rounded to 37,04; a 10 % discount gives 370,40 before the
            ' division by 100 and 3,70 after.
            If (Rabatt <> 0.0) Then
                Gesamt_netto = System.Math.Round(NettoEpreis * menge, 2, MidpointRounding.AwayFromZero)
                Abzug = System.Math.Round((Rabatt * Gesamt_netto), 2, MidpointRounding.AwayFromZero)
                Abzug = System.Math.Round(Abzug / 100, 2, MidpointRounding.AwayFromZero)
                pos.AddSpecifiedTradeAllowance(CurrencyCodes.EUR, Gesamt_netto, Abzug, Rabatt, "Rabatt", AllowanceReasonCodes.DiscountsAndRebates)
            End If

            ' The mileage from a FAHRZEUG row is attached to every line built after that row.
            If (KMStandEnde <> String.Empty) Then
                pos.AddApplicableProductCharacteristic("KM-Stand", KMStandEnde)
            End If

            Return pos
        Catch
            ' Rethrowing hands any error to ConvertToXML's handler, which logs it.
            Throw
        End Try
    End Function

    '***************************************************************************
    ' Funktion GetInteger
    '
    ' Zweck:    Liefert den Feldinhalt als Integer
    '***************************************************************************
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetInteger(ByVal feld As String) As Integer
        ' Returns 0 for empty, non-numeric or overflowing input, because every exception is
        ' swallowed. Under the German culture set in Main a comma is the decimal separator, and
        ' CInt rounds a fraction to the nearest even number, so "2,5" gives 2.
        GetInteger = 0
        Try
            If Not String.IsNullOrEmpty(feld) Then
                feld = feld.Trim()
                If (IsNumeric(feld)) Then GetInteger = CInt(feld)
            End If
        Catch objErr As Exception
        End Try
    End Function

    '***************************************************************************
    ' Funktion GetDecimal
    '
    ' Zweck:    Liefert den Feldinhalt als Currencywert 
    '***************************************************************************
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetDecimal(ByVal feld As String) As Decimal
        ' Returns 0 for empty or non-numeric input, and every exception is swallowed. Under the
        ' German culture "12,50" gives 12,5.
        GetDecimal = 0.0
        Try
            If Not String.IsNullOrEmpty(feld) Then
                feld = feld.Trim()
                If (IsNumeric(feld)) Then GetDecimal = CDec(feld)
            End If
        Catch objErr As Exception
        End Try
    End Function

    '***************************************************************************
    ' Funktion GetDate
    '
    ' Zweck:    Wandelt eine Datumstring 
    '***************************************************************************
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetDate(ByVal feld As String) As Date
        ' Defaults to today at midnight. The field is not trimmed, so it is read only when it has
        ' exactly six characters (two-digit year in the 2000s, month, day) or eight characters
        ' (four-digit year, month, day). Any other length, or an impossible date, returns today.
        GetDate = New DateTime(Now.Year, Now.Month, Now.Day)
        Try
            If Not String.IsNullOrEmpty(feld) Then
                If (feld.Length = 6) Then
                    GetDate = New DateTime(CInt("20" & feld.Substring(0, 2)), CInt(feld.Substring(2, 2)), CInt(feld.Substring(4, 2)))
                ElseIf (feld.Length = 8) Then
                    GetDate = New DateTime(CInt(feld.Substring(0, 4)), CInt(feld.Substring(4, 2)), CInt(feld.Substring(6, 2)))
                End If
            End If
        Catch objErr As Exception
        End Try
    End Function

    ''' <summary>
    ''' Maps a one-character unit code; several digits share the same unit, "M" maps to None and any
    ''' unknown code maps to One.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetQuantityCode(ByVal code As String) As QuantityCodes

        Select Case code
            Case "0"
                Return QuantityCodes.One
            Case "1"
                Return QuantityCodes.Hour
            Case "2"
                Return QuantityCodes.Minute_UK_hours
            Case "3"
                Return QuantityCodes.MilliliteL
            Case "4"
                Return QuantityCodes.Litre
            Case "5"
                Return QuantityCodes.Kilogram
            Case "6"
                Return QuantityCodes.Kilogram
            Case "7"
                Return QuantityCodes.Gram
            Case "8"
                Return QuantityCodes.Litre
            Case "9"
                Return QuantityCodes.Minute_UK_hours
            Case "M"
                Return QuantityCodes.None
            Case Else
                Return QuantityCodes.One
        End Select
    End Function

    ''' <summary>
    ''' Compares without regard to case and accepts one-letter and two-letter forms, plus "deu". Any
    ''' code not listed yields DE.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetCountryCode(ByVal code As String) As CountryCodes
        Select Case code.ToLower
            Case "a", "at"
                Return CountryCodes.AT
            Case "b", "be"
                Return CountryCodes.BE
            Case "cz"
                Return CountryCodes.CZ
            Case "d", "de", "deu"
                Return CountryCodes.DE
            Case "dk"
                Return CountryCodes.DK
            Case "e", "es"
                Return CountryCodes.ES
            Case "f", "fr"
                Return CountryCodes.FR
            Case "i", "it"
                Return CountryCodes.IT
            Case "l", "lu"
                Return CountryCodes.LU
            Case "nl"
                Return CountryCodes.NL
            Case "pl"
                Return CountryCodes.PL
            Case Else
                Return CountryCodes.DE
        End Select
    End Function

    ''' <summary>
    ''' Checks the options in a fixed order and returns True only if all of them pass. The
    ''' log-directory and PDF existence checks also run after an earlier failure, so several errors
    ''' may be logged. Profile, version and format are ByRef so that their defaults reach the
    ''' caller.
    ''' </summary>
    Private Function ParseArgs(ByVal CSVDatei As String, ByVal XMLDatei As String, ByRef ZFProfile As String, ByRef ZFVersion As String, ByRef ZFFormat As String, ByVal RechPDFDatei As String, ByVal BestPDFDatei As String, ByVal LOGPfad As String) As Boolean
        Dim Result As Boolean = False
        Try
            If Not (CSVDatei Is Nothing) AndAlso (CSVDatei.Trim <> String.Empty) Then
                If (File.Exists(CSVDatei)) Then
                    Dim InFile As FileInfo = New FileInfo(CSVDatei)
                    ' From here on, log messages go to the CSV file's directory unless a valid
                    ' --logpfad replaces it below.
                    LOGPath = InFile.DirectoryName
                    Dim OutFile As FileInfo = New FileInfo(XMLDatei)
                    ' Only a ".csv" extension, in any case, is accepted.
                    If (InFile.Extension.ToLower = ".csv") Then
                        If Not (XMLDatei Is Nothing) AndAlso (XMLDatei.Trim <> String.Empty) Then
                            ' An existing output file is moved aside instead of overwritten. Its
                            ' name is lower-cased, and a timestamp of day, month, year, hour,
                            ' minute, second and hundredths is inserted before the extension.
                            If (File.Exists(XMLDatei)) Then
                                Dim NewDateiname As String = Path.Combine(OutFile.DirectoryName, OutFile.Name.ToLower.Replace(OutFile.Extension, "") & "." & Format(Now, "dd.MM.yyyy_HH.mm.ss.ff") & OutFile.Extension)
                                File.Move(XMLDatei, NewDateiname)
                            End If
                            Result = True
                        Else
                            WriteProtocol("ERROR", "XML-Datei nicht angegeben")
                            Result = False
                        End If
                    Else
                        WriteProtocol("ERROR", "CSV-Datei nicht angegeben")
                        Result = False
                    End If
                Else
                    WriteProtocol("ERROR", "CSV-Datei nicht vorhanden")
                    Result = False
                End If
            Else
                WriteProtocol("ERROR", "CSV-Datei nicht angegeben")
                Result = False
            End If

            ' The log directory option is used only when the file checks passed. Whichever
            ' directory is chosen must exist.
            If (Result) AndAlso (Not (LOGPfad Is Nothing) AndAlso (LOGPfad.Trim <> String.Empty)) Then
                LOGPath = LOGPfad
            End If
            If Not (LOGPath Is Nothing) AndAlso (LOGPath.Trim <> String.Empty) Then
                If Not (Directory.Exists(LOGPath)) Then
                    WriteProtocol("ERROR", "Verzeichnis für LOG-Datei existiert nicht")
                    Result = False
                End If
            End If

            ' The full path is stored first so the existence check below can use it. After a
            ' successful check only the file name is kept, as the attachment name.
            If (Result) AndAlso Not (RechPDFDatei Is Nothing) AndAlso (RechPDFDatei.Trim <> String.Empty) Then
                RechPDFFileName = RechPDFDatei
            End If
            If Not (RechPDFFileName Is Nothing) AndAlso (RechPDFFileName.Trim <> String.Empty) Then
                If Not (File.Exists(RechPDFFileName)) Then
                    WriteProtocol("ERROR", "Die PDF-Datei " & RechPDFFileName & " existiert nicht")
                    Result = False
                End If
            End If

            If (Result) AndAlso Not (RechPDFDatei Is Nothing) AndAlso (RechPDFDatei.Trim <> String.Empty) Then
                Dim RechPDF As FileInfo = New FileInfo(RechPDFDatei)
                RechPDFFileName = RechPDF.Name
            End If

            If (Result) AndAlso Not (BestPDFDatei Is Nothing) AndAlso (BestPDFDatei.Trim <> String.Empty) Then
                BestPDFFileName = BestPDFDatei
            End If
            If (BestPDFFileName IsNot Nothing) AndAlso (BestPDFFileName.Trim <> String.Empty) Then
                If Not (File.Exists(BestPDFFileName)) Then
                    WriteProtocol("ERROR", "Die PDF-Datei " & BestPDFFileName & " existiert nicht")
                    Result = False
                End If
            End If

            If (Result) AndAlso Not (BestPDFDatei Is Nothing) AndAlso (BestPDFDatei.Trim <> String.Empty) Then
                Dim BestPDF As FileInfo = New FileInfo(BestPDFDatei)
                BestPDFFileName = BestPDF.Name
            End If

            If (Result) Then
                ' An empty profile becomes XRechnung. Any value starting with b, c or x in any
                ' case is accepted unchanged, e.g. "comfort".
                If (ZFProfile Is Nothing) OrElse (ZFProfile = String.Empty) Then
                    ZFProfile = "XRechnung"
                ElseIf (ZFProfile.ToLower.StartsWith("b") Or ZFProfile.ToLower.StartsWith("c") Or ZFProfile.ToLower.StartsWith("x")) Then
                    Result = True
                Else
                    WriteProtocol("ERROR", "ZUGFeRD-Profil falsch: B(asic), C(omfort) oder X(rechnung)")
                    Result = False
                End If
            End If

            If (Result) Then
                ' The version must be exactly 1, 20 or 23, and an empty value becomes 23. The
                ' XRechnung profile is accepted only with 23.
                If (ZFVersion Is Nothing) OrElse (ZFVersion = String.Empty) Then
                    ZFVersion = "23"
                ElseIf (ZFVersion = "1") Or (ZFVersion = "20") Or (ZFVersion = "23") Then
                    Result = True
                Else
                    WriteProtocol("ERROR", "ZUGFeRD-Version falsch: 1, 20 oder 23")
                    Result = False
                End If
            End If
            If (Result) AndAlso (ZFProfile.ToLower.StartsWith("x")) Then
                If (ZFVersion = "23") Then
                    Result = True
                Else
                    WriteProtocol("ERROR", "ZUGFeRD-Profil und -Version falsch: Profil XRechnung nur mit Version 23 möglich")
                    Result = False
                End If
            End If
            If (Result) Then
                ' The format must be exactly "UBL" or "CII" in upper case, and an empty value
                ' becomes UBL; the Options default already supplies "CII".
                If (ZFFormat Is Nothing) OrElse (ZFFormat = String.Empty) Then
                    ZFFormat = "UBL"
                ElseIf (ZFFormat = "UBL") Or (ZFFormat = "CII") Then
                    Result = True
                Else
                    WriteProtocol("ERROR", "ZUGFeRD-Format falsch: UBL oder CII")
                    Result = False
                End If
            End If


        Catch objErr As Exception
            ' Result keeps whatever value it had when the exception occurred.
            WriteProtocol("ERROR", "ParseArgs: " & objErr.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Appends one timestamped line to ZUGFeRD.log, creating the file if needed. An ERROR entry
    ''' also records the message and sets RetCode to -1. If the log cannot be written, the exception
    ''' message is recorded instead and RetCode becomes -1, even for INFO messages.
    ''' </summary>
    Private Sub WriteProtocol(ByVal level As String, ByVal message As String)
        Try
            Dim FileName As String = IIf(LOGPath.Trim <> String.Empty, Path.Combine(LOGPath, "ZUGFeRD.log"), "ZUGFeRD.log")
            Using W As StreamWriter = New StreamWriter(FileName, True)
                W.WriteLine(Format(Now, "dd.MM.yyyy HH.mm.ss.ff") & " - " & level & " - " & message)
                W.Close()
            End Using
            If (level = "ERROR") Then
                ErrorMessage = message
                RetCode = -1
            End If
        Catch objEx As Exception
            ErrorMessage = objEx.Message
            RetCode = -1
        End Try
    End Sub

    ''' <summary>
    ''' Each option is declared as a sequence of strings, so a switch may take several values; Run
    ''' uses only the first. CSV and XML paths are required, so leaving either out sends control to
    ''' HandleParseError. The other options have defaults, with empty strings for the PDFs and the
    ''' log path.
    ''' </summary>
    Public Class Options

        <[Option]("c"c, "csv", Required:=True, HelpText:="Die umzuwandelnde CSV-Datei")>
        Public Property CSVDatei As IEnumerable(Of String)

        <[Option]("x"c, "xml", Required:=True, HelpText:="Die zu erstellende XML-Datei")>
        Public Property XMLDatei As IEnumerable(Of String)

        <[Option]("v"c, "version", Required:=False, [Default]:=New String() {"23"}, HelpText:="ZUGFeRD Version (1, 20, 23")>
        Public Property ZFVersion As IEnumerable(Of String)

        <[Option]("p"c, "profile", Required:=False, [Default]:=New String() {"XRechnung"}, HelpText:="ZUGFeRD Profil (Basic, Comfort, XRechnung")>
        Public Property ZFProfile As IEnumerable(Of String)

        <[Option]("f"c, "format", Required:=False, [Default]:=New String() {"CII"}, HelpText:="ZUGFeRD Format (UBL, CII)")>
        Public Property ZFFormat As IEnumerable(Of String)

        <[Option]("r"c, "rechpdf", Required:=False, [Default]:=New String() {""}, HelpText:="Der Pfad und Name der Rechnungs-PDF-Datei")>
        Public Property RechPDFDatei As IEnumerable(Of String)

        <[Option]("b"c, "bestpdf", Required:=False, [Default]:=New String() {""}, HelpText:="Der Pfad und Name der Bestellungs-PDF-Datei")>
        Public Property BestPDFDatei As IEnumerable(Of String)

        <[Option]("l"c, "logpfad", Required:=False, [Default]:=New String() {""}, HelpText:="Das Verzeichnis der Log-Datei")>
        Public Property LOGPfad As IEnumerable(Of String)

    End Class

End Module
