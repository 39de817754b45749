Imports System.IO
Imports Xunit

''' <summary>One test a job, through the library as the example calls it.</summary>
Public Class JobTests
    Inherits PrintTestBase

    ''' <summary>
    ''' Lines the library builds end in a bare line feed; only the header and footer text keep
    ''' vbCrLf, as the expectations below show.
    ''' </summary>
    Private Const LF As String = vbLf

    ''' <summary>
    ''' Opens conn and returns sColumn of the first row of sSql, through the OleDbCommand of the
    ''' connection's own library.
    ''' </summary>
    Private Shared Function FirstValue(ByVal conn As Object, ByVal sSql As String, ByVal sColumn As String) As Object
        conn.Open()
        Dim Reader = Activator.CreateInstance(conn.GetType().Assembly.GetType("System.Data.OleDb.OleDbCommand"), sSql, conn).ExecuteReader()
        Assert.True(Reader.Read())
        FirstValue = Reader.Item(sColumn)
        conn.Close()
    End Function

    <Fact>
    Public Sub PrintFromBonNr_PrintsArticlesTotalAndTaxTable()
        ' Order R-1 carries BonNr 1. Rows 1 and 2 belong to it, row 3 is marked cancelled in its
        ' last value, and row 4 belongs to BonNr 2, so only Schnitzel and Saft may print.
        Sql("INSERT INTO TBL_BESTELLUNGEN VALUES ('R-1', 1, 'Bar', '', 'Tisch 5', 0, 7, '', 1, '2026-12-16 12:30:00');" &
            "INSERT INTO tbl_vwaren VALUES (1, 1, '10', 'Schnitzel', 2, 3.5, '19', '', '', '', 0), (2, 1, '11', 'Saft', 1, 2, '7', '', '', '', 0)," &
            " (3, 1, '12', 'Storniert', 1, 9, '19', '', '', '', 1), (4, 2, '13', 'Anderer Bon', 1, 9, '19', '', '', '', 0)")

        PrintFromBonNr("R-1", 1, "RechnungPrint", 0)

        Dim sBon As String = Printed()
        Assert.StartsWith(Bytes(27, 64, 27, 116, 19, 27, 61, 1, 27, 97, 1, 27, 33, 0) & "Gasthaus zur Br" & ChrW(129) & "cke", sBon)
        Assert.Contains("Rechnung: R-1" & LF, sBon)
        ' Each article line is 44 characters: the name padded to 18, the quantity in 3, " x", the
        ' unit price in 8, the rate in 3 plus "%", and the total in 9, so 2 x 3,50 gives 7,00.
        Assert.Contains(Bytes(27, 33, 0) & "Schnitzel           2 x    3,50 19%     7,00" & LF & "Saft                1 x    2,00  7%     2,00" & LF, sBon)
        Assert.DoesNotContain("Storniert", sBon)
        Assert.DoesNotContain("Anderer Bon", sBon)
        Assert.Contains("Gesamt EUR: 9,00" & LF, sBon)
        ' The tax table splits each gross sum. 7,00 / 1,19 gives 5,88 net and 1,12 tax, and 2,00 /
        ' 1,07 gives 1,87 net and 0,13 tax; the letters come from TBL_TAX.
        Assert.Contains("A=  19%      7,00     5,88     1,12" & LF & "B=   7%      2,00     1,87     0,13" & LF, sBon)
        Assert.Contains("Zahlart: Bar  9,00 EUR" & LF & "Datum 16.12.2026 12:30:00" & LF & "Bediener: Anna" & LF & "Kasse: 1" & LF, sBon)
        ' ConvertToZeichen sends ü as 129, and after the footer the job ends with the sequence the
        ' rule tests call the cut.
        Assert.EndsWith("Vielen Dank f" & ChrW(129) & "r Ihren Besuch!" & vbCrLf & LF & Bytes(27, 33, 0, 27, 100, 1, 29, 86, 66, 0), sBon)
    End Sub

    <Fact>
    Public Sub PrintZR_PrintsInterimBillWithTotal()
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 1, '10', NULL, NULL, 'Schnitzel', 2, 3.5, '19', '', '', 0, 0), (2, 5, 1, '11', NULL, NULL, 'Saft', 1, 2, '7', '', '', 0, 0)")

        PrintZR("5", "RechnungPrint")

        Dim sBon As String = Printed()
        Assert.Contains("Zwischenrechnung" & LF, sBon)
        Assert.Contains("Tisch 5 - Terrasse" & LF, sBon)
        ' The interim bill prints the quantity and the name, then the line total (2 x 3,50 = 7,00)
        ' on a line of its own.
        Assert.Contains(" 2 x Schnitzel" & LF & "     7,00 EUR" & LF & " 1 x Saft" & LF & "     2,00 EUR" & LF, sBon)
        Assert.Contains("Gesamt EUR: 9,00" & LF, sBon)
        ' The level and the waiter come from the base class's rows for table 5: level 2 is
        ' Terrasse and staff 7 is Anna Schäfer, whose ä goes out as 132.
        Assert.Contains("Bediener: Anna Sch" & ChrW(132) & "fer" & LF, sBon)
    End Sub

    <Fact>
    Public Sub PrintOrder_PrintsNewQuantitiesAndAdvancesBonnummer()
        Setting("GLOBAL", "Bonnummer", "41")
        Dim Before As String() = File.ReadAllLines(Path.Combine(Bin, "settings.ini"))
        ' Only group 1 (the third value) prints for ARTIKELMODE 1, so Bier is left out. The
        ' expectations fit the thirteenth value being the quantity already sent: Schnitzel prints
        ' 3 − 1 = 2, and Salat's 1 − 1 = 0 prints nothing.
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 1, '10', 3, 1, 'Suppe', 1, 4, '7', '+1', 'Brot', 0, 0)," &
            " (2, 5, 1, '11', NULL, 2, 'Schnitzel', 3, 3.5, '19', '', '', 1, 0), (3, 5, 1, '12', NULL, 2, 'Salat', 1, 3, '7', '', '', 1, 0)," &
            " (4, 5, 2, '13', NULL, 2, 'Bier', 1, 3, '19', '', '', 0, 0)")

        PrintOrder("5", "RechnungPrint", 1, 1)

        Dim sBon As String = Printed()
        Assert.Contains("Tisch 5 - Terrasse" & LF, sBon)
        Assert.Contains("Bediener:Anna Sch" & ChrW(132) & "fer" & LF, sBon)
        Assert.Contains("Bestellung-K" & ChrW(129) & "che 42" & LF, sBon)
        Assert.Contains("     Gang: 1" & LF & " 3 1 x Suppe" & LF & "     + Zwiebeln" & LF & "     BL: Brot" & LF &
                        "     Gang: 2" & LF & " 2 x Schnitzel" & LF & "     3,50 EUR" & LF, sBon)
        Assert.DoesNotContain("Salat", sBon)
        Assert.DoesNotContain("Bier", sBon)
        Dim After As String() = File.ReadAllLines(Path.Combine(Bin, "settings.ini"))
        ' Apart from Bonnummer going from 41 to 42, settings.ini must come back line for line as
        ' it was.
        Before(Array.IndexOf(Before, "Bonnummer=41")) = "Bonnummer=42"
        Assert.Equal(Before, After)
    End Sub

    <Fact>
    Public Sub PrintTalon_PrintsOneTicketPerUnitAndAdvancesBonnummer()
        Setting("GLOBAL", "Bonnummer", "41")
        ' Bier's quantity 3 gives tickets 42-1 to 42-3 with three cuts in all, while the Bonnummer
        ' advances only once for the whole job.
        Sql("INSERT INTO TBL_TEMP VALUES (1, 5, 2, '13', NULL, NULL, 'Bier', 3, 3.2, '19', '', '', 0, 1), (2, 5, 2, '14', NULL, NULL, 'Wasser', 0.5, 2, '7', '', '', 0, 0)")

        PrintTalon("5", "RechnungPrint", 2)

        Dim sBon As String = Printed()
        For Each sTicket As String In {"Bon Nr. 42-1 " & LF, "Bon Nr. 42-2 " & LF, "Bon Nr. 42-3 " & LF}
            Assert.Contains(sTicket & Bytes(27, 33, 0, 27, 97, 0, 27, 33, 0, 27, 33, 0, 27, 33, 0) & "Tisch 5 - Terrasse" & LF, sBon)
        Next
        Assert.DoesNotContain("Bon Nr. 42-4", sBon)
        Assert.Equal(2, Occurrences(sBon, "Bier    3,2 EUR" & LF))
        Assert.Contains("Wasser    2 EUR" & LF, sBon)
        Assert.Equal(3, Occurrences(sBon, Bytes(29, 86, 66, 0)))
        Assert.Equal("42", INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))
    End Sub

    <Fact>
    Public Sub OpenDraw_SendsDrawerSequenceOverSerialPort()
        ' The drawer sequence is 11 bytes long, so the helper waits until that many have reached
        ' the serial log.
        Dim sReceived As String = DrawerReceives(AddressOf openDraw, 11)

        Assert.Equal(Bytes(27, 64, 27, 61, 1, 27, 112, 0, 25, 120, 10), sReceived)
    End Sub

    <Fact>
    Public Sub GetGSBonPrint_PrintsVoucherWithValueAndEan13()
        ' Under de-DE, "25,5" is printed with two decimals. Copy 0 leaves out the KOPIE mark, and
        ' the ü in the customer text becomes 129.
        getGSBonPrint("55", "400000000001", "F" & ChrW(252) & "r Max", "Alles Gute", "01.01.2027", "31.12.2027", "25,5", 0)

        Dim sBon As String = Printed()
        Assert.Contains(" Gutschein: 55" & LF, sBon)
        Assert.Contains(" Wert: 25,50 EUR" & LF, sBon)
        Assert.Contains("Alles Gute" & LF, sBon)
        Assert.Contains("F" & ChrW(129) & "r Max" & LF, sBon)
        Assert.Contains("Gutschein g" & ChrW(129) & "ltig:" & LF & " von 01.01.2027 bis 31.12.2027" & LF, sBon)
        Assert.Contains(Bytes(29, 107, 2) & "400000000001" & Bytes(0), sBon)
        Assert.DoesNotContain("KOPIE", sBon)
    End Sub

    <Fact>
    Public Sub GetConnection_OpensDatabaseNamedBySettings()
        ' The password setting is stored in the encrypted form that StrCrypt gives with key 87.
        Setting("GLOBAL", "DBPass", StrCrypt("geheim", 87, True))

        Assert.Equal("Terrasse", FirstValue(DBHelper.GetConnection(), "SELECT Bezeichnung FROM TBL_EBENE", "Bezeichnung"))
    End Sub

    <Fact>
    Public Sub GetConnectionProtokoll_OpensDataProtokolPosdb()
        Dim sFile As String = Path.Combine(Bin, "data", "protokol.posdb")
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        ' Deleting the file first lets CREATE TABLE run again when the test repeats.
        File.Delete(sFile)
        Sql("CREATE TABLE Protokoll (Eintrag TEXT); INSERT INTO Protokoll VALUES ('Start')", sFile)

        Assert.Equal("Start", FirstValue(DBHelper.GetConnectionProtokoll(), "SELECT Eintrag FROM Protokoll", "Eintrag"))
    End Sub
End Class
