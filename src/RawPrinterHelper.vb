Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' DOC_INFO_1 for StartDocPrinter level 1.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
Public Structure DOCINFO
    Public pDocName As String
    Public pOutputFile As String
    Public pDataType As String
End Structure

''' <summary>
''' Sends raw ESC/POS bytes to a printer through the Windows spooler. Every function returns 0 when
''' it failed.
''' </summary>
Public Class RawPrinterHelper
    Public Declare Ansi Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef hPrinter As Long, ByVal pDefault As Long) As Integer
    Public Declare Ansi Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As Long, ByVal Level As Integer, ByRef pDocInfo As DOCINFO) As Integer
    Public Declare Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Private Declare Function WritePrinterBytes Lib "winspool.drv" Alias "WritePrinter" (ByVal hPrinter As Long, ByVal pBuf As Byte(), ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer

    ''' <summary>
    ''' Writes the document as Windows-1252 bytes, one byte per character and Chr(0) included.
    ''' </summary>
    Public Shared Function WritePrinter(ByVal hPrinter As Long, ByVal pBuf As String, ByVal cdBuf As Integer, ByRef pcWritten As Long) As Integer
        Dim bytes As Byte() = Encoding.GetEncoding(1252).GetBytes(Left(pBuf, cdBuf))
        Dim written As Integer = 0
        WritePrinter = WritePrinterBytes(hPrinter, bytes, bytes.Length, written)
        pcWritten = written
    End Function
End Class
