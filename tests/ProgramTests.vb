''' <summary>
''' What the program does, one test each: a start of the built program on the user's own files.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Each call writes the sample to rechnung.csv in a fresh temporary folder and puts -c and -x
    ''' first, so any extra options such as "-p Basic" follow them and every test gets its own
    ''' folder and log.
    ''' </summary>
    Private Shared Function Converted(ParamArray args As String()) As ProgramRun
        Return New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample).Start({"-c", "rechnung.csv", "-x", "rechnung.xml"}.Concat(args).ToArray)
    End Function

    <Fact>
    Public Sub Convert_writes_XRechnung_23_in_CII_by_default()
        ' No -p, -v or -f is passed, so this test pins the defaults; the empty-option test in
        ' RuleTests passes "" for all three and gets UBL instead of CII.
        Dim run = Converted()

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("INFO - rechnung.xml ZUGFeRD Version23 erfolgreich geschrieben", run.Log)
        Dim x = run.Xml
        Assert.Equal("urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0", x...<ram:GuidelineSpecifiedDocumentContextParameter>.<ram:ID>.Value)
        Assert.Equal({"RE-2026-0815", "380"}, {x...<rsm:ExchangedDocument>.<ram:ID>.Value, x...<rsm:ExchangedDocument>.<ram:TypeCode>.Value})
        ' All DateTimeString elements are compared in document order, so an added, dropped or
        ' reordered date fails this line.
        Assert.Equal({"20261201", "20261201", "20261215"}, ProgramRun.Values(x...<udt:DateTimeString>))
        Assert.Equal("Autohaus Ralle GmbH", x...<ram:SellerTradeParty>.<ram:Name>.Value)
        Assert.Equal("Muster Logistik GmbH", x...<ram:BuyerTradeParty>.<ram:Name>.Value)
        Assert.Equal({"VW Golf VIII 2.0 TDI, FIN WVWZZZCDZMW123456", "Vielen Dank für Ihren Auftrag!"}, ProgramRun.Values(x...<ram:IncludedNote>.<ram:Content>))
        Assert.Equal({"Inspektion nach Herstellervorgabe", "Bremsbelagsatz vorne", "Kleinmaterial"}, ProgramRun.Values(x...<ram:SpecifiedTradeProduct>.<ram:Name>))
        ' 32.59 is 19% of the 171.50 header basis (32.585, rounded); 171.50 is what is left after
        ' the 10.00 allowance.
        Assert.Equal({"32.59", "171.50"}, {x...<ram:ApplicableHeaderTradeSettlement>.<ram:ApplicableTradeTax>.<ram:CalculatedAmount>.Value, x...<ram:ApplicableHeaderTradeSettlement>.<ram:ApplicableTradeTax>.<ram:BasisAmount>.Value})
        Assert.Equal("Zahlbar bis 15.12.2026 ohne Abzug", x...<ram:SpecifiedTradePaymentTerms>.<ram:Description>.Value)
        ' The 181.50 line total minus the 10.00 allowance gives 171.50, and adding 32.59 tax gives
        ' 204.09 due.
        Assert.Equal({"181.50", "171.50", "204.09"}, {x...<ram:SpecifiedTradeSettlementHeaderMonetarySummation>.<ram:LineTotalAmount>.Value, x...<ram:TaxBasisTotalAmount>.Value, x...<ram:DuePayableAmount>.Value})
    End Sub

    <Theory>
    <InlineData("-p Basic -v 20", "CrossIndustryInvoice", "urn:cen.eu:en16931:2017#compliant#urn:factur-x.eu:1p0:basic")>
    <InlineData("-p Comfort -v 1", "CrossIndustryDocument", "urn:ferd:CrossIndustryDocument:invoice:1p0:comfort")>
    <InlineData("-f UBL", "Invoice", "urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0")>
    Public Sub Profile_version_and_format_pick_what_is_written(args As String, root As String, guideline As String)
        ' InlineData holds the options as one string; splitting on spaces makes separate
        ' arguments, so no option value here may contain a space.
        Dim run = Converted(args.Split(" "c))

        Assert.Equal(0, run.ExitCode)
        Dim x = run.Xml
        Assert.Equal(root, x.Root.Name.LocalName)
        ' UBL carries the guideline in cbc:CustomizationID; for the CII roots that query gives
        ' Nothing, and If falls back to the one element matched by local name, which works
        ' whatever namespace the chosen version uses.
        Assert.Equal(guideline, If(x...<cbc:CustomizationID>.Value, x.Descendants.Single(Function(e) e.Name.LocalName = "GuidelineSpecifiedDocumentContextParameter").Value))
    End Sub

    <Theory>
    <InlineData("KOPF|GS-2026-0042|20261205|G|A-4711||RE-2026-0815", "RE-2026-0815")>
    <InlineData("KOPF|GS-2026-0042|20261205|G|A-4711|", Nothing)>
    Public Sub Credit_note_references_the_credited_invoice_if_named(kopf As String, credited As String)
        ' With G in the fourth KOPF field the test expects TypeCode 381; the seventh field holds
        ' the credited invoice and is absent in the second case. SUMMEN follows from the rows:
        ' 76,50 - 10,00 = 66,50, and 19% of that is 12,635, rounded to 12,64, giving 79,14.
        Dim run = New ProgramRun().WriteCsv("rechnung.csv",
            kopf,
            "POSITION|Q|1|0986494524|Bremsbelagsatz vorne|0|1|76,50|1|76,50|19,00||0",
            "POSITION|E|2||Kulanz|0|1|10,00|1|10,00|19,00||0",
            "SUMMEN|76,50|0,00|0,00|66,50|12,64|79,14|0,00|79,14").Start("-c", "rechnung.csv", "-x", "rechnung.xml")

        Assert.Equal(0, run.ExitCode)
        Dim x = run.Xml
        Assert.Equal("381", x...<rsm:ExchangedDocument>.<ram:TypeCode>.Value)
        ' Without a seventh KOPF field no referenced document exists, and Value on the empty query
        ' gives Nothing, matching the Nothing in InlineData.
        Assert.Equal(credited, x...<ram:InvoiceReferencedDocument>.<ram:IssuerAssignedID>.Value)
        ' On a credit note a positive "E" row is the discount.
        Assert.Single(x...<ram:IncludedSupplyChainTradeLineItem>)
        ' The 10.00 E row becomes a header allowance rather than a line, which is why only the Q
        ' row is counted as a line item.
        Assert.Equal("10.00", x...<ram:ApplicableHeaderTradeSettlement>.<ram:SpecifiedTradeAllowanceCharge>.<ram:ActualAmount>.Value)
    End Sub

    <Fact>
    Public Sub Attachments_embed_the_invoice_and_order_PDF()
        Dim invoicePdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4 Rechnung")
        Dim orderPdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4 Bestellung")
        Dim run As New ProgramRun
        File.WriteAllBytes(Path.Combine(run.Folder, "rechnung.pdf"), invoicePdf)
        File.WriteAllBytes(Path.Combine(run.Folder, "bestellung.pdf"), orderPdf)
        ' The invoice PDF is passed with its full path and the order PDF relative to the working
        ' folder; both must appear as bare file names, in -r then -b order.
        run.WriteCsv("rechnung.csv", ProgramRun.Sample).Start("-c", "rechnung.csv", "-x", "rechnung.xml", "-r", Path.Combine(run.Folder, "rechnung.pdf"), "-b", "bestellung.pdf")

        Assert.Equal(0, run.ExitCode)
        Dim attachments = run.Xml...<ram:AttachmentBinaryObject>
        Assert.Equal({"rechnung.pdf", "bestellung.pdf"}, attachments.Select(Function(a) a.@filename))
        ' Decoding each Base64 value and comparing it with the written bytes checks that both
        ' files are embedded byte for byte.
        Assert.Equal({invoicePdf, orderPdf}, attachments.Select(Function(a) Convert.FromBase64String(a.Value)))
    End Sub

    <Fact>
    Public Sub Existing_XML_file_is_renamed_before_the_new_one_is_written()
        Dim run As New ProgramRun
        ' The content "alt" lets the test find this file again after the rename and tell it from
        ' the new XML.
        File.WriteAllText(Path.Combine(run.Folder, "rechnung.xml"), "alt")
        run.WriteCsv("rechnung.csv", ProgramRun.Sample).Start("-c", "rechnung.csv", "-x", "rechnung.xml")

        Assert.Equal(0, run.ExitCode)
        ' Single fails if there is no renamed copy or more than one; the pattern on the next line
        ' requires the digit groups between the name and ".xml".
        Dim renamed = Directory.GetFiles(run.Folder, "rechnung.*.xml").Single
        Assert.Matches("rechnung\.\d\d\.\d\d\.\d{4}_\d\d\.\d\d\.\d\d\.\d\d\.xml$", renamed)
        Assert.Equal("alt", File.ReadAllText(renamed))
        Assert.Equal("CrossIndustryInvoice", run.Xml.Root.Name.LocalName)
    End Sub

    <Theory>
    <InlineData("-c fehlt.csv -x rechnung.xml", "CSV-Datei nicht vorhanden")>
    <InlineData("-c rechnung.txt -x rechnung.xml", "CSV-Datei nicht angegeben")>
    <InlineData("-c leer.csv -x rechnung.xml", "Die CSV-Datei leer.csv ist leer")>
    <InlineData("-c ohnekopf.csv -x rechnung.xml", "Die CSV-Datei ohnekopf.csv hat einen falschen Aufbau")>
    <InlineData("-c kurz.csv -x rechnung.xml", "Die CSV-Datei kurz.csv hat einen falschen Aufbau, Satz KUNDE nicht vollständig")>
    <InlineData("-c rechnung.csv -x rechnung.xml -p Z", "ZUGFeRD-Profil falsch: B(asic), C(omfort) oder X(rechnung)")>
    <InlineData("-c rechnung.csv -x rechnung.xml -v 3", "ZUGFeRD-Version falsch: 1, 20 oder 23")>
    <InlineData("-c rechnung.csv -x rechnung.xml -f XML", "ZUGFeRD-Format falsch: UBL oder CII")>
    <InlineData("-c rechnung.csv -x rechnung.xml -v 20", "Profil XRechnung nur mit Version 23 möglich")>
    <InlineData("-c rechnung.csv -x rechnung.xml -r fehlt.pdf", "Die PDF-Datei fehlt.pdf existiert nicht")>
    Public Sub Error_ends_non_zero_with_the_message_on_stderr_and_in_the_log(args As String, message As String)
        ' One folder holds every input: rechnung.txt has valid rows but the wrong extension,
        ' leer.csv only a space, ohnekopf.csv the sample without its first row, and kurz.csv a
        ' KUNDE row of three fields; the args of each case pick one.
        Dim run = New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample).WriteCsv("rechnung.txt", ProgramRun.Sample).
            WriteCsv("leer.csv", " ").WriteCsv("ohnekopf.csv", ProgramRun.Sample.Skip(1).ToArray).
            WriteCsv("kurz.csv", "KOPF|RE-1|20261201|R|A-1||", "KUNDE|K-1|Muster GmbH").Start(args.Split(" "c))

        Assert.NotEqual(0, run.ExitCode)
        Assert.Contains(message, run.StdErr)
        ' The log must hold the same message after "ERROR - "; Escape keeps characters such as the
        ' parentheses in the profile message from acting as regex syntax.
        Assert.Matches("ERROR - .*" & Text.RegularExpressions.Regex.Escape(message), run.Log)
        ' In no error case may rechnung.xml exist, not even partly written.
        Assert.False(File.Exists(Path.Combine(run.Folder, "rechnung.xml")))
    End Sub

    <Fact>
    Public Sub Log_goes_to_the_l_folder_and_without_it_only_to_stderr()
        Dim run = New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample)
        Directory.CreateDirectory(Path.Combine(run.Folder, "logs"))
        ' The invalid profile forces an error so that a log entry is written, and it must land in
        ' logs/ZUGFeRD.log.
        run.Start("-c", "rechnung.csv", "-x", "rechnung.xml", "-p", "Z", "-l", "logs")
        Assert.Contains("ERROR - ZUGFeRD-Profil falsch", run.Log("logs"))

        ' This is the same folder again; "fehlt" is never created, so the log cannot be opened,
        ' the run must fail naming ZUGFeRD.log on stderr, and no log appears in the main folder;
        ' neither start wrote rechnung.xml.
        run.Start("-c", "rechnung.csv", "-x", "rechnung.xml", "-l", "fehlt")
        Assert.NotEqual(0, run.ExitCode)
        Assert.Contains("ZUGFeRD.log", run.StdErr)
        Assert.Equal("", run.Log)
        Assert.False(File.Exists(Path.Combine(run.Folder, "rechnung.xml")))
    End Sub

    <Fact>
    Public Sub Missing_arguments_put_the_usage_into_the_log_when_output_is_redirected()
        ' No CSV is written and -x is missing; ProgramRun always redirects both output streams, so
        ' the usage text is expected in the log.
        Dim run = New ProgramRun().Start("-c", "rechnung.csv")

        Assert.NotEqual(0, run.ExitCode)
        Assert.Contains("ERROR - Aufruf: -c|--csv CSV-Datei -x|--xml XML-Datei", run.Log)
    End Sub
End Class
