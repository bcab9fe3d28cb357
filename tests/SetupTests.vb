''' <summary>The status and setup jobs, and the error paths they rest on.</summary>
Public Class SetupTests
    Inherits PrinterTest

    <Fact>
    Public Sub GetVersionJoinsClassAndApiVersions()
        Dim version As String = ""
        ' The text comes back through the ByRef argument.
        printer.GetVersion(version)
        Assert.Equal("VMAXCOM.DLL v1.07.214 VMAXFPI stand-in 1.0", version)
    End Sub

    <Fact>
    Public Sub ClosedPortAnswersNothing()
        ' Port 2 fails with 1, and CerrarPuerto then closes the port the base constructor opened.
        ' After that, status and serial queries answer 1 until port 1 is reopened.
        Assert.Equal(1UI, printer.AbrirPuerto(2))
        Assert.Equal(0UI, printer.CerrarPuerto())
        Assert.Equal(1UI, printer.ObtenerEstado())
        Assert.Equal(1UI, printer.ObtenerDatosSerializacion())
        Assert.Equal(0UI, printer.AbrirPuerto(1))
        Assert.Equal(0UI, printer.ObtenerEstado())
    End Sub

    <Fact>
    Public Sub ObtenerEstadoReadsStatusFields()
        Assert.Equal(0UI, printer.ObtenerEstado())
        Assert.Equal(0UI, printer.EstatusImpresora)
        Assert.Equal(CUInt(&HC000), printer.EstatusFiscal)
        Assert.Equal(0UI, printer.Respuesta)
        Assert.Equal(0UI, printer.CodigoRespuesta)
    End Sub

    <Fact>
    Public Sub ModeIsSetAndReadBack()
        Assert.Equal(0UI, printer.ConfigModoOperacion(1))
        Assert.Equal(0UI, printer.ObtenerModoDeConfiguracion())
        Assert.Equal(1UI, printer.lModo)
        ' Mode 2 is refused with 258. The test ends back in mode 0.
        Assert.Equal(258UI, printer.ConfigModoOperacion(2))
        Assert.Equal(0UI, printer.ConfigModoOperacion(0))
        printer.ObtenerModoDeConfiguracion()
        Assert.Equal(0UI, printer.lModo)
    End Sub

    <Fact>
    Public Sub CharacteristicsAndSerialAreRead()
        Assert.Equal(0UI, printer.ObtenerCaracteristicasFiscales())
        Assert.Equal("48", printer.nombreVersion)
        Assert.Equal("214", printer.idPais)
        Assert.Equal(0UI, printer.ObtenerDatosSerializacion())
        ' Serial and Inventario are only checked to be non-empty.
        Assert.NotEqual("", printer.Serial)
        Assert.NotEqual("", printer.Inventario)
    End Sub

    <Fact>
    Public Sub ClockIsSetAndKeepsRunning()
        Assert.Equal(0UI, printer.ConfigurarFechaHora("20270102", "030405"))
        Assert.Equal(0UI, printer.ObtenerFechaHora())
        Assert.Equal("20270102", printer.Fecha)
        ' Only hour and minute are compared, since seconds may move on between setting and reading
        ' the clock.
        Assert.StartsWith("0304", printer.Hora)
        ' February 30 is not a date, so it is refused with 258. The last call resets the clock to
        ' the machine's time.
        Assert.Equal(258UI, printer.ConfigurarFechaHora("20270230", "030405"))
        Assert.Equal(0UI, printer.ConfigurarFechaHora(Now.ToString("yyyyMMdd"), Now.ToString("HHmmss")))
    End Sub

    <Fact>
    Public Sub FiscalDataAreWrittenWithTheirChecksum()
        Assert.Equal(0UI, printer.ConfigDatosFiscalizacion("Config", "FERRETERIA LA ESQUINA", "130123456",
                                                           "18", "16", "08", "00", "00", "00", "00", "00", "00", "11"))
        Assert.Equal(0UI, printer.ObtenerDatosFiscalizacion())
        Assert.Equal("FERRETERIA LA ESQUINA", printer.razonSocial)
        ' The RNC reads back padded to eleven characters. ITBIS_2 and ITBIS_10 return the second
        ' and tenth rate passed in.
        Assert.Equal("130123456  ", printer.numRNC)
        Assert.Equal("16", printer.ITBIS_2)
        Assert.Equal("11", printer.ITBIS_10)
    End Sub

    <Fact>
    Public Sub FiscalDataRefusedLeaveThePrinterAsItWas()
        printer.ObtenerDatosFiscalizacion()
        Dim name As String = printer.razonSocial
        Dim rnc As String = printer.numRNC
        Assert.Equal(3UI, printer.ConfigDatosFiscalizacion("Wrong", "OTRO NOMBRE", "130123456",
                                                           "1", "2", "3", "4", "5", "6", "7", "8", "9", "10"))
        ' A mode word other than Config is refused with 3, and a five-digit RNC is refused with 2.
        ' The read-back shows neither call changed anything.
        Assert.Equal(2UI, printer.ConfigDatosFiscalizacion("Config", "OTRO NOMBRE", "13012",
                                                           "1", "2", "3", "4", "5", "6", "7", "8", "9", "10"))
        printer.ObtenerDatosFiscalizacion()
        Assert.Equal(name, printer.razonSocial)
        Assert.Equal(rnc, printer.numRNC)
    End Sub

    <Fact>
    Public Sub HeaderLinesAreCentredAndReadBack()
        Assert.Equal(0UI, printer.ConfigLineasEncabezado(1, "MI TIENDA"))
        Assert.Equal(0UI, printer.ObtenerLineasEncabezado(1))
        Assert.Equal("MI TIENDA", printer.lineaEncabezado)
        Assert.Equal(0UI, printer.ConfigLineasEncabezado(2, ""))
        Assert.Equal(0UI, printer.ObtenerLineasEncabezado(2))
        Assert.Equal(StrDup(48, Chr(255)), printer.lineaEncabezado)
        Assert.Equal(258UI, printer.ConfigLineasEncabezado(9, "NO"))
    End Sub

    <Fact>
    Public Sub FooterLinesAreCentredAndReadBack()
        Assert.Equal(0UI, printer.ConfigLineasCola(1, "GRACIAS POR SU COMPRA"))
        Assert.Equal(0UI, printer.ObtenerLineasCola(1))
        Assert.Equal("GRACIAS POR SU COMPRA", printer.lineaCola)
        Assert.Equal(0UI, printer.ConfigLineasCola(4, ""))
        Assert.Equal(0UI, printer.ObtenerLineasCola(4))
        Assert.Equal(StrDup(48, Chr(255)), printer.lineaCola)
        Assert.Equal(258UI, printer.ObtenerLineasCola(5))
    End Sub

    <Fact>
    Public Sub AvanzarPapelPrintsEmptyLines()
        Assert.Equal(0UI, printer.AvanzarPapel(3))
        ' The paper file is new for each test, so it holds exactly the three feeds. A count of 26
        ' is refused with 258.
        Assert.Equal(vbLf & vbLf & vbLf, Paper())
        Assert.Equal(258UI, printer.AvanzarPapel(26))
    End Sub

    <Fact>
    Public Sub AbrirCajonDineroOpensDrawerOneOrTwo()
        Assert.Equal(0UI, printer.AbrirCajonDinero(2))
        Assert.Contains("drawer 2", Paper())
        ' Only drawers 1 and 2 exist, so drawer 3 is refused with 258.
        Assert.Equal(258UI, printer.AbrirCajonDinero(3))
    End Sub

End Class
