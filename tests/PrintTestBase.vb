Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out what the library finds next to the program before each test: the shipped
''' settings.ini, a database made from schema.sql with test.db's rows, no printer files. The culture
''' is de-DE.
''' </summary>
Public MustInherit Class PrintTestBase
    Protected ReadOnly Bin As String = Application.StartupPath
    Protected ReadOnly DbFile As String = Path.Combine(Application.StartupPath, "test.db")

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        File.Copy(Path.Combine(Bin, "settings.default.ini"), Path.Combine(Bin, "settings.ini"), True)
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", Bin)
        For Each sFile As String In Directory.GetFiles(Bin, "*.prn")
            File.Delete(sFile)
        Next
        File.Delete(DbFile)
        Sql(File.ReadAllText(Path.Combine(Bin, "schema.sql")) &
            "INSERT INTO TBL_PERSONAL VALUES (7, 1, 'Anna', 'Schäfer');" &
            "INSERT INTO TBL_ZUTATEN VALUES (1, 'Zwiebeln');" &
            "INSERT INTO TBL_EBENE VALUES (2, 'Terrasse');" &
            "INSERT INTO TBL_TISCHE VALUES (5, 1, 2, 0, 7, 0);" &
            "INSERT INTO TBL_TAX VALUES (1, '19', 'A'), (2, '7', 'B');")
        Setting("GLOBAL", "DBPath", DbFile)
    End Sub

    Protected Sub Sql(ByVal sSql As String, Optional ByVal sFile As String = Nothing)
        Using conn As New SqliteConnection("Data Source=" & If(sFile, DbFile))
            conn.Open()
            Using cmd As New SqliteCommand(sSql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Sub Setting(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        INI_WriteValueToSettFile(sSection, sKey, sValue)
    End Sub

    ''' <summary>The bytes a printer received, one character a byte; Nothing when it got none.</summary>
    Protected Function Printed(Optional ByVal sPrinter As String = "BonPrinter") As String
        Dim sFile As String = Path.Combine(Bin, sPrinter & ".prn")
        If Not File.Exists(sFile) Then Return Nothing
        Return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(sFile))
    End Function

    ''' <summary>How often sPart stands in sText.</summary>
    Protected Shared Function Occurrences(ByVal sText As String, ByVal sPart As String) As Integer
        Return sText.Split({sPart}, StringSplitOptions.None).Length - 1
    End Function

    ''' <summary>Bytes as characters, for comparing with Printed: Bytes(27, 64) is ESC @.</summary>
    Protected Shared Function Bytes(ByVal ParamArray iCodes() As Integer) As String
        Return String.Join("", Array.ConvertAll(iCodes, Function(i) ChrW(i).ToString()))
    End Function

    ''' <summary>Runs a job and returns the texts of the message boxes it showed, closing each.</summary>
    Protected Function Messages(ByVal Job As Action) As List(Of String)
        Dim Shown As New List(Of String)
        Dim Closer As New Windows.Forms.Timer() With {.Interval = 100}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        Shown.Add(CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box)))
                                        Box.Close()
                                    Next
                                End Sub
        Closer.Start()
        Job()
        Closer.Stop()
        Return Shown
    End Function

    ''' <summary>What reaches the drawer's end of the serial stand-in while the job runs.</summary>
    Protected Function DrawerReceives(ByVal Job As Action, ByVal iExpected As Integer) As String
        Dim sLog As String = Environment.GetEnvironmentVariable("DRAWER_LOG")
        Setting("DRUCKER", "CashDrawComp", Environment.GetEnvironmentVariable("DRAWER_PORT"))
        Dim iStart As Long = If(File.Exists(sLog), New FileInfo(sLog).Length, 0)
        Job()
        Dim Deadline As Date = Now.AddSeconds(5)
        While Now < Deadline AndAlso New FileInfo(sLog).Length < iStart + iExpected
            Thread.Sleep(50)
        End While
        Dim Received As Byte() = File.ReadAllBytes(sLog)
        Return Encoding.GetEncoding(28591).GetString(Received, CInt(iStart), Received.Length - CInt(iStart))
    End Function
End Class
