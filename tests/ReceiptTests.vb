''' <summary>The fiscal receipt jobs, and the error paths they rest on.</summary>
Public Class ReceiptTests
    Inherits PrinterTest

    ''' <summary>
    ''' Every receipt here opens with the same client and tax-id values, so only the type varies;
    ''' opening while one is already open returns 513.
    ''' </summary>
    Private Function Open(ByVal tipo As UInt32) As UInt32
        Return printer.AbrirCF(tipo, 1, "1", "001", "B0100000001", "CLIENTE DE PRUEBA", "130123456", "")
    End Function

    ''' <summary>
    ''' Amounts are hundredths and the rate is tenths of a percent: a price of 10000 at rate 180
    ''' adds 1800 of ITBIS. The nine extra text fields stay empty.
    ''' </summary>
    Private Function Item(ByVal tipo As UInt32, ByVal description As String, ByVal quantity As UInt32, ByVal price As UInt32, ByVal rate As UInt16) As UInt32
        Return printer.ItemCF(tipo, description, "", "", "", "", "", "", "", "", "", quantity, price, rate)
    End Function

    ''' <summary>
    ''' Method picks the payment column: 1 and 3 are accepted, and 11 is refused with 258.
    ''' </summary>
    Private Function Pay(ByVal method As UInt16, ByVal amount As UInt32) As UInt32
        Return printer.PagoCF(0, method, amount, "", "", "")
    End Function

    <Fact>
    Public Sub AbrirCFOpensFinalConsumerAndFiscalCreditReceipts()
        Assert.Equal(0UI, Open(0))
        printer.InformacionComprobanteFiscal()
        Assert.Equal(0US, printer.infComprobante_TipoDoc)
        ' Estado reads 1 while a receipt is open, so it must be cancelled before another can be
        ' opened.
        Assert.Equal(1UI, printer.infComprobante_Estado)
        Assert.Equal(0UI, printer.CancelarCF())
        Assert.Equal(0UI, Open(1))
        printer.InformacionComprobanteFiscal()
        Assert.Equal(1US, printer.infComprobante_TipoDoc)
        Assert.Contains("FACTURA CON VALOR FISCAL", Paper())
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub AbrirCFCPacksCantidadAndSendsOffLineFrom4()
        Assert.Equal(0UI, printer.AbrirCFC(1, 1, 1, "1", "001", "B0100000001", "CLIENTE", "130123456", ""))
        printer.InformacionComprobanteFiscal()
        Assert.Equal(1US, printer.infComprobante_TipoDoc)
        Assert.DoesNotContain("OFF-LINE", Paper())
        printer.CancelarCF()
        ' With a first argument of 1 the heading has no OFF-LINE mark, and with 6 it gets one;
        ' document type 3 prints the credit-note heading.
        Assert.Equal(0UI, printer.AbrirCFC(6, 3, 1, "1", "001", "B0400000001", "CLIENTE", "130123456", "B0100000001"))
        printer.InformacionComprobanteFiscal()
        Assert.Equal(3US, printer.infComprobante_TipoDoc)
        Assert.Contains("NOTA DE CREDITO CON VALOR FISCAL (OFF-LINE)", Paper())
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub ItemCFAddsTaxedExemptAndDiscountItems()
        Open(0)
        Assert.Equal(0UI, Item(0, "CAMISA", 1, 10000, 180))
        Assert.Equal(0UI, Item(0, "LIBRO", 1, 5000, 0))
        Assert.Equal(0UI, Item(1, "DESCUENTO", 1, 1000, 180))
        printer.InformacionComprobanteFiscal()
        Assert.Equal(1UI, printer.infComprobante_CantItemConITBIS)
        Assert.Equal(1UI, printer.infComprobante_CantItemExentos)
        Assert.Equal(1000UI, printer.infComprobante_MontoDescuentoItem)
        ' The 1620 is 1800 on the shirt less 180 on the 1000 discount item at the same rate; the
        ' exempt book adds no tax.
        Assert.Equal(1620UI, printer.infComprobante_TotalITBIS)
        Assert.Contains("CAMISA", Paper())
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub SubtotalCFGivesAmountDue()
        Open(0)
        Item(0, "CAMISA", 2, 10000, 180)
        Assert.Equal(0UI, printer.SubtotalCF())
        ' The figure includes the tax: 2 x 10000 = 20000, plus 18% of 3600, gives 23600.
        Assert.Equal(23600UI, printer.SubtotalParcial)
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub DesRecGlobalAppliesDiscountAndSurcharge()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Assert.Equal(0UI, printer.DesRecGlobal(0, "DESCUENTO", 1500))
        Assert.Equal(8500UI, printer.SubtotalParcial)
        Assert.Equal(0UI, printer.DesRecGlobal(1, "RECARGO", 200))
        Assert.Equal(8700UI, printer.SubtotalParcial)
        ' After 10000 - 1500 + 200 = 8700, a discount of the whole 8700 and adjustment type 2 are
        ' both refused with 258.
        Assert.Equal(258UI, printer.DesRecGlobal(0, "DESCUENTO", 8700))
        Assert.Equal(258UI, printer.DesRecGlobal(2, "OTRO", 100))
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub PagoCFTakesTwoMethodsAndGivesChange()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Assert.Equal(0UI, Pay(3, 4000))
        Assert.Equal(0UI, printer.cambio)
        ' The 4000 by method 3 leaves 6000 due, so there is no change yet. The 10000 by method 1
        ' brings the total paid to 14000 against 10000 due, which gives 4000 change.
        Assert.Equal(0UI, Pay(1, 10000))
        Assert.Equal(14000UI, printer.pago)
        Assert.Equal(4000UI, printer.cambio)
        Assert.Equal(0UI, printer.InformacionPago())
        ' InformacionPago splits the paid total back by method: the method-1 amount is in
        ' infPago_MontoEfectivo and the method-3 amount in infPago_MontoTC.
        Assert.Equal(10000UI, printer.infPago_MontoEfectivo)
        Assert.Equal(4000UI, printer.infPago_MontoTC)
        Assert.Equal(10000UI, printer.infPago_MontoAPagar)
        Assert.Equal(258UI, Pay(11, 100))
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub DonacionesCFAddsToAmountDue()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Pay(1, 10500)
        Assert.Equal(0UI, printer.DonacionesCF(0, "DONACION", 300))
        ' The donation raises the amount due to 10300 after the payment was taken, so the change
        ' falls from 500 to 200.
        Assert.Equal(200UI, printer.cambio)
        printer.InformacionPago()
        Assert.Equal(300UI, printer.infPago_MontoDonaciones)
        Assert.Equal(10300UI, printer.infPago_MontoAPagar)
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub CommentLinesArePrintedWithStyleAndBarcode()
        Open(0)
        Assert.Equal(0UI, printer.LineaComentario("GRACIAS"))
        Assert.Equal(0UI, printer.LineaComentarioTextoEnriquecido("OFERTA", True, False, False, True, False, False, 0, "", "", 0))
        Assert.Equal(0UI, printer.LineaComentarioTextoEnriquecido("12345678", False, False, False, False, False, True, 2, "50", "2", 1))
        Dim paper As String = Me.Paper()
        ' The paper shows control bytes as bracketed decimal numbers before the text. The plain
        ' line gets none, and the style and barcode arguments each give their own prefix.
        Assert.Contains("GRACIAS" & vbLf, paper)
        Assert.Contains("[27 27 36]OFERTA" & vbLf, paper)
        Assert.Contains("[27 27 128 2 50 3 49 48]12345678" & vbLf, paper)
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub CerrarCFClosesAPaidReceipt()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Pay(1, 12000)
        Assert.Equal(0UI, printer.CerrarCF())
        Assert.Equal(10000UI, printer.montoTotal)
        Assert.Equal(2000UI, printer.cambio)
        Assert.Matches("^\d{8}$", printer.nif)
        ' Closing ends the receipt, so the second close finds none open and returns 514.
        Assert.Equal(514UI, printer.CerrarCF())
    End Sub

    <Fact>
    Public Sub CancelarCFCancelsTheOpenReceipt()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Assert.Equal(0UI, printer.CancelarCF())
        printer.InformacionComprobanteFiscal()
        ' State 3 marks a cancelled receipt, against 1 while open and 2 once closed.
        Assert.Equal(3UI, printer.infComprobante_Estado)
        Assert.Equal(514UI, printer.CancelarCF())
    End Sub

    <Fact>
    Public Sub UltimoCFReadsTheLastClosedReceipt()
        Open(0)
        Item(0, "LIBRO", 1, 10000, 0)
        Pay(1, 10000)
        printer.CerrarCF()
        Dim nif As String = printer.nif
        ' Clearing nif before each read proves both calls refill it from the last closed receipt.
        ' Only UltimoCF prints the copy line.
        printer.nif = ""
        Assert.Equal(0UI, printer.UltimoCF_SinImpresion())
        Assert.Equal(nif, printer.nif)
        Assert.DoesNotContain("COPIA", Paper())
        printer.nif = ""
        Assert.Equal(0UI, printer.UltimoCF())
        Assert.Equal(nif, printer.nif)
        Assert.Equal(10000UI, printer.montoTotal)
        Assert.Contains("COPIA  NIF " & nif, Paper())
    End Sub

    <Fact>
    Public Sub ReceiptCommandsNeedAnOpenReceipt()
        ' Without an open receipt, items, payments and closing all return 514.
        Assert.Equal(514UI, Item(0, "LIBRO", 1, 100, 0))
        Assert.Equal(514UI, Pay(1, 100))
        Assert.Equal(514UI, printer.CerrarCF())
        Open(0)
        Assert.Equal(513UI, Open(0))
        Item(0, "LIBRO", 1, 10000, 0)
        Pay(1, 9999)
        ' Paying 9999 against 10000 due is short by one, so closing returns 515.
        Assert.Equal(515UI, printer.CerrarCF())
        printer.CancelarCF()
    End Sub

    <Fact>
    Public Sub WholeReceiptAmountsMatchFiguresWorkedByHand()
        Open(0)
        Item(0, "CAMISA", 2, 45055, 180)      ' 901.10, ITBIS 162.198 rounded to 162.20
        Item(0, "LIBRO", 1, 30000, 0)         ' 300.00 exempt
        Item(1, "DESCUENTO", 1, 5000, 180)    ' -50.00, ITBIS -9.00
        printer.DesRecGlobal(0, "DESCUENTO", 2000)
        printer.DesRecGlobal(1, "RECARGO", 500)
        printer.DonacionesCF(0, "DONACION", 100)
        Pay(1, 100000)
        Pay(3, 30000)
        Assert.Equal(0UI, printer.CerrarCF())
        ' Net 113610 is gross 120110 (90110 + 30000) less the 5000 item discount and 2000 global
        ' discount, plus the 500 surcharge. ITBIS 15320 is 16220 less 900, so the global
        ' adjustments leave the tax alone. The total is 113610 + 15320 + 100 = 129030, and paying
        ' 130000 leaves 970 change.
        Assert.Equal(129030UI, printer.montoTotal)
        Assert.Equal(970UI, printer.cambio)
        Assert.Equal(0UI, printer.InformacionComprobanteFiscal())
        Assert.Equal(120110UI, printer.infComprobante_TotalBruto)
        Assert.Equal(113610UI, printer.infComprobante_TotalNeto)
        Assert.Equal(15320UI, printer.infComprobante_TotalITBIS)
        Assert.Equal(130000UI, printer.infComprobante_TotalPagado)
        Assert.Equal(970UI, printer.infComprobante_Cambio)
        Assert.Equal(2UI, printer.infComprobante_Estado)
    End Sub

End Class
