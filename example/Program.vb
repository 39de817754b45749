Imports EscPosDrucker

''' <summary>
''' Starts one job of the printing module. The first argument names the job, the rest are its
''' values; settings.ini and the header and footer files are read from this program's folder.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Select Case args(0)
            Case "receipt" ' BONNR MODE PRINTERKEY DRAWER
                PrintFromBonNr(args(1), CInt(args(2)), args(3), CInt(args(4)))
            Case "interim" ' TABLE PRINTERKEY
                PrintZR(args(1), args(2))
            Case "order" ' TABLE PRINTERKEY ARTIKELMODE KASSENID
                PrintOrder(args(1), args(2), CInt(args(3)), CInt(args(4)))
            Case "talon" ' TABLE PRINTERKEY ARTIKELMODE
                PrintTalon(args(1), args(2), CInt(args(3)))
            Case "drawer"
                openDraw()
            Case "voucher" ' NR CODE KUNDENTEXT TEXT VON BIS PRICE COPY
                getGSBonPrint(args(1), args(2), args(3), args(4), args(5), args(6), args(7), CInt(args(8)))
        End Select
    End Sub
End Module
