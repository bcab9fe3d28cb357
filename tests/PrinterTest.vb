''' <summary>
''' Base of the tests: the class as a point-of-sale program gets it, by its ProgId, with port 1 open and the printer's paper going to a file of the test's own.
''' </summary>
Public MustInherit Class PrinterTest
    Implements IDisposable

    Protected ReadOnly printer As VmaxComClass = CreateObject("VmaxCom.VmaxComClass")
    Private ReadOnly paperFile As String = IO.Path.GetTempFileName()

    Protected Sub New()
        Environment.SetEnvironmentVariable("VMAXFPI_PAPER", paperFile)
        Assert.Equal(0UI, printer.AbrirPuerto(1))
    End Sub

    ''' <summary>What the printer has printed since the test began.</summary>
    Protected Function Paper() As String
        Return IO.File.ReadAllText(paperFile)
    End Function

    ''' <summary>Leaves no document open, even when a test failed half way.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        printer.CancelarCF()
        printer.CerrarDNF()
        printer.CerrarPuerto()
        Environment.SetEnvironmentVariable("VMAXFPI_PAPER", Nothing)
        IO.File.Delete(paperFile)
    End Sub

End Class
