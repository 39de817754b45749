Imports Xunit

''' <summary>The rules and error paths of the documents for an open table: interim bill, order, tickets.</summary>
Public Class TableRuleTests
    Inherits PrintTestBase

    Private Const LF As String = vbLf

    <Fact>
    Public Sub CombineZwischenrechnung_MergesRowsAndTakesDiscountOffNonVoucherSum()
        ' With merging on, the two Cola rows of 2,50 print as one line of 2 x 5,00. The 10%
        ' customer discount is taken only off the non-voucher rows, Cola 5,00 + Wasser 5,00 =
        ' 10,00, so the total is 15,00 - 1,00 = 14,00.
        Setting("GLOBAL", "CombineZwischenrechnung", "1")
        ' In these TBL_TEMP rows the table key 5 sits in the second column, the article name in
        ' the seventh, and quantity and unit price in the eighth and ninth; the GSA row is the
        ' voucher.
        Sql("UPDATE TBL_TISCHE SET KundenRabatt = 10;" &
            "INSERT INTO TBL_TEMP VALUES (1, 5, 1, '20', NULL, NULL, 'Cola', 1, 2.5, '19', '', '', 0, 0), (2, 5, 1, 'GSA', NULL, NULL, 'Gutschein', 1, 5, '0', '', '', 0, 0)," &
            " (3, 5, 1, '20', NULL, NULL, 'Cola', 1, 2.5, '19', '', '', 0, 0), (4, 5, 1, '30', NULL, NULL, 'Wasser', 1, 5, '7', '', '', 0, 0)")

        PrintZR("5", "RechnungPrint")

        Dim sBon As String = Printed()
        Assert.Contains(" 2 x Cola" & LF & "     5,00 EUR" & LF & " 1 x Gutschein" & LF & "     5,00 EUR" & LF &
                        " 1 x Wasser" & LF & "     5,00 EUR" & LF & " 1 x K-Rabatt 10%" & LF, sBon)
        Assert.Contains("Gesamt EUR: 14,00" & LF, sBon)
    End Sub

    <Fact>
    Public Sub InterimBillWithoutMerging_AddsVouchersShowsSeatsAndTakesDiscount()
        ' Without merging, the Cola row prints once with its seat 3 in front and 2 x 2,50 = 5,00.
        ' The voucher's -2 is added as it stands, and 10% of 5,00 gives the -0,50 discount, so the
        ' total is 5,00 - 2,00 - 0,50 = 2,50.
        Sql("UPDATE TBL_TISCHE SET KundenRabatt = 10;" &
            "INSERT INTO TBL_TEMP VALUES (1, 5, 1, '20', 3, NULL, 'Cola', 2, 2.5, '19', '+1', '', 0, 0), (2, 5, 1, 'GSA', NULL, NULL, 'Gutschein', 1, -2, '0', '', '', 0, 0)")
        ' ZutatenPrint set to 0 keeps the '+1' extra off the bill; the ticket test shows that
        ' extra printing as Zwiebeln.
        Setting("GLOBAL", "ZutatenPrint", "0")

        PrintZR("5", "RechnungPrint")

        Dim sBon As String = Printed()
        Assert.Contains(" 3| 2 x Cola" & LF & "     5,00 EUR" & LF, sBon)
        Assert.DoesNotContain("Zwiebeln", sBon)
        Assert.Contains(" 1 x K-Rabatt 10%" & LF & "     -0,50 EUR" & LF, sBon)
        Assert.Contains("Gesamt EUR: 2,50" & LF, sBon)
    End Sub

    <Fact>
    Public Sub EmptyTable_PrintsNothing()
        ' An empty table key and a table with no TBL_TEMP rows must both print nothing from every
        ' document. Bonnummer still reading 0 shows that none of these calls used up a bill
        ' number.
        PrintZR("", "RechnungPrint")
        PrintZR("5", "RechnungPrint")
        PrintOrder("5", "RechnungPrint", 1, 1)
        PrintTalon("5", "RechnungPrint", 1)

        Assert.Null(Printed())
        Assert.Equal("0", INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))
    End Sub

    <Fact>
    Public Sub PrinterKeyWithoutProfile_PrintsNothingAndKeepsBonnummer()
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 1, '20', NULL, NULL, 'Cola', 1, 2.5, '19', '', '', 0, 0)")

        ' A printer key with no printer profile writes no .prn file and leaves Bonnummer at 0,
        ' even though the table has a row.
        PrintOrder("5", "KeinDrucker", 1, 1)
        PrintTalon("5", "KeinDrucker", 1)

        Assert.Empty(IO.Directory.GetFiles(Bin, "*.prn"))
        Assert.Equal("0", INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))
    End Sub

    <Fact>
    Public Sub OrderSaldoFlagsAndCourses_DecideWhatPrints()
        ' Extras are hidden, each '##'-separated side dish prints on its own BL line, and no price
        ' line appears. A Gang line comes before an item whose course differs from the one before
        ' it, so in this data the courses 0, 2, 0 give Gang: 2 before Bier and Gang: 0 before the
        ' last Cola.
        Setting("GLOBAL", "ZutatenSaldoPrint", "0")
        Setting("GLOBAL", "BeilagenSaldoPrint", "1")
        Setting("GLOBAL", "SaldoPreis", "0")
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 2, '20', NULL, 0, 'Cola', 1, 2.5, '19', '+1', 'Eis##Zitrone', 0, 0)," &
            " (2, 5, 2, '30', NULL, 2, 'Bier', 1, 3, '19', '', '', 0, 0), (3, 5, 2, '20', NULL, 0, 'Cola', 1, 2.5, '19', '', '', 0, 0)")

        PrintOrder("5", "RechnungPrint", 2, 1)

        Assert.Contains("Bestellung-Theke 1" & LF & Bytes(27, 33, 0) & New String("-"c, 44) & LF & Bytes(27, 97, 0, 27, 33, 0) &
                        " 1 x Cola" & LF & "     BL: Eis" & LF & "     BL: Zitrone" & LF & "     Gang: 2" & LF & " 1 x Bier" & LF &
                        "     Gang: 0" & LF & " 1 x Cola" & LF & Bytes(27, 33, 0), Printed())
    End Sub

    <Fact>
    Public Sub TalonFlags_DecideWhichExtrasPrintOnEachTicket()
        ' With side dishes off, the quantity of 2 yields two tickets, each with name, price, the
        ' Zwiebeln extra and the dashed rule, and Pommes never appears.
        Setting("GLOBAL", "BeilagenTalonPrint", "0")
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 1, '10', NULL, NULL, 'Schnitzel', 2, 9, '19', '+1', 'Pommes', 0, 0)")

        PrintTalon("5", "RechnungPrint", 1)

        Dim sBon As String = Printed()
        Assert.Equal(2, Occurrences(sBon, "Schnitzel    9 EUR" & LF & "    + Zwiebeln" & LF & Bytes(27, 33, 0) & New String("-"c, 44)))
        Assert.DoesNotContain("Pommes", sBon)
    End Sub
End Class
