''' <summary>
''' The discount, tax and argument rules that the conversion rests on.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' A fixed KOPF row goes before the given rows, and stderr must be empty, so rejected input
    ''' fails here with the program's own message rather than later when loading an absent XML.
    ''' </summary>
    Private Shared Function Converted(ParamArray rows As String()) As XDocument
        Dim run = New ProgramRun().WriteCsv("rechnung.csv", {"KOPF|RE-1|20261201|R|A-1||"}.Concat(rows).ToArray).Start("-c", "rechnung.csv", "-x", "rechnung.xml")
        Assert.Equal("", run.StdErr)
        Return run.Xml
    End Function

    ''' <summary>
    ''' Each header tax becomes one string of "category rate basis amount", so the number of tax
    ''' groups and their values are checked together.
    ''' </summary>
    Private Shared Function HeaderTaxes(x As XDocument) As String()
        Return x...<ram:ApplicableHeaderTradeSettlement>.<ram:ApplicableTradeTax>.Select(Function(t) t.<ram:CategoryCode>.Value & " " & t.<ram:RateApplicablePercent>.Value & " " & t.<ram:BasisAmount>.Value & " " & t.<ram:CalculatedAmount>.Value).ToArray
    End Function

    <Fact>
    Public Sub Negative_E_row_is_an_allowance_KL_row_takes_the_last_rate_and_equal_rates_merge()
        ' The sample's negative E row becomes a single header allowance of 10.00, taken from the
        ' 181.50 line total.
        Dim x = New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample).Start("-c", "rechnung.csv", "-x", "rechnung.xml").Xml

        Dim allowance = x...<ram:ApplicableHeaderTradeSettlement>.<ram:SpecifiedTradeAllowanceCharge>.Single
        Assert.Equal({"181.50", "10.00", "Treuerabatt", "S"}, {allowance.<ram:BasisAmount>.Value, allowance.<ram:ActualAmount>.Value, allowance.<ram:Reason>.Value, allowance...<ram:CategoryCode>.Value})
        Assert.Equal("10.00", x...<ram:AllowanceTotalAmount>.Value)
        ' Every line has rate 19.00, including the KL row, which takes the rate of the row before
        ' it.
        Assert.Equal({"19.00", "19.00", "19.00"}, ProgramRun.Values(x...<ram:SpecifiedLineTradeSettlement>.<ram:ApplicableTradeTax>.<ram:RateApplicablePercent>))
        ' Lines with equal rates merge into one header tax: 181.50 - 10.00 = 171.50, and 19% of
        ' that is 32.59.
        Assert.Equal({"S 19.00 171.50 32.59"}, HeaderTaxes(x))
    End Sub

    <Fact>
    Public Sub SA_10_to_60_and_T_9999_rows_become_document_allowances_other_SA_rows_lines()
        ' The SA rows with 10 and 40 and the T row with 9999 become allowances, while SA 70 stays
        ' a line; STEUER's 96,00 is 104,00 of lines minus 8,00 of allowances, and 18,24 is 19% of
        ' it.
        Dim x = Converted(
            "STEUER|96,00|19,00|",
            "POSITION|P|1||Arbeit|1|1|10,00|10|100,00|19,00||0",
            "POSITION|SA|10||Auftragsrabatt|0|1|-5,00|1|-5,00|19,00||0",
            "POSITION|SA|40||Sonderrabatt|0|1|-2,00|1|-2,00|19,00||0",
            "POSITION|SA|70||Zuschlag|0|1|4,00|1|4,00|19,00||0",
            "POSITION|T|9999||Gesamtrabatt|0|1|-1,00|1|-1,00|19,00||0",
            "SUMMEN|104,00|0,00|0,00|96,00|18,24|114,24|0,00|114,24")

        Assert.Equal({"Arbeit", "Zuschlag"}, ProgramRun.Values(x...<ram:SpecifiedTradeProduct>.<ram:Name>))
        Dim allowances = x...<ram:ApplicableHeaderTradeSettlement>.<ram:SpecifiedTradeAllowanceCharge>
        Assert.Equal({"5.00", "3.00"}, ProgramRun.Values(allowances.<ram:ActualAmount>))
        ' Sonderrabatt and Gesamtrabatt (2,00 + 1,00) appear as one 3.00 allowance whose reason
        ' joins both names with a space; Auftragsrabatt stays separate.
        Assert.Equal({"Auftragsrabatt", "Sonderrabatt Gesamtrabatt"}, ProgramRun.Values(allowances.<ram:Reason>))
        Dim totals = x...<ram:SpecifiedTradeSettlementHeaderMonetarySummation>
        Assert.Equal({"104.00", "8.00"}, {totals.<ram:LineTotalAmount>.Value, totals.<ram:AllowanceTotalAmount>.Value})
    End Sub

    <Fact>
    Public Sub AT_row_with_a_rate_is_split_into_three_lines_the_last_under_AE()
        ' One 100,00 line flagged AT at 19%; STEUER gives 110,00 as the taxed basis.
        Dim x = Converted(
            "STEUER|110,00|19,00|",
            "POSITION|KT|1|059100011|Austauschmotor|0|1|50,00|2|100,00|19,00|AT|0")

        Dim lines = x...<ram:IncludedSupplyChainTradeLineItem>
        Assert.Equal({"100.00", "10.00", "-10.00"}, ProgramRun.Values(lines...<ram:LineTotalAmount>))
        Assert.Equal({"S", "S", "AE"}, ProgramRun.Values(lines...<ram:CategoryCode>))
        Assert.Equal({"AT-Ersatzteil", "AT-Ersatzteil", "AT-Ersatzteil"}, ProgramRun.Values(lines...<ram:Description>))
        Assert.Equal({"S 19.00 110.00 20.90", "AE 0 -10.00 0"}, HeaderTaxes(x))
    End Sub

    <Fact>
    Public Sub Old_parts_flag_adds_its_note_zero_rate_lines_are_exempt_and_no_KONDITION_is_due_at_once()
        ' F in the fourth STEUER field, a 20,00 Q row at 19% and a 30,00 W row at 0%, with no
        ' KONDITION row.
        Dim x = Converted(
            "STEUER|20,00|19,00|F",
            "POSITION|Q|1|AT-1|Altteil|0|1|20,00|1|20,00|19,00||0",
            "POSITION|W|2||Mietwagen|0|1|30,00|1|30,00|0,00||0")

        ' 3,80 is 19% of the 20,00 Altteil line, written with a decimal comma inside the note.
        Assert.Equal({"Rechnung enthält 3,80 EUR (Umsatz)Steuer auf Altteile gem. Abschn. 10.5 Abs. 3 UStAE"}, ProgramRun.Values(x...<ram:IncludedNote>.<ram:Content>))
        Assert.Equal({"S", "E"}, ProgramRun.Values(x...<ram:SpecifiedLineTradeSettlement>.<ram:ApplicableTradeTax>.<ram:CategoryCode>))
        Assert.Equal({"S 19.00 20.00 3.80", "E 0 30.00 0"}, HeaderTaxes(x))
        ' The 0% line becomes category E, giving the header tax "E 0 30.00 0" and this exemption
        ' reason.
        Assert.Equal("ohne UST", x...<ram:ExemptionReason>.Value)
        ' Without a KONDITION row the terms say due at once, and the due date equals the KOPF date
        ' 20261201.
        Assert.Equal({"Sofort fällig!", "20261201"}, {x...<ram:SpecifiedTradePaymentTerms>.<ram:Description>.Value, x...<ram:DueDateDateTime>.<udt:DateTimeString>.Value})
    End Sub

    <Fact>
    Public Sub Empty_profile_version_and_format_give_XRechnung_23_in_UBL()
        ' Passing "" for each option is not the same as leaving them out: version 23 is still
        ' written, but as UBL rather than the CII written when the options are absent.
        Dim run = New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample).Start("-c", "rechnung.csv", "-x", "rechnung.xml", "-p", "", "-v", "", "-f", "")

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("rechnung.xml ZUGFeRD Version23 erfolgreich geschrieben", run.Log)
        Assert.Equal("urn:cen.eu:en16931:2017#compliant#urn:xeinkauf.de:kosit:xrechnung_3.0", run.Xml...<cbc:CustomizationID>.Value)
    End Sub

    <Fact>
    Public Sub Long_option_names_ignore_case()
        ' Long option names in mixed case must work like -c and -x.
        Dim run = New ProgramRun().WriteCsv("rechnung.csv", ProgramRun.Sample).Start("--CSV", "rechnung.csv", "--Xml", "rechnung.xml")

        Assert.Equal(0, run.ExitCode)
        Assert.Equal("CrossIndustryInvoice", run.Xml.Root.Name.LocalName)
    End Sub
End Class
