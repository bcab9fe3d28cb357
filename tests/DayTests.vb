''' <summary>The fiscal day, its reports and non-fiscal documents, and the error paths they rest on.</summary>
Public Class DayTests
    Inherits PrinterTest

    ''' <summary>Opens a receipt of the type given, with one item at 18 % and an optional discount.</summary>
    Private Sub Sell(ByVal tipo As UInt32, ByVal price As UInt32, ByVal discount As UInt32)
        ' Sell leaves the receipt open, so callers pay and close it, or cancel it, themselves. The
        ' rate 180 is in tenths of a percent, so a price of 10000 cents carries 1800 of tax.
        printer.AbrirCF(tipo, 1, "1", "001", "B0100000001", "CLIENTE", "130123456", "")
        printer.ItemCF(0, "ARTICULO", "", "", "", "", "", "", "", "", "", 1, price, 180)
        ' A discount of zero skips the global discount step altogether.
        If discount > 0 Then printer.DesRecGlobal(0, "DESCUENTO", discount)
    End Sub

    ''' <summary>
    ''' Reads the date from the printer's clock, not the system's, because the printer stamps its
    ''' days and reports with its own date.
    ''' </summary>
    Private Function Today() As String
        printer.ObtenerFechaHora()
        Return printer.Fecha
    End Function

    <Fact>
    Public Sub ReporteZClosesTheDay()
        printer.InformacionJornadaFiscal(0)
        Dim number As UInt32 = printer.infJornada_NumZ
        ' ReporteZ reports the number of the day it closes, and the day that follows takes that
        ' number plus one.
        Assert.Equal(0UI, printer.ReporteZ(0))
        Assert.Equal(CStr(number), printer.numZ)
        Assert.Contains("REPORTE Z " & number, Paper())
        printer.InformacionJornadaFiscal(0)
        Assert.Equal(number + 1UI, printer.infJornada_NumZ)
    End Sub

    <Fact>
    Public Sub ReporteXPrintsTheDayAndChangesNothing()
        printer.InformacionJornadaFiscal(0)
        Dim number As UInt32 = printer.infJornada_NumZ
        ' ReporteX prints the same day figures but closes nothing, so the day number stays as it
        ' was.
        Assert.Equal(0UI, printer.ReporteX())
        Assert.Contains("REPORTE X", Paper())
        printer.InformacionJornadaFiscal(0)
        Assert.Equal(number, printer.infJornada_NumZ)
    End Sub

    <Fact>
    Public Sub DayFiguresComeFromTheReceiptsAndStartAgainAfterZ()
        ' The opening Z starts a new day, so the figures asserted below count only the documents
        ' made in this test.
        printer.ReporteZ(0)
        ' 10000 plus 1800 of tax, less the 500 discount, plus the 100 donation, comes to 11400
        ' due, so 20000 in cash covers it with change.
        Sell(0, 10000, 500)
        printer.DonacionesCF(0, "DONACION", 100)
        printer.PagoCF(0, 1, 20000, "", "", "")
        printer.CerrarCF()
        Dim firstNif As String = printer.nif
        Sell(1, 20000, 0)
        printer.PagoCF(0, 1, 23600, "", "", "")
        printer.CerrarCF()
        ' Types 2 and 3 are credit notes, paid here by method 10. Each receipt is added to the
        ' group of its type: 5000 gives 900 of ITBIS and 1000 gives 180.
        Sell(2, 5000, 0)
        printer.PagoCF(0, 10, 5900, "", "", "")
        printer.CerrarCF()
        Sell(3, 1000, 0)
        printer.PagoCF(0, 10, 1180, "", "", "")
        printer.CerrarCF()
        ' The cancelled receipt still uses up a NIF, which is why the final NIF is the first plus
        ' four, but it adds nothing to the sales figures.
        Sell(0, 3000, 0)
        printer.CancelarCF()
        printer.AbrirDNF()
        printer.CerrarDNF()

        Assert.Equal(0UI, printer.InformacionJornadaFiscal(0))
        Assert.Equal(Today(), printer.infJornada_FechaApertura)
        Assert.Equal(4UI, printer.infJornada_CantDocVenta)
        Assert.Equal(1UI, printer.infJornada_CantDocNoVenta)
        Assert.Equal(1UI, printer.infJornada_CantDocCancelado)
        Assert.Equal(firstNif, printer.infJornada_nifInicial)
        Assert.Equal(Format(CInt(firstNif) + 4, "00000000"), printer.infJornada_nifFinal)
        ' The global discount lowers consumer-final sales from 10000 to 9500 but not their ITBIS,
        ' which stays at 1800 from the full price.
        Assert.Equal(9500UI, printer.infJornada_TotalVentasConsumidorFinal)
        Assert.Equal(1800UI, printer.infJornada_TotalITBISVentasConsumidorFinal)
        Assert.Equal(20000UI, printer.infJornada_TotalVentasCreditoFiscal)
        Assert.Equal(3600UI, printer.infJornada_TotalITBISVentasCreditoFiscal)
        Assert.Equal(5000UI, printer.infJornada_TotalVentasNC_ConsumidorFinal)
        Assert.Equal(900UI, printer.infJornada_TotalITBISVentasNC_ConsumidorFinal)
        Assert.Equal(1000UI, printer.infJornada_TotalVentasNC_CreditoFiscal)
        Assert.Equal(180UI, printer.infJornada_TotalITBISVentasNC_CreditoFiscal)
        Assert.Equal(500UI, printer.infJornada_TotalDescuentos)
        Assert.Equal(100UI, printer.infJornada_TotalDonaciones)

        ' The Z closes the day, and the new day starts every count and total from zero.
        Assert.Equal(0UI, printer.ReporteZ(0))
        printer.InformacionJornadaFiscal(0)
        Assert.Equal(0UI, printer.infJornada_CantDocVenta)
        Assert.Equal(0UI, printer.infJornada_CantDocCancelado)
        Assert.Equal(0UI, printer.infJornada_TotalVentasConsumidorFinal)
        Assert.Equal(0UI, printer.infJornada_TotalDonaciones)
    End Sub

    <Fact>
    Public Sub ZClosingsAreReportedByDateAndByNumber()
        printer.ReporteZ(0)
        ' Two closings in a row get consecutive numbers, first and first + 1.
        Dim first As UInt16 = CUShort(printer.numZ)
        printer.ReporteZ(0)
        Assert.Equal(0UI, printer.INFCierreZPorCierreZ(0, first, first + 1US))
        Assert.Equal(0UI, printer.INFCierreZPorFecha(0, Today(), Today()))
        Dim paper As String = Me.Paper()
        ' Each closing is printed once by the number report and once by the date report, so its
        ' line appears twice. The trailing space keeps "CIERRE Z 1 " from matching "CIERRE Z 12".
        Assert.Equal(2, Split(paper, "CIERRE Z " & first & " ").Length - 1)
        Assert.Equal(2, Split(paper, "CIERRE Z " & (first + 1) & " ").Length - 1)
        ' A range that matches no closing still succeeds; the expected paper shows that it adds
        ' only the title line and the end line.
        Assert.Equal(0UI, printer.INFCierreZPorCierreZ(0, first + 100US, first + 200US))
        Assert.Equal(0UI, printer.INFCierreZPorFecha(0, "20000101", "20000131"))
        Assert.Equal(paper & "REPORTE DE CIERRES Z " & (first + 100) & " - " & (first + 200) & vbLf & "FIN DEL REPORTE" & vbLf &
                     "REPORTE DE CIERRES Z 20000101 - 20000131" & vbLf & "FIN DEL REPORTE" & vbLf, Me.Paper())
    End Sub

    <Fact>
    Public Sub TransactionsAreReportedByDateAndByNumber()
        Sell(0, 10000, 0)
        printer.PagoCF(0, 1, 11800, "", "", "")
        printer.CerrarCF()
        printer.InformacionJornadaFiscal(0)
        Dim number As UInt16 = printer.infJornada_NumZ
        Assert.Equal(0UI, printer.INFTransacPorCierreZ(0, number, number))
        Assert.Equal(0UI, printer.INFTransacPorFecha(0, Today(), Today()))
        ' The receipt's line appears twice, once from the report by Z number and once from the
        ' report by date.
        Assert.Equal(2, Split(Paper(), "NIF " & printer.nif & "  " & Today() & "  Z " & number).Length - 1)
    End Sub

    <Fact>
    Public Sub NonFiscalDocumentIsOpenedWrittenAndClosed()
        Assert.Equal(0UI, printer.AbrirDNF())
        Assert.Equal(0UI, printer.LineaDNF("VALE POR 100.00"))
        Assert.Equal(0UI, printer.CerrarDNF())
        Assert.EndsWith("DOCUMENTO NO FISCAL" & vbLf & "VALE POR 100.00" & vbLf, Paper())
        ' 514 is the not-open refusal: the non-fiscal document was closed above, so a further line
        ' has no document to go to.
        Assert.Equal(514UI, printer.LineaDNF("SIN DOCUMENTO"))
    End Sub

    <Fact>
    Public Sub LineaDNFTextoEnriquecidoPrintsStyledLines()
        printer.AbrirDNF()
        Assert.Equal(0UI, printer.LineaDNF_TextoEnriquecido("TITULO", False, True, True, False, False, False, 0, "", "", 0))
        Assert.Equal(0UI, printer.LineaDNF_TextoEnriquecido("7701234", False, False, False, False, False, True, 4, "60", "1", 0))
        printer.CerrarDNF()
        ' The paper shows the control prefix of a styled line as its byte values in brackets:
        ' three values for a style and eight for a barcode.
        Assert.Contains("[27 27 24]TITULO" & vbLf & "[27 27 128 4 60 2 48 48]7701234" & vbLf, Paper())
    End Sub

    <Fact>
    Public Sub CerrarDNF2CutsThePaper()
        printer.AbrirDNF()
        Assert.Equal(0UI, printer.CerrarDNF_2(1))
        Assert.EndsWith("[paper cut]" & vbLf, Paper())
        printer.AbrirDNF()
        Assert.Equal(0UI, printer.CerrarDNF_2(0))
        ' Option 0 closes without a cut, so the cut from the first document is still the only one
        ' on the paper.
        Assert.Equal(1, Split(Paper(), "[paper cut]").Length - 1)
    End Sub

    <Fact>
    Public Sub ReportsAndDocumentsAreRefusedOutOfTurn()
        Sell(0, 1000, 0)
        ' 513 is the document-open refusal: an open receipt blocks both a Z and a new non-fiscal
        ' document.
        Assert.Equal(513UI, printer.ReporteZ(0))
        Assert.Equal(513UI, printer.AbrirDNF())
        ' Cancelling frees the printer for the checks below. A range whose low end is above its
        ' high end is refused with 258, whether it is by number or by date.
        printer.CancelarCF()
        Assert.Equal(258UI, printer.INFCierreZPorCierreZ(0, 5, 3))
        Assert.Equal(258UI, printer.INFCierreZPorFecha(0, "20261231", "20260101"))
    End Sub

End Class
