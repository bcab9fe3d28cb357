''' <summary>
''' Plays the point-of-sale program: gets the class by its ProgId and calls it late bound, as a
''' COM client does.
''' </summary>
Module Program

    Sub Main()
        Dim printer As Object = CreateObject("VmaxCom.VmaxComClass")
        Dim version As String = ""

        If printer.AbrirPuerto(1) <> 0 Then
            Console.WriteLine("No printer on port 1")
            Return
        End If
        printer.GetVersion(version)
        Console.WriteLine("Version: " & version)
        printer.ObtenerEstado()
        Console.WriteLine("Status: printer " & Hex(printer.EstatusImpresora) & ", fiscal " & Hex(printer.EstatusFiscal) &
                          ", result " & Hex(printer.Respuesta) & ", code " & Hex(printer.CodigoRespuesta))
        printer.ObtenerFechaHora()
        Console.WriteLine("Date and time: " & printer.Fecha & " " & printer.Hora)
        printer.ObtenerDatosFiscalizacion()
        Console.WriteLine("Fiscal data: " & printer.razonSocial & ", RNC " & printer.numRNC & ", ITBIS 1 " & printer.ITBIS_1)

        ' A sale: two items, the subtotal, a payment in cash that needs change, and the close.
        ' Amounts are in cents and the tax rate in tenths of a percent.
        printer.AbrirCF(0, 1, "1", "001", "B0200000001", "", "", "")
        printer.ItemCF(0, "CAFE MOLIDO 1 LB", "", "", "", "", "", "", "", "", "", 2, 27500, 180)
        printer.ItemCF(0, "PAN DE AGUA", "", "", "", "", "", "", "", "", "", 6, 1000, 0)
        printer.SubtotalCF()
        Console.WriteLine("Subtotal: " & printer.SubtotalParcial)
        printer.PagoCF(0, 1, 80000, "", "", "")
        If printer.CerrarCF() = 0 Then
            Console.WriteLine("Receipt closed: NIF " & printer.nif & ", total " & printer.montoTotal & ", change " & printer.cambio)
        End If
        printer.CerrarPuerto()
    End Sub

End Module
