Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Public Module ModFunctions
    ''' <summary>
    ''' settings.ini next to the program, read and written as Windows-1252.
    ''' </summary>
    Private Function SettingsFile() As String
        Return Path.Combine(Application.StartupPath, "settings.ini")
    End Function

    ''' <summary>
    ''' Returns the value of sKey in section sSection, matched without regard to case. A missing
    ''' file, section or key gives sDefault.
    ''' </summary>
    Public Function INI_ReadValueFromSettFile(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        If Not File.Exists(SettingsFile()) Then Return sDefault
        Dim Lines As String() = File.ReadAllLines(SettingsFile(), Encoding.GetEncoding(1252))
        Dim iLine As Integer = FindKey(Lines, sSection, sKey, Nothing)
        If iLine < 0 Then Return sDefault
        Return Trim(Mid(Lines(iLine), InStr(Lines(iLine), "=") + 1))
    End Function

    ''' <summary>
    ''' The index of sKey's line in section sSection, both matched without regard to case, or -1.
    ''' iSectionEnd is the index after the section's last non-empty line, or -1 without the section.
    ''' </summary>
    Private Function FindKey(ByVal Lines As IList(Of String), ByVal sSection As String, ByVal sKey As String, ByRef iSectionEnd As Integer) As Integer
        Dim sCurrent As String = ""
        iSectionEnd = -1
        For i As Integer = 0 To Lines.Count - 1
            Dim sTrim As String = Trim(Lines(i))
            If sTrim.StartsWith("[") And sTrim.EndsWith("]") Then
                sCurrent = Trim(Mid(sTrim, 2, Len(sTrim) - 2))
            ElseIf String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) And InStr(sTrim, "=") > 0 Then
                If String.Equals(Trim(Left(sTrim, InStr(sTrim, "=") - 1)), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
            If String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) And sTrim <> "" Then iSectionEnd = i + 1
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Sets sKey in section sSection to sValue. A missing key is added at the end of its section, a
    ''' missing section at the end of the file; every other line stays as it was.
    ''' </summary>
    Public Sub INI_WriteValueToSettFile(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim TFrom As Encoding = Encoding.GetEncoding(1252)
        Dim sText As String = ""
        If File.Exists(SettingsFile()) Then sText = File.ReadAllText(SettingsFile(), TFrom)
        Dim sNewLine As String = IIf(InStr(sText, vbCrLf) > 0, vbCrLf, vbLf)
        Dim Lines As New List(Of String)(Split(sText, sNewLine))
        Dim iInsert As Integer
        Dim iLine As Integer = FindKey(Lines, sSection, sKey, iInsert)
        If iLine >= 0 Then
            Lines(iLine) = Left(Lines(iLine), InStr(Lines(iLine), "=")) & sValue
            File.WriteAllText(SettingsFile(), String.Join(sNewLine, Lines), TFrom)
            Exit Sub
        End If
        If iInsert < 0 Then
            iInsert = Lines.Count
            If Lines(iInsert - 1) = "" Then iInsert = iInsert - 1
            Lines.Insert(iInsert, "[" & sSection & "]")
            iInsert = iInsert + 1
        End If
        Lines.Insert(iInsert, sKey & "=" & sValue)
        If Lines(Lines.Count - 1) <> "" Then Lines.Add("")
        File.WriteAllText(SettingsFile(), String.Join(sNewLine, Lines), TFrom)
    End Sub

    ''' <summary>
    ''' Reversible encryption for values kept in settings.ini: each character becomes two hex digits
    ''' of its Windows-1252 code Xor iKey. bEncrypt False turns such text back.
    ''' </summary>
    Public Function StrCrypt(ByVal sText As String, ByVal iKey As Integer, ByVal bEncrypt As Boolean) As String
        Dim sResult As String = ""
        If bEncrypt Then
            For i As Integer = 1 To Len(sText)
                sResult = sResult & Right("0" & Hex((Asc(Mid(sText, i, 1)) Xor iKey) And 255), 2)
            Next
        Else
            For i As Integer = 1 To Len(sText) - 1 Step 2
                sResult = sResult & Chr((CInt("&H" & Mid(sText, i, 2)) Xor iKey) And 255)
            Next
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Runs sSql with its ? parameters in order and returns the named columns of the first row as
    ''' text; "" for each when there is no row or the value is empty.
    ''' </summary>
    Private Function LookupRow(ByVal sSql As String, ByVal sColumns() As String, ByVal ParamArray Values() As Object) As String()
        Dim sResult(UBound(sColumns)) As String
        Dim conn As OleDbConnection = DBHelper.GetConnection
        Try
            Dim Command As New OleDbCommand(sSql, conn)
            For i As Integer = 0 To UBound(Values)
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            conn.Open()
            Dim Reader As OleDbDataReader = Command.ExecuteReader()
            If Reader.Read Then
                For i As Integer = 0 To UBound(sColumns)
                    If Not IsDBNull(Reader.Item(sColumns(i))) Then sResult(i) = CStr(Reader.Item(sColumns(i)))
                Next
            End If
            Reader.Close()
            conn.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try
        Return Array.ConvertAll(sResult, Function(sValue) If(sValue, ""))
    End Function

    ''' <summary>
    ''' The BonNr stored with the order whose Rechnungsnr is strBonNr, as a bare number; "" when
    ''' there is none.
    ''' </summary>
    Public Function setBonNrFromOrder(ByVal strBonNr As String) As String
        Return LookupRow("SELECT BonNr FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?", {"BonNr"}, strBonNr)(0)
    End Function

    ''' <summary>
    ''' The waiter's first name (iVorname = 1) and last name (iNachname = 1), separated by a space;
    ''' "" when not found.
    ''' </summary>
    Public Function setPersonalName(ByVal iPersonalID As Integer, ByVal iVorname As Integer, ByVal iNachname As Integer, ByVal iKassenID As Integer) As String
        Dim sName() As String = LookupRow("SELECT Vorname, Nachname FROM TBL_PERSONAL WHERE ID = ? AND KassenID = ?", {"Vorname", "Nachname"}, iPersonalID, iKassenID)
        If Not iVorname = 1 Then sName(0) = ""
        If Not iNachname = 1 Then sName(1) = ""
        Return Trim(sName(0) & " " & sName(1))
    End Function

    ''' <summary>
    ''' An ingredient line: the marker sArt, a space and the name of ingredient sID.
    ''' </summary>
    Public Function ZutatenFromID(ByVal sArt As String, ByVal sID As String) As String
        Return sArt & " " & LookupRow("SELECT Bezeichnung FROM TBL_ZUTATEN WHERE ID = ?", {"Bezeichnung"}, sID)(0)
    End Function

    ''' <summary>
    ''' The heading "Tisch" and the table number, then " - " and the name of level iEbeneID when
    ''' there is one. Callers pass iMode 1.
    ''' </summary>
    Public Function BonTitleText(ByVal sTischNr As String, ByVal iEbeneID As Integer, ByVal iMode As Integer) As String
        Dim sEbene As String = LookupRow("SELECT Bezeichnung FROM TBL_EBENE WHERE ID = ?", {"Bezeichnung"}, iEbeneID)(0)
        If sEbene = "" Then Return "Tisch " & sTischNr
        Return "Tisch " & sTischNr & " - " & sEbene
    End Function

    ''' <summary>
    ''' Turns a control sequence from the settings, comma-separated decimal codes such as "27,64",
    ''' into the characters sent to the printer. An empty setting gives "".
    ''' </summary>
    Public Function changeChar(ByVal sSetting As String) As String
        Dim sResult As String = ""
        If Trim(sSetting) = "" Then Return ""
        For Each sCode As String In Split(sSetting, ",")
            sResult = sResult & Chr(CInt(Trim(sCode)))
        Next
        Return sResult
    End Function

    ''' <summary>
    ''' Puts text into the printer's code page 858: ä ö ü Ä Ö Ü ß and € become their codes, every
    ''' other character stays.
    ''' </summary>
    Public Function ConvertToZeichen(ByVal sText As String) As String
        Dim sFrom As String = "äöüÄÖÜß€"
        Dim iCodes() As Integer = {132, 148, 129, 142, 153, 154, 225, 213}
        Dim sResult As New StringBuilder()
        For Each c As Char In sText
            If sFrom.IndexOf(c) >= 0 Then
                sResult.Append(Chr(iCodes(sFrom.IndexOf(c))))
            Else
                sResult.Append(c)
            End If
        Next
        Return sResult.ToString
    End Function

    ''' <summary>
    ''' The receipt's article line from a row of PrintFromBonNr's list (0 ID, 1 PLU, 2 name,
    ''' 3 quantity, 4 unit price, 5 tax): name, quantity, unit price, tax rate and line total in 44
    ''' characters.
    ''' </summary>
    Public Function GetBonFormule(ByVal Item As ListViewItem) As String
        Dim sFreezeZeichen As String = New String(" "c, 30)
        Dim dPrice As Double = CDbl(Item.SubItems(4).Text)
        Dim dTotal As Double = dPrice * CDbl(Item.SubItems(3).Text)
        Return Left(Item.SubItems(2).Text & sFreezeZeichen, 18) & Right(sFreezeZeichen & Item.SubItems(3).Text, 3) & " x" _
            & Right(sFreezeZeichen & Format(dPrice, "#,##0.00;"), 8) & Right(sFreezeZeichen & Item.SubItems(5).Text, 3) & "%" _
            & Right(sFreezeZeichen & Format(dTotal, "#,##0.00;"), 9)
    End Function
End Module
