Imports Xunit

''' <summary>The rules and error paths of PrintFromBonNr.</summary>
Public Class ReceiptRuleTests
    Inherits PrintTestBase

    Private Const LF As String = vbLf

    Public Sub New()
        ' Every test here works on order R-1, BonNr 1, paid by Karte, with the customer text Firma
        ' Meier and staff 7.
        Sql("INSERT INTO TBL_BESTELLUNGEN VALUES ('R-1', 1, 'Karte', 'Firma Meier', '', 0, 7, '', 1, '2026-12-16 12:30:00')")
    End Sub

    <Fact>
    Public Sub CombineRechnung_MergesAdjacentEqualRowsAndWritesLastGroupIfAny()
        Setting("GLOBAL", "CombineRechnung", "1")
        ' The three Cola rows (PLU 20) are expected before Bier. The two 2,50 rows merge into "2
        ' x", while 2,80 stays a line of its own, so the total is 5,00 + 2,80 + 3,00 = 10,80. R-2
        ' holds only a cancelled row.
        Sql("INSERT INTO tbl_vwaren VALUES (1, 1, '20', 'Cola', 1, 2.5, '19', '', '', '', 0), (2, 1, '30', 'Bier', 1, 3, '19', '', '', '', 0)," &
            " (3, 1, '20', 'Cola', 1, 2.5, '19', '', '', '', 0), (4, 1, '20', 'Cola', 1, 2.8, '19', '', '', '', 0);" &
            "INSERT INTO TBL_BESTELLUNGEN VALUES ('R-2', 2, 'Bar', '', '', 0, 7, '', 1, '2026-12-16 12:30:00');" &
            "INSERT INTO tbl_vwaren VALUES (5, 2, '20', 'Cola', 1, 2.5, '19', '', '', '', 1)")

        PrintFromBonNr("R-1", 1, "RechnungPrint", 0)
        Dim sBon As String = Printed()
        PrintFromBonNr("R-2", 1, "RechnungPrint", 0)
        ' Printed reads the whole .prn file, which keeps growing within a test, so the second job
        ' is the text after the first one.
        Dim sStorniert As String = Printed().Substring(sBon.Length)

        Assert.Contains("Cola                2 x    2,50 19%     5,00" & LF & "Cola                1 x    2,80 19%     2,80" & LF &
                        "Bier                1 x    3,00 19%     3,00" & LF, sBon)
        Assert.Contains("Gesamt EUR: 10,80" & LF, sBon)
        ' With no article left, the section between the two rules of 44 dashes stays empty and the
        ' total is 0,00.
        Assert.Contains("Rechnung: R-2" & LF & Bytes(27, 33, 0) & New String("-"c, 44) & LF & Bytes(27, 97, 0, 27, 33, 0, 27, 33, 0) & New String("-"c, 44), sStorniert)
        Assert.Contains("Gesamt EUR: 0,00" & LF, sStorniert)
    End Sub

    <Fact>
    Public Sub ZutatenPrintAndBeilagenPrint_DecideWhichExtrasPrint()
        ' The ingredients '+1, -1' both name ingredient 1, Zwiebeln, each with its own sign, and
        ' the side dishes are split at "##".
        Sql("INSERT INTO tbl_vwaren VALUES (1, 1, '10', 'Schnitzel', 1, 9, '19', '+1, -1', 'Pommes##Salat', '', 0)")
        Setting("GLOBAL", "ZutatenPrint", "0")

        PrintFromBonNr("R-1", 1, "RechnungPrint", 0)
        Dim sOhneZutaten As String = Printed()
        Setting("GLOBAL", "ZutatenPrint", "1")
        Setting("GLOBAL", "BeilagenPrint", "0")
        PrintFromBonNr("R-1", 1, "RechnungPrint", 0)
        Dim sBeide As String = Printed().Substring(sOhneZutaten.Length)

        Assert.DoesNotContain("Zwiebeln", sOhneZutaten)
        Assert.Contains(LF & "    BL: Pommes" & LF & "    BL: Salat" & LF, sOhneZutaten)
        ' ZutatenPrint 1 prints each ingredient as its sign, a space and its name. BeilagenPrint 0
        ' drops the side dishes, and the total stays 9,00.
        Assert.Contains(LF & "    + Zwiebeln" & LF & "    - Zwiebeln" & LF, sBeide)
        Assert.DoesNotContain("Pommes", sBeide)
        Assert.Contains("Gesamt EUR: 9,00", sBeide)
    End Sub

    <Fact>
    Public Sub CashDrawPort1_AppendsDrawerCommandAfterTheCut()
        Sql("INSERT INTO tbl_vwaren VALUES (1, 1, '10', 'Saft', 1, 2, '7', '', '', '', 0)")

        PrintFromBonNr("R-1", 1, "RechnungPrint", 1)
        Dim sMitLade As String = Printed()
        PrintFromBonNr("R-1", 1, "RechnungPrint", 0)

        ' Drawer 1 adds the drawer command after the cut, while drawer 0 ends with the cut alone.
        Assert.EndsWith(Bytes(29, 86, 66, 0, 27, 112, 0, 25, 250), sMitLade)
        Assert.EndsWith(Bytes(29, 86, 66, 0), Printed())
    End Sub

    <Fact>
    Public Sub CashDrawPort2_OpensDrawerOverSerialPortBeforePrinting()
        Setting("DRUCKER", "CashDrawPort", "2")
        Sql("INSERT INTO tbl_vwaren VALUES (1, 1, '10', 'Saft', 1, 2, '7', '', '', '', 0)")

        ' With CashDrawPort 2, the drawer gets the same 11 bytes as openDraw over the serial port,
        ' and the print job still ends with the cut.
        Dim sLade As String = DrawerReceives(Sub() PrintFromBonNr("R-1", 1, "RechnungPrint", 1), 11)

        Assert.Equal(Bytes(27, 64, 27, 61, 1, 27, 112, 0, 25, 120, 10), sLade)
        Assert.EndsWith(Bytes(29, 86, 66, 0), Printed())
    End Sub

    <Fact>
    Public Sub BBelegLayout_UsesItsOwnHeaderFooterAndAlignment()
        Sql("INSERT INTO tbl_vwaren VALUES (1, 1, '10', 'Saft', 1, 2, '7', '', '', '', 0)")

        ' Mode 2 uses its own header and footer, left-aligned and without the thank-you text, and
        ' it prints the customer text.
        PrintFromBonNr("R-1", 2, "RechnungPrint", 0)

        Dim sBon As String = Printed()
        Assert.Contains(Bytes(27, 97, 0, 27, 33, 0) & "Gasthaus zur Br" & ChrW(129) & "cke" & vbCrLf & "Bewirtungsbeleg", sBon)
        Assert.Contains(Bytes(27, 97, 0, 27, 33, 0) & "Anlass der Bewirtung:" & vbCrLf & vbCrLf & "Unterschrift:", sBon)
        Assert.DoesNotContain("Vielen Dank", sBon)
        Assert.Contains("Zahlart: Karte  2,00 EUR" & LF, sBon)
        Assert.Contains("Firma Meier" & LF, sBon)
    End Sub

    <Fact>
    Public Sub EmptyOrUnknownBillNumber_ShowsMessageAndPrintsNothing()
        Assert.Equal({"keine Bonnummer!"}, Messages(Sub() PrintFromBonNr("", 1, "RechnungPrint", 0)))
        Assert.Equal({"Bonnummer nicht gefunden!"}, Messages(Sub() PrintFromBonNr("R-404", 1, "RechnungPrint", 0)))
        ' Neither call creates a .prn file, so Printed gives Nothing.
        Assert.Null(Printed())
    End Sub
End Class
