Imports System.IO
Imports Xunit

''' <summary>The voucher's copy mark and the settings file's write.</summary>
Public Class VoucherAndSettingsTests
    Inherits PrintTestBase

    <Fact>
    Public Sub CopyMark_PrintsUnderTheHeaderOnlyForACopy()
        ' The final argument of 1 is the copy case. The KOPIE mark must follow the header's last
        ' line directly, and the validity date prints on its own line after " bis ".
        getGSBonPrint("55", "400000000001", "", "", "", "31.12.2027", "10", 1)

        Dim sBon As String = Printed()
        Assert.Contains("Musterstadt" & vbCrLf & vbLf & Bytes(27, 33, 0, 27, 97, 1, 27, 100, 1, 27, 33, 0, 27, 33, 32) & " *** KOPIE *** " & vbLf, sBon)
        Assert.Contains("Gutschein g" & ChrW(129) & "ltig:" & vbLf & " bis 31.12.2027" & vbLf, sBon)
    End Sub

    <Fact>
    Public Sub WritingSettings_ReplacesOrAddsKeyAndKeepsOtherLines()
        Dim sFile As String = Path.Combine(Bin, "settings.ini")
        File.WriteAllText(sFile, "; Kasse" & vbCrLf & "[global]" & vbCrLf & "bonnummer = 7" & vbCrLf & vbCrLf & "[BON]" & vbCrLf & "BonWidth=44" & vbCrLf)

        ' Section and key match regardless of case. The existing bonnummer line keeps its spelling
        ' and the space before "=", and only its value changes. A new key goes at the end of its
        ' section, before the blank line, and a missing section is appended at the end of the file
        ' with its header.
        INI_WriteValueToSettFile("GLOBAL", "Bonnummer", "8")
        INI_WriteValueToSettFile("GLOBAL", "SitzVisible", "1")
        INI_WriteValueToSettFile("DRUCKER", "RechnungPrint", "1")

        Assert.Equal("; Kasse" & vbCrLf & "[global]" & vbCrLf & "bonnummer =8" & vbCrLf & "SitzVisible=1" & vbCrLf & vbCrLf & "[BON]" & vbCrLf &
                     "BonWidth=44" & vbCrLf & "[DRUCKER]" & vbCrLf & "RechnungPrint=1" & vbCrLf, File.ReadAllText(sFile))
        ' Reads ignore case too, and a key missing from an existing section returns the given
        ' default.
        Assert.Equal("8", INI_ReadValueFromSettFile("Global", "BONNUMMER", ""))
        Assert.Equal("fehlt", INI_ReadValueFromSettFile("BON", "Bonnummer", "fehlt"))
    End Sub
End Class
