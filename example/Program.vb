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
        printer.CerrarPuerto()
    End Sub

End Module
