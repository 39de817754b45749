' Builds unopened Jet OLEDB 4.0 connections to two password-protected databases: a main one
' located through the settings file, and a protocol database. Callers must open and dispose each
' returned connection.
Imports System.Data.OleDb
Public Class DBHelper

    Public Shared Function GetConnection() As System.Data.OleDb.OleDbConnection
        ' The stored DBPass value passes through StrCrypt before going into the connection string.
        Dim strPass As String = ModFunctions.StrCrypt(ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "DBPass", ""), 87, False)
        Dim DBPath As String = ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "DBPath", "")
        Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";Jet OLEDB:Database Password=" & strPass
        Dim cnn = New OleDbConnection(connString)
        Return cnn
    End Function
    Public Shared Function GetConnectionProtokoll() As System.Data.OleDb.OleDbConnection
        Dim strPass As String = "<PROTOCOL_DB_PASSWORD>"
        ' This path is fixed under the executable's folder and does not use the settings file.
        Dim DBPath As String = System.Windows.Forms.Application.StartupPath & "\data\protokol.posdb"
        Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";Jet OLEDB:Database Password=" & strPass
        Dim cnn = New OleDbConnection(connString)
        Return cnn
    End Function
End Class
