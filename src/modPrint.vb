Imports System.Data.OleDb
Imports System.IO
Imports System.Text

''' <summary>
''' Holds only Subs and no fields, so every call starts from fresh local state; the settings file
''' and the database are the only things the Subs share.
''' </summary>
Public Module modPrint
    ''' <summary>
    ''' Prints the final invoice for the order number strBonNr: header values come from
    ''' TBL_BESTELLUNGEN, tax rates from TBL_TAX, and item rows from tbl_vwaren via the item number
    ''' that setBonNrFromOrder derives. intPrintMode selects the header and footer key set (1 the
    ''' Bon keys, 2 the BBeleg keys), strPrinter names a DRUCKER key whose value picks printer
    ''' profile 1, 2 or 3, and iDrawer = 1 allows the cash drawer to be opened. Besides the item
    ''' lines it prints the gross total, a per-rate tax breakdown, payment method, date, operator
    ''' and register.
    ''' </summary>
    Public Sub PrintFromBonNr(ByVal strBonNr As String, ByVal intPrintMode As Integer, ByVal strPrinter As String, ByVal iDrawer As Integer)
        Dim sPrinterName As String = ""
        Dim sBon As String = ""
        Dim sCutter As String = ""
        Dim sCashDraw As String = ""
        Dim sTitleFont As String = ""
        Dim sInhaltFont As String = ""
        Dim sLineFeed As String = ""
        Dim sCashDrawPort As String = ""
        Dim iLogoVorne As Integer = 0
        Dim iLogoModusVorne As Integer = 0
        Dim iPaperWidth As Integer = 0
        Dim iLogoUnten As Integer = 0
        Dim iLogoModusUnten As Integer = 0
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Command As OleDbCommand
        ' Tax buffer of 11 rows (indices 0 to 10) by four text columns: 0 the TBL_TAX ID, 1 the
        ' rate as text, 2 the label, 3 the running gross of all product lines whose tax text
        ' equals column 1. The rate is matched as text, so "19" and "19.0" are different buckets.
        ' A twelfth TBL_TAX row overflows the first index inside the Try below; the Catch shows
        ' the message and the remaining rows are not read.
        Dim strTax(10, 3) As String
        ' Gross total of price × quantity over every product line; it is printed both as Gesamt
        ' and in the payment line, and no discount is taken off it in this Sub.
        Dim dSumme As Double = 0
        Dim sCashMode As String = ""
        Dim sPaidDate As String = ""
        Dim sTischText As String = ""
        Dim sKundenText As String = ""
        Dim dRabatt As Double
        Dim iPersonalID As Integer
        Dim strBedienerName As String = ""
        Dim iKassenID As Integer
        Dim sArtikel As String = ""
        ' Created in code and never placed on a form, so it serves purely as a row buffer. Product
        ' rows have six cells ID, PLU, Name, Menge, Preis, MwSt (SubItems 0 to 5); each product is
        ' followed by its detail rows, which carry ZT or BL in the PLU cell, their text in the
        ' Name cell and empty strings elsewhere.
        Dim Liste As ListView
        ' Flags from the settings: 1 means ZT lines, respectively BL lines, are printed under
        ' their product; any other integer hides them. Both are read once before the database work
        ' starts.
        Dim iSetBP As Integer = 0
        Dim iSetBS As Integer = 0
        ' When 1, consecutive item rows that match in name, price, ingredients and side text are
        ' merged into one line with summed quantity; otherwise every database row becomes its own
        ' line.
        Dim iCombineRechnung As Integer = 0
        ' These hold the group currently being merged; the group is written to the list only when
        ' a row that differs arrives or after the last row has been read.
        Dim sProdID As String = ""
        Dim sPlu As String = ""
        Dim sProdName As String = ""
        Dim dProdVol As Double = 0
        Dim strProdPrice As String = ""
        Dim sProdTax As String = ""
        Dim sZutaten As String = ""
        Dim sBeilage As String = ""
        ' Reused for splitting both the comma-separated ingredient codes and the ##-separated side
        ' texts.
        Dim _tmpTextCode() As String
        Dim dPaid As Double = 0
        Dim sMwSt As String = ""
        Dim sCurrency As String = ""
        Dim sSmCurrency As String = ""
        Dim _BonFontInhalt As Integer = 0
        Dim _BonFontHeaderContent As Integer = 0
        Dim _BonFontFooterContent As Integer = 0
        Dim _BonHeaderContent As String = ""
        Dim _BonFooterContent As String = ""
        Dim _BonPrintWidth As Integer = 0
        Dim _BonHeaderAlign As Integer = 0
        Dim _BonFooterAlign As Integer = 0
        Dim iHeaderAlign As Integer = 0
        Dim iFooterAlign As Integer = 0

        'Start Bedienername lesen
        iSetBP = CInt(INI_ReadValueFromSettFile("GLOBAL", "ZutatenPrint", ""))
        ' CInt throws on an empty or non-numeric value and these three reads sit before any Try,
        ' so ZutatenPrint, BeilagenPrint and CombineRechnung must each hold an integer or the
        ' exception reaches the caller before anything is checked or printed.
        iSetBS = CInt(INI_ReadValueFromSettFile("GLOBAL", "BeilagenPrint", ""))
        iCombineRechnung = CInt(INI_ReadValueFromSettFile("GLOBAL", "CombineRechnung", ""))
        Dim conn As OleDbConnection = DBHelper.GetConnection

        ' An empty order number stops the method with a message before any query runs.
        If strBonNr = "" Then
            MessageBox.Show("keine Bonnummer!")
            Exit Sub
        End If

        'Start Rechnung aus Bestellungen lesen
        Dim iTEL As Integer = 0
        Try
            ' Parameterized lookup of the order header. If several rows share the number the loop
            ' keeps the values of the last one read, and iTEL counts the rows so that zero hits
            ' can be told apart below. strBonNr is overwritten with the stored Rechnungsnr, which
            ' is the value printed in the title.
            Command = New OleDbCommand("Select * FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?", conn)
            Command.Parameters.AddWithValue("@Rechnungsnr", strBonNr)
            conn.Open()
            Reader = Command.ExecuteReader()
            While Reader.Read
                ' IIf always evaluates both arguments, which is harmless here because reading a
                ' DBNull item just returns DBNull; the IsDBNull test substitutes an empty string
                ' or 0 before the implicit conversion to the target variable.
                sCashMode = IIf(IsDBNull(Reader.Item("Cashmode")) = True, "", Reader.Item("Cashmode"))
                strBonNr = IIf(IsDBNull(Reader.Item("Rechnungsnr")) = True, "", Reader.Item("Rechnungsnr"))
                sKundenText = IIf(IsDBNull(Reader.Item("KundenText")) = True, "", Reader.Item("KundenText"))
                sTischText = IIf(IsDBNull(Reader.Item("TischText")) = True, "", Reader.Item("TischText"))
                dRabatt = IIf(IsDBNull(Reader.Item("KundenRabatt")) = True, 0, Reader.Item("KundenRabatt"))
                iPersonalID = IIf(IsDBNull(Reader.Item("PersonalID")) = True, 0, Reader.Item("PersonalID"))
                sArtikel = IIf(IsDBNull(Reader.Item("Artikel")) = True, "", Reader.Item("Artikel"))
                iKassenID = IIf(IsDBNull(Reader.Item("KassenID")) = True, 0, Reader.Item("KassenID"))
                sPaidDate = IIf(IsDBNull(Reader.Item("Datum")) = True, "", Reader.Item("Datum"))
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            ' A database error is shown and the method continues; iTEL then counts only rows read
            ' before the failure, so a failure before the first row ends in the not-found exit
            ' below.
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try
        Reader = Nothing
        Command = Nothing
        ' No header row means nothing can be printed; the user gets a message and no printer is
        ' opened.
        If iTEL = 0 Then
            MessageBox.Show("Bonnummer nicht gefunden!")
            Exit Sub
        End If

        ' With BedienerName = 1 the operator's name is looked up through setPersonalName; any
        ' other value prints the numeric PersonalID instead.
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            strBedienerName = setPersonalName(iPersonalID, 1, 0, iKassenID)
        Else
            strBedienerName = CStr(iPersonalID)
        End If

        'Start MwSt lesen
        Liste = New ListView
        ' iTEL is reused as the write index into strTax, starting at row 0.
        iTEL = 0

        Try
            ' Ordered by ID so that the tax lines in the footer always come out in the same
            ' sequence.
            Command = New OleDbCommand("SELECT ID, tax, bez From TBL_TAX ORDER BY ID", conn)
            conn.Open()
            Reader = Command.ExecuteReader()
            While Reader.Read
                strTax(iTEL, 0) = IIf(IsDBNull(Reader.Item("ID")) = True, "0", Reader.Item("ID")) 'Nummer
                strTax(iTEL, 1) = IIf(IsDBNull(Reader.Item("tax")) = True, "0", Reader.Item("tax")) 'Prozentsatz
                strTax(iTEL, 2) = IIf(IsDBNull(Reader.Item("bez")) = True, "", Reader.Item("bez")) 'MwSt Text
                strTax(iTEL, 3) = "0" 'Netto
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try
        Command = Nothing
        ' Reader is set only when this block created one, because the previous block left it as
        ' Nothing, so the close runs only for the tax query.
        If Not Reader Is Nothing Then Reader.Close()
        Reader = Nothing

        ' The invoice number is mapped to the item number used by tbl_vwaren; an empty result
        ' stops the method. The mapped value is joined into the SQL text unquoted, so it has to be
        ' something the query parser reads as a literal, such as a plain number.
        Dim sBonNr As String = setBonNrFromOrder(strBonNr)
        If sBonNr = "" Then
            MessageBox.Show("Bonnummer nicht gefunden!")
            Exit Sub
        End If

        'start Artikel lesen
        Dim _sqlCommand As String = ""
        ' Merging only joins neighbouring rows, so the merge mode sorts by PLU, name and price to
        ' bring equal products together; the other mode keeps entry order by ID. Rows whose Storno
        ' converts to True are left out in both modes.
        If iCombineRechnung = 1 Then
            _sqlCommand = "SELECT [ID], PLU, ProdName, ProdVol, ProdPrice, ProdTax, vZutaten, vBeilage, vZutatenText FROM tbl_vwaren WHERE CBool(Storno) = false AND BonNr = " & setBonNrFromOrder(strBonNr) & " ORDER BY PLU ASC, ProdName ASC, ProdPrice ASC"
        Else
            _sqlCommand = "SELECT [ID], PLU, ProdName, ProdVol, ProdPrice, ProdTax, vZutaten, vBeilage, vZutatenText FROM tbl_vwaren WHERE CBool(Storno) = false AND BonNr = " & setBonNrFromOrder(strBonNr) & " ORDER BY ID ASC"
        End If
        Try
            Liste.Clear()
            Liste.View = View.Details
            Liste.Columns.Add("ID", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("PLU", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Name", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("Menge", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Preis", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("MwSt.", 50, HorizontalAlignment.Left)

            Command = New OleDbCommand(_sqlCommand, conn)
            conn.Open()
            Reader = Command.ExecuteReader()
            iTEL = 0
            ' Each pass either extends the open group, flushes it and opens a new one, or (without
            ' merging) copies the row straight into the list with its detail rows.
            While Reader.Read
                If iCombineRechnung = 1 Then
                    ' iTEL = 0 marks the very first row, which only opens a group. The detail For
                    ' loops in a flush reuse iTEL but leave it at UBound + 1, never below 1, and
                    ' the increment at the end of the pass raises it further, so it never returns
                    ' to 0.
                    If iTEL = 0 Then
                        sProdID = Reader.Item("ID").ToString
                        sPlu = Reader.Item("PLU").ToString
                        sProdName = Reader.Item("ProdName").ToString
                        dProdVol = CDbl(Reader.Item("ProdVol").ToString)
                        strProdPrice = Reader.Item("ProdPrice").ToString
                        sZutaten = Reader.Item("vZutaten").ToString
                        sBeilage = Reader.Item("vBeilage").ToString
                        sProdTax = Reader.Item("ProdTax").ToString
                    Else
                        ' Match keys are name, price text, ingredient codes and side text; PLU, ID
                        ' and tax are not compared, so the merged line keeps the ID, PLU and tax
                        ' of the first row of its group. Example: Cola 2.50 ×1, Cola 2.50 ×2,
                        ' Wasser 2.00 ×1 become Cola with quantity 3 and Wasser with quantity 1.
                        If sProdName = Reader.Item("ProdName").ToString And _
                           strProdPrice = Reader.Item("ProdPrice").ToString And _
                           sZutaten = Reader.Item("vZutaten").ToString And _
                           sBeilage = Reader.Item("vBeilage").ToString Then
                            dProdVol = dProdVol + CDbl(Reader.Item("ProdVol").ToString)
                        Else
                            ' Flush: the finished group is written as a product row, followed by
                            ' one ZT row per ingredient code and one BL row per side text, so
                            ' detail rows always sit directly under their product.
                            Dim tmpItems As ListViewItem
                            tmpItems = Liste.Items.Add(sProdID)
                            tmpItems.SubItems.Add(sPlu)
                            tmpItems.SubItems.Add(sProdName)
                            tmpItems.SubItems.Add(CStr(dProdVol))
                            tmpItems.SubItems.Add(strProdPrice)
                            tmpItems.SubItems.Add(sProdTax)

                            If Not sZutaten = "" Then
                                ' Codes are comma-separated; each is trimmed, its first character
                                ' and the rest are passed separately to ZutatenFromID. Example:
                                ' "A12, B3" gives the calls ("A", "12") and ("B", "3").
                                _tmpTextCode = Split(sZutaten, ",")
                                For iTEL = 0 To UBound(_tmpTextCode)
                                    tmpItems = Liste.Items.Add("")
                                    tmpItems.SubItems.Add("ZT")
                                    tmpItems.SubItems.Add(ZutatenFromID(Left(Trim(_tmpTextCode(iTEL)), 1), Mid(Trim(_tmpTextCode(iTEL)), 2)))
                                    tmpItems.SubItems.Add("")
                                    tmpItems.SubItems.Add("")
                                    tmpItems.SubItems.Add("")
                                Next
                            End If

                            If Not sBeilage = "" Then
                                ' Side texts are split on "##" and each part is stored with a "BL:
                                ' " prefix. Example: "Pommes##Salat" yields the rows "BL: Pommes"
                                ' and "BL: Salat".
                                _tmpTextCode = Split(sBeilage, "##")
                                For iTEL = 0 To UBound(_tmpTextCode)
                                    tmpItems = Liste.Items.Add("")
                                    tmpItems.SubItems.Add("BL")
                                    tmpItems.SubItems.Add("BL: " & _tmpTextCode(iTEL))
                                    tmpItems.SubItems.Add("")
                                    tmpItems.SubItems.Add("")
                                    tmpItems.SubItems.Add("")
                                Next
                            End If

                            ' The row that broke the match becomes the new open group, so its
                            ' quantity is not lost.
                            sProdID = Reader.Item("ID").ToString
                            sPlu = Reader.Item("PLU").ToString
                            sProdName = Reader.Item("ProdName").ToString
                            dProdVol = CDbl(Reader.Item("ProdVol").ToString)
                            strProdPrice = Reader.Item("ProdPrice").ToString
                            sZutaten = Reader.Item("vZutaten").ToString
                            sBeilage = Reader.Item("vBeilage").ToString
                            sProdTax = Reader.Item("ProdTax").ToString
                        End If
                    End If
                Else
                    ' Without merging the quantity stays the raw database text instead of going
                    ' through CDbl and CStr, and each row is followed by its own detail rows.
                    Dim items As ListViewItem
                    items = Liste.Items.Add(Reader.Item("ID").ToString)
                    items.SubItems.Add(Reader.Item("PLU").ToString)
                    items.SubItems.Add(Reader.Item("ProdName").ToString)
                    items.SubItems.Add(Reader.Item("ProdVol").ToString)
                    items.SubItems.Add(Reader.Item("ProdPrice").ToString)
                    items.SubItems.Add(Reader.Item("ProdTax").ToString)

                    sZutaten = Reader.Item("vZutaten").ToString
                    sBeilage = Reader.Item("vBeilage").ToString
                    If Not sZutaten = "" Then
                        _tmpTextCode = Split(sZutaten, ",")
                        For iTEL = 0 To UBound(_tmpTextCode)
                            items = Liste.Items.Add("")
                            items.SubItems.Add("ZT")
                            items.SubItems.Add(ZutatenFromID(Left(Trim(_tmpTextCode(iTEL)), 1), Mid(Trim(_tmpTextCode(iTEL)), 2)))
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                        Next
                    End If

                    If Not sBeilage = "" Then
                        _tmpTextCode = Split(sBeilage, "##")
                        For iTEL = 0 To UBound(_tmpTextCode)
                            items = Liste.Items.Add("")
                            items.SubItems.Add("BL")
                            items.SubItems.Add("BL: " & _tmpTextCode(iTEL))
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                        Next
                    End If
                End If
                ' Counts processed rows; only its zero or non-zero state matters for the merge
                ' logic.
                iTEL = iTEL + 1
            End While
            conn.Close()
            ' The last group is still pending when the reader ends, so it is written here if a row was
            ' read.
            If iCombineRechnung = 1 And Not sProdID = "" Then
                Dim items As ListViewItem
                items = Liste.Items.Add(sProdID)
                items.SubItems.Add(sPlu)
                items.SubItems.Add(sProdName)
                items.SubItems.Add(CStr(dProdVol))
                items.SubItems.Add(strProdPrice)
                items.SubItems.Add(sProdTax)

                If Not sZutaten = "" Then
                    _tmpTextCode = Split(sZutaten, ",")
                    For iTEL = 0 To UBound(_tmpTextCode)
                        items = Liste.Items.Add("")
                        items.SubItems.Add("ZT")
                        items.SubItems.Add(ZutatenFromID(Left(Trim(_tmpTextCode(iTEL)), 1), Mid(Trim(_tmpTextCode(iTEL)), 2)))
                        items.SubItems.Add("")
                        items.SubItems.Add("")
                        items.SubItems.Add("")
                    Next
                End If

                If Not sBeilage = "" Then
                    _tmpTextCode = Split(sBeilage, "##")
                    For iTEL = 0 To UBound(_tmpTextCode)
                        items = Liste.Items.Add("")
                        items.SubItems.Add("BL")
                        items.SubItems.Add("BL: " & _tmpTextCode(iTEL))
                        items.SubItems.Add("")
                        items.SubItems.Add("")
                        items.SubItems.Add("")
                    Next
                End If
            End If

        Catch ex As Exception
            ' Unlike the earlier blocks, a failure while reading items ends the method, so a
            ' partial item list is never printed.
            conn.Close()
            MessageBox.Show(Err.Description)
            Exit Sub
        End Try
        'End Artikel lesen

        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            ' The DRUCKER value under the key named by strPrinter selects which group of keys
            ' describes the printer. Any other value leaves the printer name empty and the paper
            ' width 0, which gives a separator width of 4. Paper width and logo numbers are
            ' assigned from text implicitly, so a non-numeric value throws here.
            Case "1" 'Bondrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                ' Decides later how the drawer is opened: 1 through the printer job, 2 through
                ' openDraw on a serial port.
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2" 'Küchendrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort2", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3" 'Theke
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort3", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
        End Select
        'variablen festlegen
        Dim j As Integer
        ' Separator length in characters. Examples: a paper value of 80 gives 80 / 2 + 4 = 44; 58
        ' gives 33; 57 gives 32.5, which CInt rounds to the even 32.
        Dim iLineWidth As Integer = CInt(iPaperWidth / 2 + 4)
        Dim sTrennLinie As String = New String("-"c, iLineWidth)
        Dim sGrossLinie As String = New String("="c, iLineWidth)
        ' Thirty spaces used as left padding: Right(sFreezeZeichen & value, n) right-aligns value
        ' in a column n wide, as long as it is at most 30 characters.
        Dim sFreezeZeichen As String = New String(" "c, 30)
        sCurrency = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        sSmCurrency = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        _BonFontHeaderContent = 0
        _BonFontInhalt = 0
        _BonFontFooterContent = 0
        _BonHeaderContent = ""
        _BonFooterContent = ""
        _BonPrintWidth = 0
        _BonHeaderAlign = 0
        _BonFooterAlign = 0

        ' Header and footer files are read as Windows-1252 text.
        Dim TFrom As Encoding = Encoding.GetEncoding(1252)

        ' Any intPrintMode other than 1 or 2 leaves the header and footer empty, the font bytes 0
        ' and the alignment left. File.ReadAllText and CInt sit outside any Try, so a missing file
        ' or non-numeric value reaches the caller before the printer is opened.
        If intPrintMode = 1 Then
            _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
            _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
            _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
            _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), TFrom)
            _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), TFrom)
            _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
            _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
            _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))
        ElseIf intPrintMode = 2 Then
            _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BBelegHeaderFont", ""))
            _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BBelegInhaltFont", ""))
            _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BBelegFooterFont", ""))
            _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BBelegHeaderFile", ""), TFrom)
            _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BBelegFooterFile", ""), TFrom)
            _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BBelegWidth", ""))
            _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BBelegHeaderPosition", ""))
            _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BBelegFooterPosition", ""))
        End If

        ' Converts the setting to the ESC/POS alignment byte, where 0 is left, 1 centre and 2
        ' right: setting 1 becomes 2 (right) and setting 2 becomes 1 (centre). Values other than 0
        ' to 2 leave the byte at 0.
        Select Case _BonHeaderAlign
            Case 0
                iHeaderAlign = 0
            Case 1
                iHeaderAlign = 2
            Case 2
                iHeaderAlign = 1
        End Select
        Select Case _BonFooterAlign
            Case 0
                iFooterAlign = 0
            Case 1
                iFooterAlign = 2
            Case 2
                iFooterAlign = 1
        End Select
        'Start drucken
        Dim hPrinter As Long
        Dim di As Long
        Dim lR As Long

        ' A zero return means the printer could not be opened; the method then returns silently,
        ' and the drawer is not opened either because that step comes later.
        lR = RawPrinterHelper.OpenPrinter(sPrinterName, hPrinter, 0)

        If lR = 0 Then
            Exit Sub
        End If

        Dim RetBytes As Long
        Dim udtDocInfo As DOCINFO

        ' DOCINFO for StartDocPrinter level 1: the document name shown in the spooler queue, with
        ' no output file and no data type.
        udtDocInfo.pDocName = "AAAAAA"
        udtDocInfo.pOutputFile = vbNullString
        udtDocInfo.pDataType = vbNullString
        di = RawPrinterHelper.StartDocPrinter(hPrinter, 1, udtDocInfo)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        Dim sPrintBon As String = ""
        'Start Bon drucken
        sPrintBon = ""
        ' Every job starts with the profile's init string (passed through changeChar), followed by
        ' ESC = 1, the ESC/POS command that selects the printer as the active device.
        sPrintBon = sPrintBon & changeChar(sBon)
        sPrintBon = sPrintBon + Chr(27) & Chr(61) & Chr(1) 'enable Device
        ' FS p n m prints stored logo n in mode m; it is skipped when the logo number is 0. Chr
        ' sends each value as one character, so both settings have to fit in a byte.
        If iLogoVorne > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoVorne) & Chr(iLogoModusVorne) 'Logo Vorne auswählen 
        End If
        ' Header block: ESC a sets alignment, ESC ! sets the print mode byte from the header font
        ' setting, then the header text with leading whitespace removed, then the mode byte is
        ' reset to 0 before the title.
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(iHeaderAlign) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontHeaderContent) 'Font Header
        sPrintBon = sPrintBon + ConvertToZeichen(LTrim(_BonHeaderContent)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset Font
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Titel
        ' The title uses strBonNr as read back from TBL_BESTELLUNGEN, in the title font from the
        ' printer profile.
        sPrintBon = sPrintBon + ConvertToZeichen("Rechnung: " & strBonNr) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset Font

        If Not Trim(sTischText) = "" Then
            ' ESC d n is the ESC/POS print-and-feed command; with n = 1 it prints the buffer and
            ' advances one line, leaving a gap before the table text.
            sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
            sPrintBon = sPrintBon + ConvertToZeichen(sTischText) & changeChar(sLineFeed)
        End If
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken

        'Spalten definieren für ProdName, Menge, Einzel, MwSt und Gesamt

        sPrintBon = sPrintBon & Chr(27) & Chr(97) & Chr(0) 'Reset Align
        sPrintBon = sPrintBon & Chr(27) & Chr(33) & Chr(0) 'Reset Font

        ' Rows with PLU DL are skipped outright. Any other row that is not ZT, BL or FRTEXT counts
        ' as a product: GetBonFormule formats its line, and its price × quantity is added to
        ' dSumme and to every tax bucket whose rate text equals the row's tax text. A product
        ' whose tax text matches no bucket still counts in dSumme but appears in no tax line.
        For iTEL = 0 To Liste.Items.Count - 1
            If Not Liste.Items(iTEL).SubItems(1).Text = "DL" Then
                If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                    Not Liste.Items(iTEL).SubItems(1).Text = "BL" And _
                    Not Liste.Items(iTEL).SubItems(1).Text = "FRTEXT" Then
                    sPrintBon = sPrintBon + ConvertToZeichen(GetBonFormule(Liste.Items(iTEL))) & changeChar(sLineFeed)

                    ' Price is cell 4 and quantity cell 3. Example: "2.50" and "3" give 7.50. Both
                    ' go through CDbl in the current culture, which matches how merged quantities
                    ' were written with CStr.
                    dPaid = (CDbl(Liste.Items(iTEL).SubItems(4).Text) * CDbl(Liste.Items(iTEL).SubItems(3).Text))
                    sMwSt = Liste.Items(iTEL).SubItems(5).Text

                    ' Every bucket is tested, so two TBL_TAX rows with the same rate text would
                    ' each receive the amount.
                    For j = 0 To UBound(strTax)
                        If strTax(j, 1) = sMwSt Then
                            strTax(j, 3) = CDbl(strTax(j, 3)) + dPaid
                        End If
                    Next
                    dSumme = dSumme + dPaid

                Else
                    ' Detail lines are indented four spaces: ZT only when ZutatenPrint is 1, BL
                    ' only when BeilagenPrint is 1, FRTEXT always.
                    If Liste.Items(iTEL).SubItems(1).Text = "ZT" And iSetBP = 1 Then
                        sPrintBon = sPrintBon + "    " + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) & changeChar(sLineFeed)
                    End If
                    If Liste.Items(iTEL).SubItems(1).Text = "BL" And iSetBS = 1 Then
                        sPrintBon = sPrintBon + "    " + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) & changeChar(sLineFeed)
                    End If
                    If Liste.Items(iTEL).SubItems(1).Text = "FRTEXT" Then
                        sPrintBon = sPrintBon + "    " + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) & changeChar(sLineFeed)
                    End If
                End If
            End If
        Next

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        'Footer aufbauen

        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Titel
        ' Example: a total of 1234.5 is printed as 1,234.50 with en-US separators; the separators
        ' follow the current culture.
        sPrintBon = sPrintBon + ConvertToZeichen("Gesamt") & " " & ConvertToZeichen(sSmCurrency) & ": " & Format(dSumme, "#,##0.00;") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed) 'Trennlinie drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
        'MwSt Footer
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        ' Column header of the tax table; the value columns below are padded to fixed widths of 3,
        ' 10, 9 and 9 characters.
        sPrintBon = sPrintBon + ConvertToZeichen("MwSt. %    Brutto    Netto   Steuer") & changeChar(sLineFeed)
        For j = 0 To UBound(strTax)
            ' Buckets with no sales stay at "0" and produce no line.
            If Not CDbl(strTax(j, 3)) = 0 Then
                ' Label, "= ", and the rate right-aligned in 3 characters. Example: label "A" with
                ' rate "19" gives "A=  19%".
                sPrintBon = sPrintBon + strTax(j, 2) & "= " & Right(sFreezeZeichen & strTax(j, 1), 3) & "%"
                ' Gross amount of the bucket, right-aligned in 10 characters, e.g. "     11.90".
                sPrintBon = sPrintBon + Right(sFreezeZeichen & Format(CDbl(strTax(j, 3)), "#,##0.00;"), 10)
                ' Net is derived from gross as gross × 100 / (100 + rate). Example: 11.90 at 19
                ' gives 1190 / 119 = 10.00.
                sPrintBon = sPrintBon + Right(sFreezeZeichen & Format((CDbl(strTax(j, 3)) * 100) / (100 + CDbl(strTax(j, 1))), "#,##0.00;"), 9)
                ' Tax is gross minus the net rounded to two places, so net plus tax on the slip
                ' adds up exactly to gross. Example: 11.90 − 10.00 = 1.90. Math.Round rounds
                ' halves to the even digit.
                sPrintBon = sPrintBon + Right(sFreezeZeichen & Format(CDbl(strTax(j, 3)) - (Math.Round((CDbl(strTax(j, 3)) * 100) / (100 + CDbl(strTax(j, 1))), 2)), "#,##0.00;"), 9) & changeChar(sLineFeed)
            End If
        Next

        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
        ' Payment method from the order header, followed by the full total again with the small
        ' currency symbol.
        sPrintBon = sPrintBon + ConvertToZeichen("Zahlart:") + " " + ConvertToZeichen(sCashMode) & "  " + Format(dSumme, "#,##0.00;") & " " & ConvertToZeichen(sSmCurrency) & changeChar(sLineFeed)
        ' The stored date text is printed as it came from the database, without reformatting.
        sPrintBon = sPrintBon + ConvertToZeichen("Datum") & " " & sPaidDate & changeChar(sLineFeed)
        sPrintBon = sPrintBon + ConvertToZeichen("Bediener:") + " " + ConvertToZeichen(strBedienerName) & changeChar(sLineFeed)
        ' The register number is printed as its plain integer text.
        sPrintBon = sPrintBon + "Kasse: " + ConvertToZeichen(CStr(iKassenID)) & changeChar(sLineFeed)
        'Fusszeile
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        'Kundentext drucken
        If Not Trim(sKundenText) = "" Then
            ' Customer text gets a separator above it; a separator below is added only when
            ' article text follows, so exactly one line separates the two blocks.
            sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
            sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
            sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
            sPrintBon = sPrintBon + ConvertToZeichen(sKundenText) & changeChar(sLineFeed)
            If Not Trim(sArtikel) = "" Then
                sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
                sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
                sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
            End If
        End If
        'Artikeltext drucken
        If Not Trim(sArtikel) = "" Then
            ' When no customer text was printed the article block draws its own opening separator,
            ' keeping one separator between the totals and the article text.
            If Trim(sKundenText) = "" Then
                sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
                sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
            End If
            sPrintBon = sPrintBon & Chr(27) & Chr(97) & Chr(0) 'Reset Align
            sPrintBon = sPrintBon & Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
            sPrintBon = sPrintBon + ConvertToZeichen(sArtikel) & changeChar(sLineFeed)
            sPrintBon = sPrintBon & Chr(27) & Chr(33) & Chr(0) 'Reset font

            sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken

        End If

        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse

        ' Footer block: configured alignment and font, footer text trimmed on both sides, then the
        ' mode byte reset.
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(iFooterAlign) 'Align Footer
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontFooterContent) 'Font Footer
        sPrintBon = sPrintBon + ConvertToZeichen(Trim(_BonFooterContent)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        ' Bottom logo, sent the same way as the front logo and skipped when its number is 0.
        If iLogoUnten > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoUnten) & Chr(iLogoModusUnten) 'Logo unten auswählen
        End If
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        ' The cutter sequence comes after all content, so everything is printed before the paper
        ' is cut.
        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter

        'Kassenlade öffnen
        If sCashDrawPort = "1" And iDrawer = 1 Then
            ' Port setting 1: the drawer command travels inside the same job after the cutter
            ' sequence, so the drawer opens when the printer reaches it.
            sPrintBon = sPrintBon & changeChar(sCashDraw) 'Kassenlade öffnen
        End If
        If sCashDrawPort = "2" And iDrawer = 1 Then
            ' Port setting 2: openDraw drives the drawer over a serial port and runs before the
            ' job is written, so the drawer opens before the receipt prints. openDraw swallows its
            ' own errors, so printing continues either way. Any other port value leaves the drawer
            ' closed even when iDrawer is 1.
            openDraw()
        End If

        ' The whole invoice goes out in one WritePrinter call with the string and its character
        ' count. The page and document are then ended and the handle closed in the spooler's
        ' required order; the return values are not checked.
        di = RawPrinterHelper.WritePrinter(hPrinter, sPrintBon, Len(sPrintBon), RetBytes)
        lR = RawPrinterHelper.EndPagePrinter(hPrinter)
        lR = RawPrinterHelper.EndDocPrinter(hPrinter)
        lR = RawPrinterHelper.ClosePrinter(hPrinter)

    End Sub
    ''' <summary>
    ''' Prints an interim bill for table strTischNr from its open rows in TBL_TEMP: optional merging
    ''' of equal lines, vouchers (PLU GSA) summed apart, a customer discount taken from TBL_TISCHE
    ''' and shown as its own line, and one grand total. It prints no tax breakdown and stamps the
    ''' current time rather than a stored date; header and footer always use the Bon keys.
    ''' </summary>
    Public Sub PrintZR(ByVal strTischNr As String, ByVal strPrinter As String)
        Dim sPrinterName As String = ""
        Dim sBon As String = ""
        Dim sCutter As String = ""
        Dim sCashDraw As String = ""
        Dim sTitleFont As String = ""
        Dim sInhaltFont As String = ""
        Dim sLineFeed As String = ""
        Dim iLogoVorne As Integer = 0
        Dim iLogoModusVorne As Integer = 0
        Dim iPaperWidth As Integer = 0
        Dim iLogoUnten As Integer = 0
        Dim iLogoModusUnten As Integer = 0
        Dim iSetBP As Integer = 0
        ' dSubSumme collects non-GSA lines, dGutscheinSumme the GSA lines, dRabattSumme is the
        ' discount on the subtotal only, and dEndSumme combines them.
        Dim dEndSumme As Double = 0
        Dim dSubSumme As Double = 0
        Dim dGutscheinSumme As Double = 0
        Dim dRabattSumme As Double = 0
        Dim sCurrency As String = ""
        Dim sSmCurrency As String = ""
        Dim strHeader As String = ""
        Dim strBediener As String = ""
        Dim dRabatt As Double
        Dim iPersonalID As Integer
        Dim iKassenID As Integer
        Dim iSettMode As Integer = 0
        Dim iEbene As Integer = 0
        Dim iCombineZR As Integer = 0
        Dim sNewProdNr As String = ""
        Dim sPlu As String = ""
        Dim sProdName As String = ""
        Dim dOldProdMenge As Double = 0
        Dim sOldProdPrice As String = ""
        Dim sSitzplatz As String = ""
        Dim sGang As String = ""
        Dim sOldZutaten As String = ""
        Dim sOldSubProdName As String = ""
        Dim TextCodeField() As String
        Dim SqlCommand As String = ""
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Command As OleDbCommand

        ' CInt outside any Try: ZutatenPrint and CombineZwischenrechnung must be integers or the
        ' caller gets the exception.
        iSetBP = CInt(INI_ReadValueFromSettFile("GLOBAL", "ZutatenPrint", ""))
        iCombineZR = CInt(INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", ""))
        Dim conn As OleDbConnection = DBHelper.GetConnection

        ' An empty table number returns at once, without the message the invoice path shows.
        If strTischNr = "" Then
            Exit Sub
        End If

        Dim iTEL As Integer = 0
        'Start Überschrift lesen
        Try
            ' Table lookup by number alone; with several matching rows the last one wins. CInt on
            ' a non-numeric table number throws inside the Try, so the message is shown and the
            ' method carries on with default values.
            Command = New OleDbCommand("SELECT * FROM TBL_TISCHE WHERE TischNr = ?", conn)
            Command.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            conn.Open()
            Reader = Command.ExecuteReader()

            While Reader.Read
                iEbene = IIf(IsDBNull(Reader.Item("EbeneID")) = True, 0, Reader.Item("EbeneID"))
                dRabatt = IIf(IsDBNull(Reader.Item("KundenRabatt")) = True, 0, Reader.Item("KundenRabatt"))
                iPersonalID = IIf(IsDBNull(Reader.Item("PersonalID")) = True, 0, Reader.Item("PersonalID"))
                iKassenID = IIf(IsDBNull(Reader.Item("KassenID")) = True, 0, Reader.Item("KassenID"))
                iSettMode = IIf(IsDBNull(Reader.Item("settMode")) = True, 0, Reader.Item("settMode"))
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try
        Command = Nothing
        Reader = Nothing

        'End Header
        strHeader = BonTitleText(strTischNr, iEbene, 1)

        ' Same name-or-number choice as in the invoice, but the third argument to setPersonalName
        ' here is 1.
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            strBediener = setPersonalName(iPersonalID, 1, 1, iKassenID)
        Else
            strBediener = CStr(iPersonalID)
        End If

        Dim Liste As ListView
        Liste = New ListView

        'Start Artikel lesen
        SqlCommand = ""
        ' The merge mode sorts by seat, then mode, name, price, ingredients and sides, so all four
        ' merge keys sit together within a seat. Seat is not a merge key: if the last row of one
        ' seat equals the first of the next, they merge and show the first seat. strTischNr is
        ' joined into the SQL unquoted and must read as a number.
        If iCombineZR = 1 Then
            SqlCommand = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, tpProdVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = " & strTischNr & " ORDER BY tpSitzplatz ASC, tpMode ASC, tpProdName ASC, tpProdPrice ASC, tpZutaten ASC, tpBeilage ASC"
        Else
            SqlCommand = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, tpProdVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = " & strTischNr & " ORDER BY [ID] ASC"
        End If
        Try
            Liste.Clear()
            Liste.View = View.Details
            Liste.Columns.Add("ID", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("PLU", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Sitz", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Gang", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Name", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("Menge", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Preis", 100, HorizontalAlignment.Left)

            Command = New OleDbCommand(SqlCommand, conn)
            conn.Open()
            iTEL = 0
            Reader = Command.ExecuteReader()
            While Reader.Read
                ' Rows with an empty product name are skipped entirely and do not advance iTEL, so
                ' the first named row still opens the group.
                If Reader.Item("tpProdName") <> "" Then
                    If iCombineZR = 1 Then
                        If iTEL = 0 Then
                            sNewProdNr = Reader.Item("ID").ToString
                            sPlu = Reader.Item("tpPLU").ToString
                            sSitzplatz = Reader.Item("tpSitzplatz").ToString
                            sGang = Reader.Item("tpGang").ToString
                            sProdName = Reader.Item("tpProdName").ToString
                            dOldProdMenge = CDbl(Reader.Item("tpProdVol").ToString)
                            sOldProdPrice = Reader.Item("tpProdPrice").ToString
                            sOldZutaten = Reader.Item("tpZutaten").ToString
                            sOldSubProdName = Reader.Item("tpBeilage").ToString
                        Else
                            ' Same matching as the invoice: name, price, ingredients and side
                            ' text; the merged row keeps the ID, PLU, seat and course of its first
                            ' row.
                            If sProdName = Reader.Item("tpProdName").ToString And _
                               sOldProdPrice = Reader.Item("tpProdPrice").ToString And _
                               sOldZutaten = Reader.Item("tpZutaten").ToString And _
                               sOldSubProdName = Reader.Item("tpBeilage").ToString Then
                                dOldProdMenge = dOldProdMenge + CDbl(Reader.Item("tpProdVol").ToString)
                            Else
                                ' Flush: the group is added with seven cells (ID, PLU, Sitz, Gang,
                                ' Name, Menge, Preis) and its amount is booked at this moment as
                                ' price × merged quantity.
                                Dim items As ListViewItem
                                items = Liste.Items.Add(sNewProdNr)
                                items.SubItems.Add(sPlu)
                                items.SubItems.Add(sSitzplatz)
                                items.SubItems.Add(sGang)
                                items.SubItems.Add(sProdName)
                                items.SubItems.Add(CStr(dOldProdMenge))
                                items.SubItems.Add(sOldProdPrice)

                                ' GSA rows go to the voucher sum so that the customer discount is
                                ' never applied to them.
                                If Not sPlu = "GSA" Then
                                    dSubSumme = dSubSumme + (CDbl(sOldProdPrice) * dOldProdMenge)
                                Else
                                    dGutscheinSumme = dGutscheinSumme + (CDbl(sOldProdPrice) * dOldProdMenge)
                                End If

                                If Not sOldZutaten = "" Then
                                    ' Ingredient codes are decoded as in the invoice, but the text
                                    ' goes into the Name cell (SubItems 4) because this layout has
                                    ' seat and course columns before it.
                                    TextCodeField = Split(sOldZutaten, ",")
                                    For iTEL = 0 To UBound(TextCodeField)
                                        items = Liste.Items.Add("")
                                        items.SubItems.Add("ZT")
                                        items.SubItems.Add("")
                                        items.SubItems.Add("")
                                        items.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                                        items.SubItems.Add("")
                                        items.SubItems.Add("")
                                    Next
                                End If

                                ' Unlike the other Subs, the side text here is not split on "##";
                                ' it becomes a single row prefixed "Beilage: ".
                                If Not sOldSubProdName = "" Then
                                    items = Liste.Items.Add("")
                                    items.SubItems.Add("BL")
                                    items.SubItems.Add("")
                                    items.SubItems.Add("")
                                    items.SubItems.Add("Beilage: " & sOldSubProdName)
                                    items.SubItems.Add("")
                                    items.SubItems.Add("")
                                End If
                                sNewProdNr = Reader.Item("ID").ToString
                                sPlu = Reader.Item("tpPLU").ToString
                                sSitzplatz = Reader.Item("tpSitzplatz").ToString
                                sGang = Reader.Item("tpGang").ToString
                                sProdName = Reader.Item("tpProdName").ToString
                                dOldProdMenge = CDbl(Reader.Item("tpProdVol").ToString)
                                sOldProdPrice = Reader.Item("tpProdPrice").ToString
                                sOldZutaten = Reader.Item("tpZutaten").ToString
                                sOldSubProdName = Reader.Item("tpBeilage").ToString
                            End If
                        End If
                    Else
                        ' Without merging each row is added and booked immediately, using the
                        ' database text for price and quantity.
                        Dim items As ListViewItem
                        items = Liste.Items.Add(Reader.Item("ID").ToString)
                        items.SubItems.Add(Reader.Item("tpPLU").ToString)
                        items.SubItems.Add(Reader.Item("tpSitzplatz").ToString)
                        items.SubItems.Add(Reader.Item("tpGang").ToString)
                        items.SubItems.Add(Reader.Item("tpProdName").ToString)
                        items.SubItems.Add(Reader.Item("tpProdVol").ToString)
                        items.SubItems.Add(Reader.Item("tpProdPrice").ToString)
                        If Not Reader.Item("tpPLU").ToString = "GSA" Then
                            dSubSumme = dSubSumme + (CDbl(Reader.Item("tpProdPrice").ToString) * CDbl(Reader.Item("tpProdVol").ToString))
                        Else
                            dGutscheinSumme = dGutscheinSumme + (CDbl(Reader.Item("tpProdPrice").ToString) * CDbl(Reader.Item("tpProdVol").ToString))
                        End If

                        'Start Zutaten lesen
                        sOldZutaten = Reader.Item("tpZutaten").ToString
                        sOldSubProdName = Reader.Item("tpBeilage").ToString
                        If Not sOldZutaten = "" Then
                            TextCodeField = Split(sOldZutaten, ",")
                            For iTEL = 0 To UBound(TextCodeField)
                                items = Liste.Items.Add("")
                                items.SubItems.Add("ZT")
                                items.SubItems.Add("")
                                items.SubItems.Add("")
                                items.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                                items.SubItems.Add("")
                                items.SubItems.Add("")
                            Next
                        End If

                        If Not sOldSubProdName = "" Then
                            items = Liste.Items.Add("")
                            items.SubItems.Add("BL")
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                            items.SubItems.Add("Beilage: " & sOldSubProdName)
                            items.SubItems.Add("")
                            items.SubItems.Add("")
                        End If
                    End If
                    ' Row counter for the merge logic; the detail For loops reuse it but leave it
                    ' non-zero.
                    iTEL = iTEL + 1
                End If
            End While
            conn.Close()

            'ProdName drucken
            ' sProdName is set only when merging. Without merging the rows are already in the list,
            ' and the discount below applies to both.
            If Not sProdName = "" Or Liste.Items.Count > 0 Then
                Dim itemsLast As ListViewItem
                ' Only the merge mode has a pending group left when the reader ends; it is flushed
                ' and booked exactly like the groups flushed inside the loop.
                If iCombineZR = 1 Then
                    itemsLast = Liste.Items.Add(sNewProdNr)
                    itemsLast.SubItems.Add(sPlu)
                    itemsLast.SubItems.Add(sSitzplatz)
                    itemsLast.SubItems.Add(sGang)
                    itemsLast.SubItems.Add(sProdName)
                    itemsLast.SubItems.Add(CStr(dOldProdMenge))
                    itemsLast.SubItems.Add(sOldProdPrice)

                    If Not sPlu = "GSA" Then
                        dSubSumme = dSubSumme + (CDbl(sOldProdPrice) * dOldProdMenge)
                    Else
                        dGutscheinSumme = dGutscheinSumme + (CDbl(sOldProdPrice) * dOldProdMenge)
                    End If

                    If Not sOldZutaten = "" Then
                        TextCodeField = Split(sOldZutaten, ",")
                        For iTEL = 0 To UBound(TextCodeField)
                            itemsLast = Liste.Items.Add("")
                            itemsLast.SubItems.Add("ZT")
                            itemsLast.SubItems.Add("")
                            itemsLast.SubItems.Add("")
                            itemsLast.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                            itemsLast.SubItems.Add("")
                            itemsLast.SubItems.Add("")
                        Next
                    End If

                    If Not sOldSubProdName = "" Then
                        itemsLast = Liste.Items.Add("")
                        itemsLast.SubItems.Add("BL")
                        itemsLast.SubItems.Add("")
                        itemsLast.SubItems.Add("")
                        itemsLast.SubItems.Add("Beilage: " & sOldSubProdName)
                        itemsLast.SubItems.Add("")
                        itemsLast.SubItems.Add("")
                    End If
                End If

                'Rabatt
                If dRabatt > 0 Then
                    ' Discount is a percentage of the non-voucher subtotal. Example: subtotal
                    ' 50.00 at 10 % gives 5.00.
                    dRabattSumme = (dSubSumme / 100) * dRabatt
                    itemsLast = Liste.Items.Add("")
                    itemsLast.SubItems.Add("KRT")
                    itemsLast.SubItems.Add("")
                    itemsLast.SubItems.Add("")
                    itemsLast.SubItems.Add("K-Rabatt " & CStr(dRabatt) & "%")
                    itemsLast.SubItems.Add("1")
                    ' dRabattSumme − 2 × dRabattSumme equals −dRabattSumme, so the KRT row carries
                    ' quantity 1 and a negative price, and the print loop then shows −5.00 as its
                    ' line total.
                    itemsLast.SubItems.Add(CStr(dRabattSumme - (2 * dRabattSumme)))
                End If
            End If

            ' Example: subtotal 50.00, discount 5.00 and a voucher sum V give 45.00 + V; the
            ' voucher sum is added with whatever sign its prices carry.
            dEndSumme = dSubSumme - dRabattSumme + dGutscheinSumme

        Catch ex As Exception
            ' Any failure while reading items ends the method before a printer is opened.
            conn.Close()
            MessageBox.Show(Err.Description)
            Exit Sub
        End Try

        'ENDE
        If Liste.Items.Count < 1 Then
            ' An empty buffer means nothing to bill, so no job is started.
            Exit Sub
        End If

        ' Same three profiles as the invoice, without the drawer port setting, because this Sub
        ' never opens the drawer.
        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            Case "1" 'Bondrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2" 'Küchendrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3" 'Theke
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
        End Select
        'variablen festlegen
        Dim iLineWidth As Integer = CInt(iPaperWidth / 2 + 4)
        ' Separator width follows paper width / 2 + 4 as in the invoice.
        Dim sTrennLinie As String = New String("-"c, iLineWidth)
        Dim sGrossLinie As String = New String("="c, iLineWidth)
        Dim sFreezeZeichen As String = New String(" "c, 30)
        sCurrency = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        sSmCurrency = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        Dim _BonFontHeaderContent As Integer = 0
        Dim _BonFontInhalt As Integer = 0
        Dim _BonFontFooterContent As Integer = 0
        Dim _BonHeaderContent As String = ""
        Dim _BonFooterContent As String = ""
        Dim _BonPrintWidth As Integer = 0
        Dim _BonHeaderAlign As Integer = 0
        Dim _BonFooterAlign As Integer = 0
        Dim iHeaderAlign As Integer
        Dim iFooterAlign As Integer

        Dim TFrom As Encoding = System.Text.Encoding.GetEncoding(1252)

        ' Always the Bon key set, since this Sub has no print-mode parameter; missing files or
        ' non-numeric values throw here, outside any Try.
        _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
        _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
        _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
        _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), TFrom)
        _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), TFrom)
        _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
        _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
        _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))

        ' Setting 1 maps to ESC/POS right (2) and setting 2 to centre (1), as in the invoice.
        Select Case _BonHeaderAlign
            Case 0
                iHeaderAlign = 0
            Case 1
                iHeaderAlign = 2
            Case 2
                iHeaderAlign = 1
        End Select
        Select Case _BonFooterAlign
            Case 0
                iFooterAlign = 0
            Case 1
                iFooterAlign = 2
            Case 2
                iFooterAlign = 1
        End Select
        'Start drucken
        Dim hPrinter As Long
        Dim di As Long
        Dim lR As Long

        ' If the printer cannot be opened the method returns silently.
        lR = RawPrinterHelper.OpenPrinter(sPrinterName, hPrinter, 0)

        If lR = 0 Then
            Exit Sub
        End If

        Dim RetBytes As Long
        Dim udtDocInfo As DOCINFO

        udtDocInfo.pDocName = "AAAAAA"
        udtDocInfo.pOutputFile = vbNullString
        udtDocInfo.pDataType = vbNullString
        di = RawPrinterHelper.StartDocPrinter(hPrinter, 1, udtDocInfo)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        Dim sPrintBon As String = ""
        'Start Bon drucken
        sPrintBon = ""
        ' Init string from the profile, then ESC = 1 to select the printer.
        sPrintBon = sPrintBon & changeChar(sBon)
        sPrintBon = sPrintBon + Chr(27) & Chr(61) & Chr(1) 'enable Device

        If iLogoVorne > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoVorne) & Chr(iLogoModusVorne) 'Logo Vorne auswählen 
        End If
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(iHeaderAlign) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontHeaderContent) 'Font Header
        sPrintBon = sPrintBon + ConvertToZeichen(LTrim(_BonHeaderContent)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset Font

        'Start Bon drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Überschrift
        ' Fixed title in the title font of the profile.
        sPrintBon = sPrintBon + ConvertToZeichen("Zwischenrechnung") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font

        'Tischtext
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font Textverteiler
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        ' Table text built by BonTitleText from the table number and EbeneID.
        sPrintBon = sPrintBon + ConvertToZeichen(strHeader) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Set Text default

        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        ' Rows with an empty Name cell are skipped, which drops nothing visible because detail
        ' rows always carry text there. DL rows are skipped, FRTEXT rows printed indented, and ZT
        ' and BL rows printed only when ZutatenPrint is 1; everything else, including the KRT
        ' discount row, prints as a product with a total line.
        For iTEL = 0 To Liste.Items.Count - 1
            If Not Liste.Items(iTEL).SubItems(4).Text = "" Then
                If Not Liste.Items(iTEL).SubItems(1).Text = "DL" Then
                    If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                        Not Liste.Items(iTEL).SubItems(1).Text = "BL" Then
                        If Liste.Items(iTEL).SubItems(1).Text = "FRTEXT" Then
                            sPrintBon = sPrintBon + "     " + ConvertToZeichen(Liste.Items(iTEL).SubItems(4).Text) & changeChar(sLineFeed)
                        Else
                            If Not Liste.Items(iTEL).SubItems(4).Text = "" Then
                                If Not Liste.Items(iTEL).SubItems(2).Text = "" Then
                                    ' With a seat: seat and quantity each cut to their last two
                                    ' characters, then up to 32 characters of the name. Example:
                                    ' seat "3", quantity "2", name "Pizza" give " 3| 2 x Pizza".
                                    sPrintBon = sPrintBon + Right("  " & Liste.Items(iTEL).SubItems(2).Text, 2) + "|" + Right("  " & Liste.Items(iTEL).SubItems(5).Text, 2) + " x " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 32)) & changeChar(sLineFeed)
                                Else
                                    ' Without a seat the name may use 35 characters, since the
                                    ' seat column and bar are absent.
                                    sPrintBon = sPrintBon + Right("  " & Liste.Items(iTEL).SubItems(5).Text, 2) + " x " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 35)) & changeChar(sLineFeed)
                                End If

                                ' Line total is quantity × unit price. Example: 2 × 8.50 prints
                                ' "17.00"; the discount row prints 1 × −5 as "-5.00".
                                sPrintBon = sPrintBon + "     " + Format(CDbl(Liste.Items(iTEL).SubItems(5).Text) * CDbl(Liste.Items(iTEL).SubItems(6).Text), "#,##0.00;") + " " + ConvertToZeichen(sSmCurrency) & changeChar(sLineFeed)

                            Else
                                sPrintBon = sPrintBon + "     " + ConvertToZeichen(Liste.Items(iTEL).SubItems(4).Text) & changeChar(sLineFeed)
                            End If
                        End If
                    Else
                        If iSetBP = 1 Then
                            sPrintBon = sPrintBon + "     " + ConvertToZeichen(Liste.Items(iTEL).SubItems(4).Text) & changeChar(sLineFeed)
                        End If
                    End If
                End If
            End If
        Next

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        'Footer aufbauen
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Summe
        ' The grand total after discount and vouchers, not the plain sum of the printed line
        ' totals when vouchers are present.
        sPrintBon = sPrintBon + ConvertToZeichen("Gesamt") & " " & ConvertToZeichen(sSmCurrency) & ": " & Format(dEndSumme, "#,##0.00;") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed) 'Trennlinie drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
        ' Current date and time in day.month.year form, since the interim bill has no stored
        ' payment date.
        sPrintBon = sPrintBon + ConvertToZeichen("Datum") & " " & System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + ConvertToZeichen("Bediener:") + " " + ConvertToZeichen(strBediener) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + "Kasse: " + ConvertToZeichen(CStr(iKassenID)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(iFooterAlign) 'Align Footer
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontFooterContent) 'Font Footer
        sPrintBon = sPrintBon + ConvertToZeichen(Trim(_BonFooterContent)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font

        If iLogoUnten > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoUnten) & Chr(iLogoModusUnten) 'Logo unten auswählen
        End If
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter

        ' One write for the whole bill, then page, document and handle are closed in order; return
        ' values are not checked.
        di = RawPrinterHelper.WritePrinter(hPrinter, sPrintBon, Len(sPrintBon), RetBytes)
        lR = RawPrinterHelper.EndPagePrinter(hPrinter)
        lR = RawPrinterHelper.EndDocPrinter(hPrinter)
        lR = RawPrinterHelper.ClosePrinter(hPrinter)
    End Sub
    ''' <summary>
    ''' Prints a kitchen or counter order for table strTischNr with only the quantities not yet
    ''' counted in tpBestellPrint, for items whose tpMode equals intArtikelMode. It can group lines
    ''' under course headings, shows seats, and may print unit prices, ingredients and sides
    ''' depending on flags. The slip is numbered from the shared Bonnummer counter, which is saved
    ''' back only when the job has been written.
    ''' </summary>
    Public Sub PrintOrder(ByVal strTischNr As String, ByVal strPrinter As String, ByVal intArtikelMode As Integer, ByVal intKassenID As Integer)
        Dim sPrinterName As String = ""
        Dim sBon As String = ""
        Dim sCutter As String = ""
        Dim sCashDraw As String = ""
        Dim sTitleFont As String = ""
        Dim sInhaltFont As String = ""
        Dim sLineFeed As String = ""
        Dim iLogoVorne As Integer = 0
        Dim iLogoModusVorne As Integer = 0
        Dim iPaperWidth As Integer = 0
        Dim iLogoUnten As Integer = 0
        Dim iLogoModusUnten As Integer = 0
        Dim SqlCommand As String = ""
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Command As OleDbCommand
        Dim Liste As ListView
        Dim sNewProdNr As String = ""
        Dim sPlu As String = ""
        Dim sSitzplatz As String = ""
        Dim sGang As String = ""
        Dim sProdName As String = ""
        Dim dNewProdMenge As Double = 0
        Dim sNewProdPrice As String = ""
        Dim sNewZutaten As String = ""
        Dim sNewSubProdName As String = ""
        Dim TextCodeField() As String
        Dim TextBeilage() As String
        Dim sUeberschrift As String = ""
        Dim iCombineZR As Integer = 0
        Dim iSaldoZutaten As Integer = 0
        Dim iSaldoBeilage As Integer = 0
        Dim iSaldoPreis As Integer = 0
        Dim iGang As Integer = 0
        Dim sLastGang As String = ""
        ' Next slip number: the stored counter plus 1, e.g. "40" becomes "41". CDbl runs at the
        ' declaration, outside any Try, so an empty or non-numeric counter throws to the caller.
        Dim sBonNr As String = (CDbl(INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", "")) + 1)
        Dim iTEL As Integer = 0
        Dim iSettMode As Integer = 0
        'Start SaldoZutaten
        iSaldoZutaten = CInt(INI_ReadValueFromSettFile("GLOBAL", "ZutatenSaldoPrint", ""))
        ' Flags read outside any Try, so each key must hold an integer: BeilagenSaldoPrint and
        ' ZutatenSaldoPrint gate detail lines, CombineZwischenrechnung is the merge switch shared
        ' with the interim bill, GangVisible enables course headings and SaldoPreis the unit price
        ' line.
        iSaldoBeilage = CInt(INI_ReadValueFromSettFile("GLOBAL", "BeilagenSaldoPrint", ""))
        iCombineZR = CInt(INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", ""))
        iGang = CInt(INI_ReadValueFromSettFile("GLOBAL", "GangVisible", ""))
        Dim iSitzplatzVisible As Integer = CInt(INI_ReadValueFromSettFile("GLOBAL", "SitzVisible", ""))
        iSaldoPreis = CInt(INI_ReadValueFromSettFile("GLOBAL", "SaldoPreis", ""))
        'End SaldoZutaten

        Select Case intArtikelMode
            ' Mode 1 gives the kitchen heading, mode 2 the counter heading; any other mode leaves
            ' the heading empty but still prints.
            Case 1
                sUeberschrift = "Bestellung-Küche " + sBonNr
            Case 2
                sUeberschrift = "Bestellung-Theke " + sBonNr
        End Select
        ' The empty-table check comes after the heading is built, so the counter value has already
        ' been read even when the method returns here.
        Dim conn As OleDbConnection = DBHelper.GetConnection

        If strTischNr = "" Then
            Exit Sub
        End If

        Dim sCurrency As String = ""
        Dim sSmCurrency As String = ""
        Dim strHeader As String = ""
        Dim strBediener As String = ""
        Dim dRabatt As Double
        Dim iPersonalID As Integer
        Dim iEbene As Integer = 0

        'Start Überschrift lesen
        Try
            ' Unlike the other table lookups this one also filters by intKassenID, so a table
            ' number reused by another register is not picked up.
            Command = New OleDbCommand("SELECT * FROM TBL_TISCHE WHERE KassenID = ? AND TischNr = ?", conn)
            Command.Parameters.AddWithValue("@KassenID", intKassenID)
            Command.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            conn.Open()
            Reader = Command.ExecuteReader()

            While Reader.Read
                iEbene = IIf(IsDBNull(Reader.Item("EbeneID")) = True, 0, Reader.Item("EbeneID"))
                dRabatt = IIf(IsDBNull(Reader.Item("KundenRabatt")) = True, 0, Reader.Item("KundenRabatt"))
                iPersonalID = IIf(IsDBNull(Reader.Item("PersonalID")) = True, 0, Reader.Item("PersonalID"))
                iSettMode = IIf(IsDBNull(Reader.Item("settMode")) = True, 0, Reader.Item("settMode"))
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try
        Command = Nothing
        Reader = Nothing

        'End Header
        strHeader = BonTitleText(strTischNr, iEbene, 1)

        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            strBediener = setPersonalName(iPersonalID, 1, 1, intKassenID)
        Else
            strBediener = CStr(iPersonalID)
        End If

        Liste = New ListView

        'Start Artikel lesen
        SqlCommand = ""
        If iCombineZR = 1 Then
            ' Prints only what is still open: tpProdVol − tpBestellPrint, e.g. 5 − 3 = 2, and rows
            ' where that difference is 0 or less are excluded. GSA rows never appear. The merge
            ' mode sorts by course first so that equal courses are contiguous for the headings.
            SqlCommand = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, (tpProdVol - tpBestellPrint) as tpNewVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = " & strTischNr & " AND tpPLU <> 'GSA' AND tpMode = " & intArtikelMode & " AND (tpProdVol - tpBestellPrint) > 0 ORDER BY tpGang ASC, tpSitzplatz ASC, tpProdName ASC, tpProdPrice ASC, tpZutaten ASC, tpBeilage ASC"
        Else
            SqlCommand = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, (tpProdVol - tpBestellPrint) as tpNewVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = " & strTischNr & " AND tpPLU <> 'GSA' AND tpMode = " & intArtikelMode & " AND (tpProdVol - tpBestellPrint) > 0 ORDER BY [ID] ASC"
        End If
        Try
            Liste.Clear()
            Liste.View = View.Details
            Liste.Columns.Add("ID", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("PLU", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Sitz", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Gang", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Name", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("Menge", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Preis", 100, HorizontalAlignment.Left)

            Command = New OleDbCommand(SqlCommand, conn)
            conn.Open()
            iTEL = 0
            Reader = Command.ExecuteReader()
            While Reader.Read
                ' Empty product names are skipped without counting, so the first named row opens
                ' the merge group.
                If Reader.Item("tpProdName") <> "" Then
                    If iCombineZR = 1 Then
                        If iTEL = 0 Then
                            sNewProdNr = Reader.Item("ID").ToString
                            sPlu = Reader.Item("tpPLU").ToString
                            sSitzplatz = Reader.Item("tpSitzplatz").ToString
                            sGang = Reader.Item("tpGang").ToString
                            sProdName = Reader.Item("tpProdName").ToString
                            dNewProdMenge = CDbl(Reader.Item("tpNewVol").ToString)
                            sNewProdPrice = Reader.Item("tpProdPrice").ToString
                            sNewZutaten = Reader.Item("tpZutaten").ToString
                            sNewSubProdName = Reader.Item("tpBeilage").ToString
                        Else
                            ' Merge test on name, price, ingredients and sides; the merged
                            ' quantity is the sum of the open remainders.
                            If sProdName = Reader.Item("tpProdName").ToString And _
                               sNewProdPrice = Reader.Item("tpProdPrice").ToString And _
                               sNewZutaten = Reader.Item("tpZutaten").ToString And _
                               sNewSubProdName = Reader.Item("tpBeilage").ToString Then
                                dNewProdMenge = dNewProdMenge + CDbl(Reader.Item("tpNewVol").ToString)
                            Else
                                Dim Itesms As ListViewItem
                                Itesms = Liste.Items.Add(sNewProdNr)
                                Itesms.SubItems.Add(sPlu)
                                Itesms.SubItems.Add(sSitzplatz)
                                Itesms.SubItems.Add(sGang)
                                Itesms.SubItems.Add(sProdName)
                                Itesms.SubItems.Add(CStr(dNewProdMenge))
                                Itesms.SubItems.Add(sNewProdPrice)

                                If Not sNewZutaten = "" Then
                                    ' Ingredient text goes into the Name cell of a ZT row, in the
                                    ' seven-cell layout shared with the interim bill.
                                    TextCodeField = Split(sNewZutaten, ",")
                                    For iTEL = 0 To UBound(TextCodeField)
                                        Itesms = Liste.Items.Add("")
                                        Itesms.SubItems.Add("ZT")
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add("")
                                    Next
                                End If

                                If Not sNewSubProdName = "" Then
                                    ' Side texts are split on "##" here, one BL row per part with
                                    ' a "BL: " prefix.
                                    TextBeilage = Split(sNewSubProdName, "##")
                                    For iTEL = 0 To UBound(TextBeilage)
                                        Itesms = Liste.Items.Add("")
                                        Itesms.SubItems.Add("BL")
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add("BL: " & TextBeilage(iTEL))
                                        Itesms.SubItems.Add("")
                                        Itesms.SubItems.Add("")
                                    Next
                                End If

                                sNewProdNr = Reader.Item("ID").ToString
                                sPlu = Reader.Item("tpPLU").ToString
                                sSitzplatz = Reader.Item("tpSitzplatz").ToString
                                sGang = Reader.Item("tpGang").ToString
                                sProdName = Reader.Item("tpProdName").ToString
                                dNewProdMenge = CDbl(Reader.Item("tpNewVol").ToString)
                                sNewProdPrice = Reader.Item("tpProdPrice").ToString
                                sNewZutaten = Reader.Item("tpZutaten").ToString
                                sNewSubProdName = Reader.Item("tpBeilage").ToString
                            End If
                        End If
                    Else
                        Dim Items As ListViewItem
                        'ProdName drucken
                        Items = Liste.Items.Add(Reader.Item("ID").ToString)
                        Items.SubItems.Add(Reader.Item("tpPLU").ToString)
                        Items.SubItems.Add(Reader.Item("tpSitzplatz").ToString)
                        Items.SubItems.Add(Reader.Item("tpGang").ToString)
                        Items.SubItems.Add(Reader.Item("tpProdName").ToString)
                        Items.SubItems.Add(Reader.Item("tpNewVol").ToString)
                        Items.SubItems.Add(Reader.Item("tpProdPrice").ToString)

                        'Start Zutaten lesen
                        sNewZutaten = Reader.Item("tpZutaten").ToString
                        sNewSubProdName = Reader.Item("tpBeilage").ToString
                        If Not sNewZutaten = "" Then
                            TextCodeField = Split(sNewZutaten, ",")
                            For iTEL = 0 To UBound(TextCodeField)
                                Items = Liste.Items.Add("")
                                Items.SubItems.Add("ZT")
                                Items.SubItems.Add("")
                                Items.SubItems.Add("")
                                Items.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                                Items.SubItems.Add("")
                                Items.SubItems.Add("")
                            Next
                        End If

                        If Not sNewSubProdName = "" Then
                            TextBeilage = Split(sNewSubProdName, "##")
                            For iTEL = 0 To UBound(TextBeilage)
                                Items = Liste.Items.Add("")
                                Items.SubItems.Add("BL")
                                Items.SubItems.Add("")
                                Items.SubItems.Add("")
                                Items.SubItems.Add("BL: " & TextBeilage(iTEL))
                                Items.SubItems.Add("")
                                Items.SubItems.Add("")
                            Next
                        End If
                    End If
                    ' Row counter for the merge logic; only zero versus non-zero is ever tested.
                    iTEL = iTEL + 1
                End If
            End While
            conn.Close()
            'ProdName drucken
            If Not sProdName = "" Then
                ' Flushes the last open group; without merging sProdName stays empty and nothing
                ' is pending.
                If iCombineZR = 1 Then
                    Dim Itesms As ListViewItem
                    Itesms = Liste.Items.Add(sNewProdNr)
                    Itesms.SubItems.Add(sPlu)
                    Itesms.SubItems.Add(sSitzplatz)
                    Itesms.SubItems.Add(sGang)
                    Itesms.SubItems.Add(sProdName)
                    Itesms.SubItems.Add(CStr(dNewProdMenge))
                    Itesms.SubItems.Add(sNewProdPrice)

                    If Not sNewZutaten = "" Then
                        TextCodeField = Split(sNewZutaten, ",")
                        For iTEL = 0 To UBound(TextCodeField)
                            Itesms = Liste.Items.Add("")
                            Itesms.SubItems.Add("ZT")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(iTEL)), 1), Mid(Trim(TextCodeField(iTEL)), 2)))
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                        Next
                    End If

                    If Not sNewSubProdName = "" Then
                        TextBeilage = Split(sNewSubProdName, "##")
                        For iTEL = 0 To UBound(TextBeilage)
                            Itesms = Liste.Items.Add("")
                            Itesms.SubItems.Add("BL")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("BL: " & TextBeilage(iTEL))
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' A read failure ends the method; the counter stays unchanged because it is only saved
            ' at the very end.
            conn.Close()
            MessageBox.Show(Err.Description)
            Exit Sub
        End Try

        'ENDE
        If Liste.Items.Count < 1 Then
            ' Nothing new to order: no job is sent and the counter is not advanced.
            Exit Sub
        End If

        ' Five profiles: 4 and 5 are additional kitchen printers whose keys carry the suffixes 2
        ' and 3.
        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            Case "1" 'Bondrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2" 'Küchendrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3" 'Theke
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
            Case "4" 'Küchendrucker2
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter2", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes2", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter2", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw2", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont2", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont2", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed2", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper2", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne2", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne2", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten2", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten2", "")
            Case "5" 'Küchendrucker3
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter3", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes3", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter3", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw3", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont3", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont3", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed3", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper3", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne3", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne3", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten3", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten3", "")
        End Select
        'variablen festlegen
        Dim iLineWidth As Integer = CInt(iPaperWidth / 2 + 4)
        Dim sTrennLinie As String = New String("-"c, iLineWidth)
        Dim sGrossLinie As String = New String("="c, iLineWidth)
        Dim sFreezeZeichen As String = New String(" "c, 30)
        sCurrency = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        sSmCurrency = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        Dim _BonFontHeaderContent As Integer = 0
        Dim _BonFontInhalt As Integer = 0
        Dim _BonFontFooterContent As Integer = 0
        Dim _BonHeaderContent As String = ""
        Dim _BonFooterContent As String = ""
        Dim _BonPrintWidth As Integer = 0
        Dim _BonHeaderAlign As Integer = 0
        Dim _BonFooterAlign As Integer = 0
        Dim iHeaderAlign As Integer
        Dim iFooterAlign As Integer

        Dim TFrom As Encoding = System.Text.Encoding.GetEncoding(1252)

        _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
        _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
        _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
        _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), TFrom)
        _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), TFrom)
        _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
        _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
        _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))

        Select Case _BonHeaderAlign
            Case 0
                iHeaderAlign = 0
            Case 1
                iHeaderAlign = 2
            Case 2
                iHeaderAlign = 1
        End Select
        Select Case _BonFooterAlign
            Case 0
                iFooterAlign = 0
            Case 1
                iFooterAlign = 2
            Case 2
                iFooterAlign = 1
        End Select
        'Start drucken
        Dim hPrinter As Long
        Dim di As Long
        Dim lR As Long

        ' A printer that cannot be opened ends the method silently, and the counter is not
        ' advanced.
        lR = RawPrinterHelper.OpenPrinter(sPrinterName, hPrinter, 0)

        If lR = 0 Then
            Exit Sub
        End If

        Dim RetBytes As Long
        Dim udtDocInfo As DOCINFO

        udtDocInfo.pDocName = "AAAAAA"
        udtDocInfo.pOutputFile = vbNullString
        udtDocInfo.pDataType = vbNullString
        di = RawPrinterHelper.StartDocPrinter(hPrinter, 1, udtDocInfo)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        Dim sPrintBon As String = ""

        'Start Bon drucken
        sPrintBon = ""
        ' Init string from the profile, then ESC = 1 to select the printer.
        sPrintBon = sPrintBon & changeChar(sBon)
        sPrintBon = sPrintBon + Chr(27) & Chr(61) & Chr(1) 'enable Device
        If iLogoVorne > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoVorne) & Chr(iLogoModusVorne) 'Logo Vorne auswählen 
        End If
        ' The table text is always left-aligned in the title font and ends with a plain line feed
        ' (character 10) instead of the profile's line-feed setting.
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Header
        sPrintBon = sPrintBon & ConvertToZeichen(strHeader) & Chr(10)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
        ' Order time is the current clock time, with a colon after the label.
        sPrintBon = sPrintBon + ConvertToZeichen("Datum:") & " " & System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
        sPrintBon = sPrintBon + ConvertToZeichen("Bediener:") + ConvertToZeichen(strBediener) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Überschrift
        ' Heading with the kitchen or counter label and the new slip number, leading spaces
        ' removed.
        sPrintBon = sPrintBon + ConvertToZeichen(LTrim(sUeberschrift)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font

        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align

        ' The content font stays active for all item lines until the reset after the loop.
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font Textverteiler

        For iTEL = 0 To Liste.Items.Count - 1
            ' Vouchers are already excluded by the query; GSR rows are dropped here.
            If Not Liste.Items(iTEL).SubItems(1).Text = "GSA" And _
               Not Liste.Items(iTEL).SubItems(1).Text = "GSR" Then
                ' Course headings apply only to product rows, so ZT and BL rows never start a new
                ' course.
                If iGang = 1 Then
                    If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                        Not Liste.Items(iTEL).SubItems(1).Text = "BL" Then
                        ' The first list item is always a product row, because detail rows follow
                        ' their product. Its course is printed unless it is empty or "0".
                        If iTEL = 0 Then
                            sLastGang = Liste.Items(iTEL).SubItems(3).Text
                            If Not sLastGang = "" And Not sLastGang = "0" Then
                                sPrintBon = sPrintBon + "     " + ConvertToZeichen("Gang: " & sLastGang) & changeChar(sLineFeed)
                            End If
                        Else
                            ' A heading is printed whenever the course text differs from the
                            ' previous product's. Example: courses 1, 1, 2 give "Gang: 1" before
                            ' the first item and "Gang: 2" before the third. In ID order a course
                            ' can reappear and then gets a heading again; a later "0" is printed
                            ' too.
                            If Not sLastGang = Liste.Items(iTEL).SubItems(3).Text Then
                                If Not Liste.Items(iTEL).SubItems(3).Text = "" Then
                                    sPrintBon = sPrintBon + "     " + ConvertToZeichen("Gang: " + Liste.Items(iTEL).SubItems(3).Text) & changeChar(sLineFeed)
                                End If
                                sLastGang = Liste.Items(iTEL).SubItems(3).Text
                            End If
                        End If
                    End If
                End If
                ' Free-text rows are printed indented with their full text.
                If Liste.Items(iTEL).SubItems(1).Text = "FRTEXT" Then
                    sPrintBon = sPrintBon + "     " + ConvertToZeichen(Liste.Items(iTEL).SubItems(4).Text) & changeChar(sLineFeed)
                Else
                    If Not Liste.Items(iTEL).SubItems(4).Text = "" Then
                        If Not Liste.Items(iTEL).SubItems(2).Text = "" Then
                            ' With a seat the line is seat and quantity, each cut to two
                            ' characters, then up to 30 characters of name, with no unit price
                            ' line. Example: seat "2", quantity "1", name "Schnitzel" give " 2 1 x
                            ' Schnitzel".
                            sPrintBon = sPrintBon + Right("  " & Liste.Items(iTEL).SubItems(2).Text, 2) + Right("  " & Liste.Items(iTEL).SubItems(5).Text, 2) + " x " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 30)) & changeChar(sLineFeed)
                        Else
                            If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                                Not Liste.Items(iTEL).SubItems(1).Text = "BL" Then
                                ' Product without a seat: quantity, " x " and up to 35 characters
                                ' of name, followed by the unit price (not the line total) when
                                ' SaldoPreis is 1.
                                sPrintBon = sPrintBon + Right("  " & Liste.Items(iTEL).SubItems(5).Text, 2) + " x " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 35)) & changeChar(sLineFeed)
                                If iSaldoPreis = 1 Then
                                    sPrintBon = sPrintBon + "     " + Format(CDbl(Liste.Items(iTEL).SubItems(6).Text), "#,##0.00;") + " " + ConvertToZeichen(sSmCurrency) & changeChar(sLineFeed)
                                End If
                            End If
                            'Zutaten Drucken
                            If Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                               iSaldoZutaten = 1 Then
                                ' Ingredient lines print only with ZutatenSaldoPrint = 1 and are
                                ' cut to 35 characters.
                                sPrintBon = sPrintBon + "     " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 35)) & changeChar(sLineFeed)
                            End If
                            'Beilage Drucken
                            If Liste.Items(iTEL).SubItems(1).Text = "BL" And _
                               iSaldoBeilage = 1 Then
                                ' Side lines print only with BeilagenSaldoPrint = 1 and are cut to
                                ' 35 characters.
                                sPrintBon = sPrintBon + "     " + ConvertToZeichen(Left(Liste.Items(iTEL).SubItems(4).Text, 35)) & changeChar(sLineFeed)
                            End If
                        End If
                    Else
                        ' Reached only for rows with an empty Name cell; it prints an indented
                        ' blank line.
                        sPrintBon = sPrintBon + "     " + ConvertToZeichen(Liste.Items(iTEL).SubItems(4).Text) & changeChar(sLineFeed)
                    End If
                End If

            End If
        Next

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        'Footer aufbauen
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse

        ' Cut after a closing separator and one fed line; order slips have no footer, logo or
        ' drawer step.
        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter

        'Drucken
        di = RawPrinterHelper.WritePrinter(hPrinter, sPrintBon, Len(sPrintBon), RetBytes)
        lR = RawPrinterHelper.EndPagePrinter(hPrinter)
        lR = RawPrinterHelper.EndDocPrinter(hPrinter)
        lR = RawPrinterHelper.ClosePrinter(hPrinter)
        ' The counter is saved after the job has been handed to the spooler; every earlier exit
        ' leaves it unchanged, so the next slip reuses the same number.
        INI_WriteValueToSettFile("GLOBAL", "Bonnummer", sBonNr)

    End Sub
    ''' <summary>
    ''' Prints one separately cut slip per unit of each open item for table strTischNr, counting
    ''' against tpBestellTalonPrint rather than tpBestellPrint so that talons and order slips track
    ''' printed quantities independently. Slips are numbered counter-1, counter-2 and so on from the
    ''' shared Bonnummer counter, and all of them travel in a single print job. intArtikelMode
    ''' restricts the items to one tpMode.
    ''' </summary>
    Public Sub PrintTalon(ByVal strTischNr As String, ByVal strPrinter As String, ByVal intArtikelMode As Integer)
        Dim sPrinterName As String = ""
        Dim sBon As String = ""
        Dim sCutter As String = ""
        Dim sCashDraw As String = ""
        Dim sTitleFont As String = ""
        Dim sInhaltFont As String = ""
        Dim sLineFeed As String = ""
        Dim iLogoVorne As Integer = 0
        Dim iLogoModusVorne As Integer = 0
        Dim iPaperWidth As Integer = 0
        Dim iLogoUnten As Integer = 0
        Dim iLogoModusUnten As Integer = 0
        Dim SqlCommand As String = ""
        Dim Reader As System.Data.OleDb.OleDbDataReader
        Dim Command As OleDbCommand
        Dim Liste As ListView
        Dim j As Integer = 0
        Dim TextCodeField() As String
        Dim TextBeilage() As String
        Dim sUeberschrift As String = ""
        Dim iCombineZR As Integer = 0
        Dim iSaldoZutaten As Integer = 0
        Dim iSaldoBeilage As Integer = 0
        Dim iSaldoPreis As Integer = 0
        Dim iGang As Integer = 0
        ' Next slip number from the shared counter plus 1; CDbl at the declaration throws to the
        ' caller on an empty or non-numeric value.
        Dim sBonNr As String = (CDbl(INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", "")) + 1)
        Dim iTEL As Integer = 0
        Dim iSettMode As Integer = 0
        'Start SaldoZutaten
        iSaldoZutaten = CInt(INI_ReadValueFromSettFile("GLOBAL", "ZutatenTalonPrint", ""))
        ' Talon-specific flags: ZutatenTalonPrint and BeilagenTalonPrint decide whether ZT and BL
        ' lines appear on each slip; the remaining flags are read outside any Try and must be
        ' integers.
        iSaldoBeilage = CInt(INI_ReadValueFromSettFile("GLOBAL", "BeilagenTalonPrint", ""))
        iCombineZR = CInt(INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", ""))
        iGang = CInt(INI_ReadValueFromSettFile("GLOBAL", "GangVisible", ""))
        Dim iSitzplatzVisible As Integer = CInt(INI_ReadValueFromSettFile("GLOBAL", "SitzVisible", ""))
        iSaldoPreis = CInt(INI_ReadValueFromSettFile("GLOBAL", "SaldoPreis", ""))
        'End SaldoZutaten

        Select Case intArtikelMode
            Case 1
                sUeberschrift = "Bestellung-Küche " + sBonNr
            Case 2
                sUeberschrift = "Bestellung-Theke " + sBonNr
        End Select
        Dim conn As OleDbConnection = DBHelper.GetConnection

        If strTischNr = "" Then
            Exit Sub
        End If

        Dim sCurrency As String = ""
        Dim sSmCurrency As String = ""
        Dim strTischText As String = ""
        Dim dRabatt As Double
        Dim iPersonalID As Integer
        Dim iEbene As Integer = 0
        Dim iKassenID As Integer

        'Start Überschrift lesen
        Try
            ' Lookup by table number alone, as in the interim bill; the last matching row wins and
            ' a non-numeric number is reported by the Catch.
            Command = New OleDbCommand("SELECT * FROM TBL_TISCHE WHERE TischNr = ?", conn)
            Command.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            conn.Open()
            Reader = Command.ExecuteReader()

            While Reader.Read
                iEbene = IIf(IsDBNull(Reader.Item("EbeneID")) = True, 0, Reader.Item("EbeneID"))
                dRabatt = IIf(IsDBNull(Reader.Item("KundenRabatt")) = True, 0, Reader.Item("KundenRabatt"))
                iPersonalID = IIf(IsDBNull(Reader.Item("PersonalID")) = True, 0, Reader.Item("PersonalID"))
                iKassenID = IIf(IsDBNull(Reader.Item("KassenID")) = True, 0, Reader.Item("KassenID"))
                iSettMode = IIf(IsDBNull(Reader.Item("settMode")) = True, 0, Reader.Item("settMode"))
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try
        Command = Nothing
        Reader = Nothing


        ' Table text printed on every single slip.
        strTischText = BonTitleText(strTischNr, iEbene, 1)

        Dim strBediener As String

        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            strBediener = setPersonalName(iPersonalID, 1, 1, iKassenID)
        Else
            strBediener = CStr(iPersonalID)
        End If

        Liste = New ListView

        'Start Artikel lesen
        SqlCommand = ""
        ' Open remainder against the talon counter, only rows with a positive remainder, no GSA,
        ' always in ID order and never merged, because each unit gets its own slip.
        SqlCommand = "SELECT [ID], tpPLU, tpProdName, (tpProdVol - tpBestellTalonPrint) as tpNewVol, tpProdPrice, tpProdTax, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = " & strTischNr & " AND tpPLU <> 'GSA' AND tpMode = " & intArtikelMode & " AND (tpProdVol - tpBestellTalonPrint) > 0 ORDER BY [ID] ASC"
        Try
            Liste.Clear()
            Liste.View = View.Details
            Liste.Columns.Add("ID", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("PLU", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Name", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("Menge", 50, HorizontalAlignment.Left)
            Liste.Columns.Add("Preis", 100, HorizontalAlignment.Left)
            Liste.Columns.Add("MwSt.", 50, HorizontalAlignment.Left)

            Command = New OleDbCommand(SqlCommand, conn)
            conn.Open()
            iTEL = 0
            Reader = Command.ExecuteReader()
            While Reader.Read
                ' Remainders above 1 are split into single units. Example: 3 open Cola become
                ' three rows with quantity 1, each followed by its own ZT and BL rows, so every
                ' slip lists its details.
                If CDbl(Reader.Item("tpNewVol")) > 1 Then
                    Dim Itesms As ListViewItem
                    ' CInt rounds halves to even: 2.5 gives 2 slips and 3.5 gives 4. Remainders of
                    ' 1 or less, including 0.5, fall to the single-row branch and keep their exact
                    ' quantity.
                    Dim tmp_count As Integer = CInt(CDbl(Reader.Item("tpNewVol")))
                    ' iTEL counts the units here, which is why the detail loops use j instead;
                    ' reusing iTEL there would end the unit loop early.
                    iTEL = 1
                    Do While iTEL <= tmp_count
                        'ProdName drucken
                        Itesms = Liste.Items.Add(Reader.Item("ID").ToString)
                        Itesms.SubItems.Add(Reader.Item("tpPLU").ToString)
                        Itesms.SubItems.Add(Reader.Item("tpProdName").ToString)
                        Itesms.SubItems.Add("1")
                        Itesms.SubItems.Add(Reader.Item("tpProdPrice").ToString)
                        Itesms.SubItems.Add(Reader.Item("tpProdTax").ToString)

                        If Not Reader.Item("tpZutaten").ToString = "" Then
                            TextCodeField = Split(Reader.Item("tpZutaten").ToString, ",")
                            For j = 0 To UBound(TextCodeField)
                                Itesms = Liste.Items.Add("")
                                Itesms.SubItems.Add("ZT")
                                Itesms.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(j)), 1), Mid(Trim(TextCodeField(j)), 2)))
                                Itesms.SubItems.Add("")
                                Itesms.SubItems.Add("")
                                Itesms.SubItems.Add("")
                            Next
                        End If

                        If Not Reader.Item("tpBeilage").ToString = "" Then
                            TextBeilage = Split(Reader.Item("tpBeilage").ToString, "##")
                            For j = 0 To UBound(TextBeilage)
                                Itesms = Liste.Items.Add("")
                                Itesms.SubItems.Add("BL")
                                Itesms.SubItems.Add("BL: " & TextBeilage(j))
                                Itesms.SubItems.Add("")
                                Itesms.SubItems.Add("")
                                Itesms.SubItems.Add("")
                            Next
                        End If

                        iTEL = iTEL + 1
                    Loop
                Else
                    'ProdName drucken
                    Dim Itesms As ListViewItem
                    ' A remainder of at most 1 becomes one row with the database quantity text.
                    Itesms = Liste.Items.Add(Reader.Item("ID").ToString)
                    Itesms.SubItems.Add(Reader.Item("tpPLU").ToString)
                    Itesms.SubItems.Add(Reader.Item("tpProdName").ToString)
                    Itesms.SubItems.Add(Reader.Item("tpNewVol").ToString)
                    Itesms.SubItems.Add(Reader.Item("tpProdPrice").ToString)
                    Itesms.SubItems.Add(Reader.Item("tpProdTax").ToString)

                    If Not Reader.Item("tpZutaten").ToString = "" Then
                        TextCodeField = Split(Reader.Item("tpZutaten").ToString, ",")
                        For j = 0 To UBound(TextCodeField)
                            Itesms = Liste.Items.Add("")
                            Itesms.SubItems.Add("ZT")
                            Itesms.SubItems.Add(ZutatenFromID(Left(Trim(TextCodeField(j)), 1), Mid(Trim(TextCodeField(j)), 2)))
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                        Next
                    End If

                    If Not Reader.Item("tpBeilage").ToString = "" Then
                        TextBeilage = Split(Reader.Item("tpBeilage").ToString, "##")
                        For j = 0 To UBound(TextBeilage)
                            Itesms = Liste.Items.Add("")
                            Itesms.SubItems.Add("BL")
                            Itesms.SubItems.Add("BL: " & TextBeilage(j))
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                            Itesms.SubItems.Add("")
                        Next
                    End If

                End If

                ' Has no effect on the next row, because each branch sets or ignores iTEL afresh.
                iTEL = iTEL + 1
            End While
            conn.Close()
        Catch ex As Exception
            ' A read failure is reported but not fatal: any rows collected before it are still
            ' printed, and the counter still advances.
            conn.Close()
            MessageBox.Show(Err.Description)
        End Try

        'ENDE
        If Liste.Items.Count < 1 Then
            ' Nothing open for this mode: no job and no counter change.
            Exit Sub
        End If

        ' Same five profiles as the order slip.
        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            Case "1" 'Bondrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2" 'Küchendrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3" 'Theke
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
            Case "4" 'Küchendrucker2
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter2", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes2", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter2", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw2", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont2", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont2", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed2", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper2", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne2", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne2", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten2", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten2", "")
            Case "5" 'Küchendrucker3
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter3", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes3", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter3", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw3", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont3", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont3", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed3", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper3", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne3", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne3", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten3", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten3", "")
        End Select
        'variablen festlegen
        Dim iLineWidth As Integer = CInt(iPaperWidth / 2 + 4)
        Dim sTrennLinie As String = New String("-"c, iLineWidth)
        Dim sGrossLinie As String = New String("="c, iLineWidth)
        Dim sFreezeZeichen As String = New String(" "c, 30)
        sCurrency = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        sSmCurrency = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        Dim _BonFontHeaderContent As Integer = 0
        Dim _BonFontInhalt As Integer = 0
        Dim _BonFontFooterContent As Integer = 0
        Dim _BonHeaderContent As String = ""
        Dim _BonFooterContent As String = ""
        Dim _BonPrintWidth As Integer = 0
        Dim _BonHeaderAlign As Integer = 0
        Dim _BonFooterAlign As Integer = 0
        Dim iHeaderAlign As Integer
        Dim iFooterAlign As Integer

        Dim TFrom As Encoding = System.Text.Encoding.GetEncoding(1252)

        _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
        _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
        _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
        _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), TFrom)
        _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), TFrom)
        _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
        _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
        _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))

        Select Case _BonHeaderAlign
            Case 0
                iHeaderAlign = 0
            Case 1
                iHeaderAlign = 2
            Case 2
                iHeaderAlign = 1
        End Select
        Select Case _BonFooterAlign
            Case 0
                iFooterAlign = 0
            Case 1
                iFooterAlign = 2
            Case 2
                iFooterAlign = 1
        End Select
        'Start drucken
        Dim hPrinter As Long
        Dim di As Long
        Dim lR As Long

        ' A printer that cannot be opened ends the method silently and leaves the counter
        ' unchanged.
        lR = RawPrinterHelper.OpenPrinter(sPrinterName, hPrinter, 0)

        If lR = 0 Then
            Exit Sub
        End If

        Dim RetBytes As Long
        Dim udtDocInfo As DOCINFO

        udtDocInfo.pDocName = "AAAAAA"
        udtDocInfo.pOutputFile = vbNullString
        udtDocInfo.pDataType = vbNullString
        di = RawPrinterHelper.StartDocPrinter(hPrinter, 1, udtDocInfo)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        Dim sPrintBon As String = ""

        ' Slip number within this job, shown after the dash.
        j = 0
        For iTEL = 0 To Liste.Items.Count - 1
            ' KRT rows are skipped; no branch above creates them, so every row reaches the slip
            ' logic.
            If Not Liste.Items(iTEL).SubItems(1).Text = "KRT" Then
                ' When a new product row starts and content already exists, the previous slip is
                ' closed with separator, time, operator, a fed line and a cut. The first product
                ' finds sPrintBon empty and skips this, so no empty slip is cut.
                If Not sPrintBon = "" Then
                    If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                        Not Liste.Items(iTEL).SubItems(1).Text = "BL" Then
                        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
                        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
                        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
                        sPrintBon = sPrintBon + ConvertToZeichen("Datum:") & " " & System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(sLineFeed)
                        sPrintBon = sPrintBon + ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(strBediener) & changeChar(sLineFeed)
                        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
                        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
                        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter
                    End If
                End If

                ' Each product row opens a new slip: init string, ESC = 1, left alignment and the
                ' title "Bon Nr. " with the counter and slip index, e.g. "Bon Nr. 41-1".
                If Not Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                    Not Liste.Items(iTEL).SubItems(1).Text = "BL" Then
                    j = j + 1
                    sPrintBon = sPrintBon & changeChar(sBon)
                    sPrintBon = sPrintBon & Chr(27) & Chr(61) & Chr(1) 'enable Device
                    sPrintBon = sPrintBon & Chr(27) & Chr(97) & Chr(0) 'Reset Align
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sTitleFont) 'Font Überschrift
                    sPrintBon = sPrintBon + ConvertToZeichen("Bon Nr.") + " " + sBonNr + "-" & j & " " & changeChar(sLineFeed)
                    sPrintBon = sPrintBon & Chr(27) & Chr(33) & Chr(0) 'Reset font
                    sPrintBon = sPrintBon & Chr(27) & Chr(97) & Chr(0) 'Reset Align
                    ' Three print-mode commands follow each other; only the last one, the profile
                    ' content font, is in effect when the table text prints.
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontInhalt) 'Font Textverteiler
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font Textverteiler
                    sPrintBon = sPrintBon + ConvertToZeichen(strTischText) & changeChar(sLineFeed)
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
                    sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
                    sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
                    sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font Textverteiler
                    ' Item name, four spaces, the unit price as raw database text and the small
                    ' currency symbol.
                    sPrintBon = sPrintBon + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) + "    " + Liste.Items(iTEL).SubItems(4).Text + " " + ConvertToZeichen(sSmCurrency) & changeChar(sLineFeed)
                End If
                'Zutaten drucken
                If Liste.Items(iTEL).SubItems(1).Text = "ZT" And _
                   iSaldoZutaten = 1 Then
                    ' Ingredient lines join the open slip only with ZutatenTalonPrint = 1.
                    sPrintBon = sPrintBon + "    " + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) & changeChar(sLineFeed)
                End If
                'Beilagen drucken
                If Liste.Items(iTEL).SubItems(1).Text = "BL" And _
                   iSaldoBeilage = 1 Then
                    ' Side lines join the open slip only with BeilagenTalonPrint = 1.
                    sPrintBon = sPrintBon + "    " + ConvertToZeichen(Liste.Items(iTEL).SubItems(2).Text) & changeChar(sLineFeed)
                End If

            End If
        Next

        ' Closes the last slip, which the loop never closes itself because no further product row
        ' follows it.
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed) 'Trennlinie drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & changeChar(sInhaltFont) 'Font
        sPrintBon = sPrintBon + ConvertToZeichen("Datum:") & " " & System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(strBediener) & changeChar(sLineFeed)

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font

        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter

        'Drucken
        di = RawPrinterHelper.WritePrinter(hPrinter, sPrintBon, Len(sPrintBon), RetBytes)
        lR = RawPrinterHelper.EndPagePrinter(hPrinter)
        lR = RawPrinterHelper.EndDocPrinter(hPrinter)
        lR = RawPrinterHelper.ClosePrinter(hPrinter)
        ' Saved even after a read failure, as long as at least one row was collected and the
        ' printer opened.
        INI_WriteValueToSettFile("GLOBAL", "Bonnummer", sBonNr)

    End Sub
    ''' <summary>
    ''' Opens the cash drawer by writing the init string, ESC = 1 and the drawer command from the
    ''' settings to the serial port named by CashDrawComp. Every exception, from settings, port
    ''' opening or writing, is swallowed, so callers such as the invoice continue without learning
    ''' whether the drawer opened.
    ''' </summary>
    Public Sub openDraw()
        'Start Comport ansteuern für Kassenlade öffnen
        Dim sPort As String = ""
        Dim sInitializes As String = ""
        Dim sCmd As String = ""
        Dim iFF As Integer = 0
        Try
            sPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawComp", "")
            sInitializes = INI_ReadValueFromSettFile("DRUCKER", "Initializes", "")
            sCmd = INI_ReadValueFromSettFile("DRUCKER", "CashDraw", "")
            Dim sCashDrawer As String = ""
            sCashDrawer = sCashDrawer & changeChar(sInitializes)
            sCashDrawer = sCashDrawer + Chr(27) & Chr(61) & Chr(1) 'enable Device
            sCashDrawer = sCashDrawer & changeChar(sCmd)

            ' OpenSerialPort uses the SerialPort defaults for speed and framing; WriteLine appends
            ' the port's NewLine after the command, and Using closes the port even when writing
            ' throws.
            Using serialport As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(sPort)
                serialport.WriteLine(sCashDrawer)
            End Using

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Prints a voucher with number BonNr, value zPrice, optional free text zText, customer text
    ''' and validity range, and an EAN-13 barcode of BonCode; sCopy = 1 adds a copy marker. The
    ''' printer profile comes from the DRUCKER key RechnungPrint, and header and footer settings
    ''' from the Bon keys. Nothing is read from or written to the database.
    ''' </summary>
    Public Sub getGSBonPrint(ByVal BonNr As String, ByVal BonCode As String, ByVal sKundenText As String, ByVal zText As String, ByVal zVon As String, ByVal zBis As String, ByVal zPrice As String, ByVal sCopy As Integer)
        Dim sPrinterName As String = ""
        Dim sBon As String = ""
        Dim sCutter As String = ""
        Dim sCashDraw As String = ""
        Dim sTitleFont As String = ""
        Dim sInhaltFont As String = ""
        Dim sLineFeed As String = ""
        Dim iLogoVorne As Integer = 0
        Dim iLogoModusVorne As Integer = 0
        Dim iPaperWidth As Integer = 0
        Dim iLogoUnten As Integer = 0
        Dim iLogoModusUnten As Integer = 0

        'Variable für ESC/Pos-Drucker
        Dim sCashDrawPort As String = ""
        'variablen festlegen
        Dim iSetBP As Integer = 0
        Dim iSetBS As Integer = 0
        Dim sCurrency As String = ""
        Dim sSmCurrency As String = ""
        Dim _BonFontInhalt As Integer = 0
        Dim _BonFontHeaderContent As Integer = 0
        Dim _BonFontFooterContent As Integer = 0
        Dim _BonHeaderContent As String = ""
        Dim _BonFooterContent As String = ""
        Dim _BonPrintWidth As Integer = 0
        Dim _BonHeaderAlign As Integer = 0
        Dim iHeaderAlign As Integer
        Dim iFooterAlign As Integer
        Dim _BonFooterAlign As Integer = 0

        Dim sKartenText As String = ""
        '-----------------
        Select Case INI_ReadValueFromSettFile("DRUCKER", "RechnungPrint", "")
            Case "1" 'Bondrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2" 'Küchendrucker
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort2", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3" 'Theke
                sPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sBon = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCashDrawPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort3", "")
                sCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                sInhaltFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                sTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                sLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
        End Select
        'variablen festlegen
        Dim iLineWidth As Integer = CInt(iPaperWidth / 2 + 4)
        Dim sTrennLinie As String = New String("-"c, iLineWidth)
        Dim sGrossLinie As String = New String("="c, iLineWidth)
        Dim sFreezeZeichen As String = New String(" "c, 30)
        sCurrency = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        sSmCurrency = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        _BonFontInhalt = 0
        _BonFontHeaderContent = 0
        _BonFontFooterContent = 0
        _BonHeaderContent = ""
        _BonFooterContent = ""
        _BonPrintWidth = 0
        _BonHeaderAlign = 0
        _BonFooterAlign = 0

        Dim TFrom As Encoding = System.Text.Encoding.GetEncoding(1252)

        ' Header is printed below; CInt and File.ReadAllText run outside any Try, so bad settings
        ' or missing files throw to the caller before the printer opens.
        _BonFontHeaderContent = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
        _BonFontInhalt = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
        _BonFontFooterContent = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
        _BonHeaderContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), TFrom)
        _BonFooterContent = File.ReadAllText(Application.StartupPath() & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), TFrom)
        _BonPrintWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
        _BonHeaderAlign = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
        _BonFooterAlign = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))

        ' Setting 1 maps to ESC/POS right (2) and setting 2 to centre (1).
        Select Case _BonHeaderAlign
            Case 0
                iHeaderAlign = 0
            Case 1
                iHeaderAlign = 2
            Case 2
                iHeaderAlign = 1
        End Select
        Select Case _BonFooterAlign
            Case 0
                iFooterAlign = 0
            Case 1
                iFooterAlign = 2
            Case 2
                iFooterAlign = 1
        End Select
        ' zPrice has to be a number in the current culture. CDbl throws otherwise, outside any
        ' Try, before the printer is opened.
        Dim strPrice As String = Format(CDbl(zPrice), "#,##0.00;")
        'Start drucken
        Dim hPrinter As Long
        Dim di As Long
        Dim lR As Long

        ' A printer that cannot be opened ends the method silently.
        lR = RawPrinterHelper.OpenPrinter(sPrinterName, hPrinter, 0)

        If lR = 0 Then
            Exit Sub
        End If

        Dim RetBytes As Long
        Dim udtDocInfo As DOCINFO

        udtDocInfo.pDocName = "AAAAAA"
        udtDocInfo.pOutputFile = vbNullString
        udtDocInfo.pDataType = vbNullString
        di = RawPrinterHelper.StartDocPrinter(hPrinter, 1, udtDocInfo)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        'Start Bon drucken

        'Header Drucken
        Dim sPrintBon As String = ""
        ' Init string from the profile, then ESC = 1 to select the printer.
        sPrintBon = sPrintBon & changeChar(sBon)
        sPrintBon = sPrintBon + Chr(27) & Chr(61) & Chr(1) 'enable Device
        If iLogoVorne > 0 Then
            sPrintBon = sPrintBon + Chr(28) & Chr(112) & Chr(iLogoVorne) & Chr(iLogoModusVorne) 'Logo Vorne auswählen 
        End If
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(iHeaderAlign) 'Align Header
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontHeaderContent) 'Font Header
        sPrintBon = sPrintBon + ConvertToZeichen(LTrim(_BonHeaderContent)) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset Font
        ' Copy marker: centred, printed with a mode byte of 32 (a space character), which in
        ' ESC/POS sets the double-width bit.
        If sCopy = 1 Then
            sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(1) 'Align Mitte
            sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset Font
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & " "
            sPrintBon = sPrintBon + " *** KOPIE *** " & changeChar(sLineFeed)
            sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        End If

        'Start Bon drucken
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
        ' The same mode byte of 32 prints the voucher number in double width, left-aligned.
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & " "
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + " Gutschein: " + BonNr & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Font normal
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed)

        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(0) 'Reset Align
        ' The content font is set and then replaced twice before any text; only the double-width
        ' mode is active for the value line.
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(_BonFontInhalt) 'Font Inhalt
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(1) 'Align Mitte
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0)
        sPrintBon = sPrintBon + Chr(27) & Chr(33) & " "
        ' Value line centred; strPrice was formatted with two decimals before the printer was
        ' opened, e.g. 25 becomes 25.00.
        sPrintBon = sPrintBon + " Wert: " + strPrice + " " + ConvertToZeichen(sSmCurrency) & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        ' The barcode data is BonCode, not the printed voucher number BonNr.
        sKartenText = BonCode

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Font normal
        ' Free text is framed by double lines, and only when it is not empty.
        If Not zText = "" Then
            sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed)
            sPrintBon = sPrintBon + ConvertToZeichen(zText) & changeChar(sLineFeed)
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Font normal
            sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed)
        End If

        ' Customer text gets a single separator above and a double line below.
        If Not sKundenText = "" Then
            sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed)
            sPrintBon = sPrintBon + ConvertToZeichen(sKundenText) & changeChar(sLineFeed)
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Font normal
            sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed)
        End If

        ' Validity is printed when either bound is set: "von" and "bis" parts share one line, and
        ' a missing bound is left out, e.g. only zBis gives " bis" with its date.
        If Not zVon = "" Or Not zBis = "" Then
            sPrintBon = sPrintBon + ConvertToZeichen("Gutschein gültig:") & changeChar(sLineFeed)
            If Not zVon = "" Then
                sPrintBon += ConvertToZeichen(" von " & zVon)
            End If
            If Not zBis = "" Then
                sPrintBon += ConvertToZeichen(" bis " & zBis)
            End If
            sPrintBon = sPrintBon & changeChar(sLineFeed)
            sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Font normal
            sPrintBon = sPrintBon + sGrossLinie & changeChar(sLineFeed)
        End If
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse

        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        sPrintBon = sPrintBon + sTrennLinie & changeChar(sLineFeed)
        ' ESC a 1 centres the barcode.
        sPrintBon = sPrintBon + Chr(27) & Chr(97) & Chr(1)
        ' GS h sets the barcode height in dots, here 120.
        sPrintBon = sPrintBon + Chr(29) & Chr(104) & Chr(120)
        ' GS f selects the font for the human-readable digits, here font A.
        sPrintBon = sPrintBon + Chr(29) & Chr(102) & Chr(0)
        ' GS w sets the bar module width, here 3.
        sPrintBon = sPrintBon + Chr(29) & Chr(119) & Chr(3)
        ' GS H places the human-readable digits below the bars.
        sPrintBon = sPrintBon + Chr(29) & Chr(72) & Chr(2)
        ' GS k with type 2 prints an EAN-13 (JAN13) barcode in the NUL-terminated form; the
        ' printer accepts only 12 or 13 digits, so BonCode has to be digits of that length.
        sPrintBon = sPrintBon + Chr(29) & Chr(107) & Chr(2)
        ' The NUL character ends the barcode data for this GS k form.
        sPrintBon = sPrintBon & sKartenText & Chr(0)

        sPrintBon = sPrintBon + Chr(27) & Chr(33) & Chr(0) 'Reset font
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(1) 'Feed reverse
        ' ESC d 2 feeds two lines before the date.
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(2) 'Feed reverse
        ' Print time in day.month.year form; the voucher stores no date of its own here.
        sPrintBon = sPrintBon + ConvertToZeichen("Datum") + " " + System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(sLineFeed)
        sPrintBon = sPrintBon + Chr(27) & Chr(100) & Chr(2) 'Feed reverse
        sPrintBon = sPrintBon & changeChar(sCutter) 'Papier Cutter

        'Drucken
        di = RawPrinterHelper.WritePrinter(hPrinter, sPrintBon, Len(sPrintBon), RetBytes)
        lR = RawPrinterHelper.EndPagePrinter(hPrinter)
        lR = RawPrinterHelper.EndDocPrinter(hPrinter)
        lR = RawPrinterHelper.ClosePrinter(hPrinter)

    End Sub

End Module
