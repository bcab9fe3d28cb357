''' <summary>
''' Drives a fiscal printer through the vmaxfpi.dll message API and hands the results to COM clients
''' as public fields. Every public command runs the same sequence. PurgeMessage clears the outgoing
''' message, and AddMessageField appends a two-character command code, a two-character parameter
''' field and any data fields in order. SendSerialMessage transmits, a loop polls
''' GetCommunicationState until it leaves IDLE, and GetLastCommError decides whether the reply is
''' read. Answer field 3 carries a status word, field 4 carries a detail code that is used when that
''' status is nonzero, and fields from 5 up carry the data copied into the public fields.
''' AbrirPuerto opens the serial link at 9600 baud and CerrarPuerto closes it; the commands
''' themselves never open the port.
''' </summary>
<ComClass(VmaxComClass.ClassId, VmaxComClass.InterfaceId, VmaxComClass.EventsId)>
Public Class VmaxComClass

#Region "COM GUIDs"
    ''' <summary>
    ''' The three GUIDs give the COM class, its default interface and its event interface fixed
    ''' identities, and the ComClass attribute reads them. Editing any of them gives the component a
    ''' new COM identity that existing registrations and early-bound clients will not match.
    ''' </summary>
    Public Const ClassId As String = "3ad43223-f098-4efa-9a54-43b32faf7af3"
    Public Const InterfaceId As String = "424d61ea-62de-4e83-b436-b5dac05648c8"
    Public Const EventsId As String = "c3ad4646-eb5e-44f2-8e6e-13ebfe7cd22b"
#End Region

    ''' <summary>
    ''' SubtotalCF and DesRecGlobal overwrite this from answer field 5. It is set to 0 when that
    ''' field is empty or does not convert, so a 0 here cannot be told apart from a failed parse.
    ''' </summary>
    Public SubtotalParcial As UInt32
    ''' <summary>
    ''' EstatusImpresora, EstatusFiscal, Respuesta and CodigoRespuesta are written only by
    ''' ObtenerEstado, from answer fields 1 to 4. Each is a 16-bit value built from the field's
    ''' first two characters, and a call whose link fails leaves all four unchanged.
    ''' </summary>
    Public EstatusImpresora As UInt32
    Public EstatusFiscal As UInt32
    Public Respuesta As UInt32
    Public CodigoRespuesta As UInt32
    ''' <summary>
    ''' Fecha and Hora hold the raw text of answer fields 5 and 6 from ObtenerFechaHora. When a
    ''' field comes back empty, the numeric 0 assigned there is converted to the string "0".
    ''' </summary>
    Public Fecha As String
    Public Hora As String
    ''' <summary>
    ''' Serial and Inventario come from ObtenerDatosSerializacion. Inventario is also part of the
    ''' checksum input in ConfigDatosFiscalizacion, which calls that read first so the value is
    ''' current.
    ''' </summary>
    Public Serial As String
    Public Inventario As String
    ''' <summary>
    ''' Text of answer field 5 after a successful ReporteZ, or "0" when the field is empty; it is
    ''' never parsed as a number.
    ''' </summary>
    Public numZ As String
    ''' <summary>
    ''' Paid amount from field 5 of the PagoCF reply; it is 0 when the field is empty or does not
    ''' convert to UInt32.
    ''' </summary>
    Public pago As UInt32
    ''' <summary>
    ''' Five commands write this field: PagoCF reads it from field 6, CerrarCF, UltimoCF and
    ''' UltimoCF_SinImpresion from field 7, and DonacionesCF from field 5. It therefore reflects
    ''' whichever of them last reached its success branch.
    ''' </summary>
    Public cambio As UInt32
    ''' <summary>
    ''' nif and montoTotal are filled from fields 5 and 6 by CerrarCF, UltimoCF and
    ''' UltimoCF_SinImpresion. An empty nif becomes "0" in the first two methods and "" in the last.
    ''' </summary>
    Public nif As String
    Public montoTotal As UInt32
    ''' <summary>
    ''' Mode decoded by ObtenerModoDeConfiguracion. It is the first status character minus 0xC0 when
    ''' that character is at least 0xC0, 999 when it is lower, and 998 when the status field is
    ''' empty.
    ''' </summary>
    Public lModo As UInt32
    ''' <summary>
    ''' Text of characteristics field 5. ConfigLineasEncabezado and ConfigLineasCola convert it with
    ''' CInt and use it as the printable line width, so any non-empty value here must be numeric for
    ''' those two methods to run.
    ''' </summary>
    Public nombreVersion As String
    Public idPais As String
    ''' <summary>
    ''' versionFWHigh and versionFWLow, like infoMF, infoSD and infoMT below, are parsed with CLng
    ''' and stored in UInt32. A non-numeric or negative value throws inside the surrounding Try and
    ''' is stored as 0.
    ''' </summary>
    Public versionFWHigh As UInt32
    Public versionFWLow As UInt32
    ''' <summary>
    ''' Characteristics fields 10 and 11 are stored here as text at their reported length, or ""
    ''' when empty.
    ''' </summary>
    Public idMecanismoImpresion As String
    Public nombreMecanismoImpresion As String
    Public infoMF As UInt32
    Public infoSD As UInt32
    Public infoMT As UInt32
    ''' <summary>
    ''' razonSocial, numRNC and ITBIS_1 to ITBIS_10 are written together by
    ''' ObtenerDatosFiscalizacion from fields 5, 6 and 11 to 20. ConfigDatosFiscalizacion inspects
    ''' numRNC after refreshing it.
    ''' </summary>
    Public razonSocial As String
    Public numRNC As String
    ''' <summary>
    ''' Each rate is kept as the text the printer sent, not converted; an empty field stores "0".
    ''' </summary>
    Public ITBIS_1 As String
    Public ITBIS_2 As String
    Public ITBIS_3 As String
    Public ITBIS_4 As String
    Public ITBIS_5 As String
    Public ITBIS_6 As String
    Public ITBIS_7 As String
    Public ITBIS_8 As String
    Public ITBIS_9 As String
    Public ITBIS_10 As String
    ''' <summary>
    ''' lineaEncabezado and lineaCola hold only the last line requested by ObtenerLineasEncabezado
    ''' or ObtenerLineasCola, with leading and trailing spaces removed. Asking for another line
    ''' number overwrites them.
    ''' </summary>
    Public lineaEncabezado As String
    Public lineaCola As String
    ''' <summary>
    ''' The infJornada_ fields are filled together by InformacionJornadaFiscal. Dates, times and RNC
    ''' bounds are stored as text and counts and totals go through CLng, with "0" or 0 for empty or
    ''' unparsable fields.
    ''' </summary>
    Public infJornada_FechaApertura As String
    Public infJornada_HoraApertura As String
    Public infJornada_NumZ As UInt32
    Public infJornada_CantDocVenta As UInt32
    Public infJornada_CantDocNoVenta As UInt32
    Public infJornada_CantDocCancelado As UInt32
    Public infJornada_nifInicial As String
    Public infJornada_nifFinal As String
    Public infJornada_TotalVentasConsumidorFinal As UInt32
    Public infJornada_TotalITBISVentasConsumidorFinal As UInt32
    Public infJornada_TotalVentasCreditoFiscal As UInt32
    Public infJornada_TotalITBISVentasCreditoFiscal As UInt32
    Public infJornada_TotalVentasNC_ConsumidorFinal As UInt32
    Public infJornada_TotalITBISVentasNC_ConsumidorFinal As UInt32
    Public infJornada_TotalVentasNC_CreditoFiscal As UInt32
    Public infJornada_TotalITBISVentasNC_CreditoFiscal As UInt32
    Public infJornada_TotalDescuentos As UInt32
    Public infJornada_TotalDonaciones As UInt32
    ''' <summary>
    ''' The infComprobante_ fields are filled together by InformacionComprobanteFiscal from answer
    ''' fields 5 to 25 of the current document, each with its own fresh buffer.
    ''' </summary>
    Public infComprobante_nif As String
    ''' <summary>
    ''' TipoDoc is UInt16, so a value above 65535 or below 0 overflows inside its Try and is stored
    ''' as 0.
    ''' </summary>
    Public infComprobante_TipoDoc As UInt16
    Public infComprobante_TotalBruto As UInt32
    Public infComprobante_TotalNeto As UInt32
    Public infComprobante_TotalITBIS As UInt32
    Public infComprobante_CantItemConITBIS As UInt32
    Public infComprobante_CantItemExentos As UInt32
    Public infComprobante_CantDescRec As UInt32
    Public infComprobante_CantTasasImpuesto As UInt32
    Public infComprobante_CantPagos As UInt32
    Public infComprobante_CantDonaciones As UInt32
    Public infComprobante_Estado As UInt32
    ''' <summary>
    ''' Operation mode is kept as text. The Catch branch stores the string "0" and the empty case
    ''' stores "".
    ''' </summary>
    Public infComprobante_ModoOperacion As String
    Public infComprobante_CantDecimales As UInt32
    Public infComprobante_TotalPagado As UInt32
    Public infComprobante_Cambio As UInt32
    Public infComprobante_MontoLey As UInt32
    Public infComprobante_MontoDescuentoItem As UInt32
    Public infComprobante_MontoDescuentoGlobal As UInt32
    Public infComprobante_MontoRecargoItem As UInt32
    Public infComprobante_MontoRecargoGlobal As UInt32
    ''' <summary>
    ''' The infPago_ fields are filled together by InformacionPago, which reads fields 5 to 8 and
    ''' then only the even-numbered fields from 10 to 28.
    ''' </summary>
    Public infPago_TotalPago As UInt32
    Public infPago_MontoDonaciones As UInt32
    Public infPago_MontoAPagar As UInt32
    Public infPago_MontoCambio As UInt32
    Public infPago_MontoEfectivo As UInt32
    Public infPago_MontoCheque As UInt32
    Public infPago_MontoTD As UInt32
    Public infPago_MontoTC As UInt32
    Public infPago_MontoCupon As UInt32
    Public infPago_MontoOtros_1 As UInt32
    Public infPago_MontoOtros_2 As UInt32
    Public infPago_MontoOtros_3 As UInt32
    Public infPago_MontoTP As UInt32
    Public infPago_MontoNC As UInt32

    ''' <summary>
    ''' The three class constants form the prefix GetVersion returns, "VMAXCOM.DLL v1.07.214",
    ''' before the library's own version text.
    ''' </summary>
    Private Const CLASS_VERSION_H As String = "1"
    Private Const CLASS_VERSION_L As String = "07"
    Private Const CLASS_NAME As String = "VMAXCOM.DLL"
    Private Const CLASS_COUNTRY_CODE As String = "214"
    ''' <summary>
    ''' SUCCESS (0) is compared both with the link result from GetLastCommError and with the printer
    ''' status decoded from answer field 3, so one value means success at both levels.
    ''' </summary>
    Private Const SUCCESS As UInt32 = 0
    ''' <summary>
    ''' Poll loops spin while GetCommunicationState returns this value. ConfigDatosFiscalizacion
    ''' also returns it to report a rejected RNC length, so a 2 from that method is a validation
    ''' result, not a link state.
    ''' </summary>
    Private Const IDLE As UInt32 = 2
    ''' <summary>
    ''' Returned by ConfigDatosFiscalizacion, before any configuration message is sent, when parm is
    ''' not one of its two accepted values or when the stored-RNC test refuses the update.
    ''' </summary>
    Private Const PRO_RESP_COMM As UInt32 = 3
    ''' <summary>
    ''' Each rich-text prefix opens with two of these escape bytes before its style or barcode
    ''' bytes.
    ''' </summary>
    Private Const ESC As UInt32 = &H1B
    Private Const COMMAND_ANSWER As UInt32 = 4

    ' Importación de la librería de comunicación
#If Not VMAXFPI_STUB Then
    ''' <summary>
    ''' These bindings to vmaxfpi.dll are compiled only when VMAXFPI_STUB is not defined. None of
    ''' the calls takes a message handle: fields are appended to, sent from and read back from the
    ''' library's current message. That is why every command starts with PurgeMessage and reads its
    ''' reply before the next command is built.
    ''' </summary>
    Private Declare Sub GetApiVersion Lib "vmaxfpi.dll" (ByRef szVersion As String)
    ''' <summary>
    ''' Opens a port by number at the given baud rate; AbrirPuerto always passes 9600.
    ''' </summary>
    Private Declare Function OpenSerialPort Lib "vmaxfpi.dll" (ByVal iSerialPort As UInt16, ByVal lBaudRate As UInt32) As UInt32
    Private Declare Function CloseSerialPort Lib "vmaxfpi.dll" () As UInt32
    ''' <summary>
    ''' Appends one field. The position a value ends up in is fixed by call order, so inserting or
    ''' dropping a call shifts every later field the printer reads.
    ''' </summary>
    Private Declare Function AddMessageField Lib "vmaxfpi.dll" (ByRef szField As String, ByVal lFieldLength As UInt32) As UInt32
    ''' <summary>
    ''' Discards fields left from an earlier command so they do not precede the new command code.
    ''' </summary>
    Private Declare Sub PurgeMessage Lib "vmaxfpi.dll" ()
    Private Declare Function GetCommunicationState Lib "vmaxfpi.dll" () As UInt32
    Private Declare Function GetLastCommError Lib "vmaxfpi.dll" () As UInt32
    Private Declare Function SendSerialMessage Lib "vmaxfpi.dll" () As UInt32
    ''' <summary>
    ''' Copies answer field number lAnswerField into szField and reports its length in lFieldLength.
    ''' Callers keep only the first lFieldLength characters of their pre-filled buffer.
    ''' </summary>
    Private Declare Function GetMessageField Lib "vmaxfpi.dll" (ByRef szField As String, ByRef lFieldLength As UInt32, ByVal lAnswerField As UInt32) As UInt32
    ''' <summary>
    ''' Returns a 16-bit checksum of szField's first lFieldLength characters, using the parm string
    ''' as a key. ConfigDatosFiscalizacion and Fletcher16_Comand are the callers.
    ''' </summary>
    Private Declare Function Fletcher16 Lib "vmaxfpi.dll" (ByRef szField As String, ByVal lFieldLength As UInt32, ByRef parm As String) As UInt16
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
#End If

    ''' <summary>
    ''' Combines this class's name and version with the library's version text. If the library
    ''' writes "3.2" followed by spaces, sVersion becomes "VMAXCOM.DLL v1.07.214 3.2".
    ''' </summary>
    Public Sub GetVersion(ByRef sVersion As String)

        Dim lApiVersion As String

        ' The 100-space buffer gives GetApiVersion room to write into. The unused tail stays as
        ' spaces, and RTrim removes it.
        lApiVersion = Space(100)
        GetApiVersion(lApiVersion)

        lApiVersion = RTrim(lApiVersion)

        sVersion = CLASS_NAME & " v" & CLASS_VERSION_H & "." & CLASS_VERSION_L & "." & _
                   CLASS_COUNTRY_CODE & " " & lApiVersion

    End Sub


    ''' <summary>
    ''' Sends command 0/1 and fills the four status fields from answer fields 1 to 4. The return
    ''' value is the link result only: SUCCESS means the reply arrived, whatever the statuses say. A
    ''' nonzero GetLastCommError code is returned with the fields left untouched.
    ''' </summary>
    Public Function ObtenerEstado() As UInt32
        Dim mypByte() As Byte

        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' The first field is the two-character command code (group 0, subcommand 1). The second
        ' field of two zero characters carries no parameter.
        sMessage1 = Chr(0) & Chr(&H1)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        ' This loop, repeated in every command, spins with no pause and no timeout. It returns
        ' only when the state stops being 2, and the send result it overwrites is not examined;
        ' GetLastCommError decides next.
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            ' Unlike the other commands, this one does not branch on field 3. All four fields are
            ' read and stored, and a field reported as empty stores 0.
            lRetVal = GetMessageField(sMessage, lMessageLength, 1)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    ' The first character supplies the high byte and the second the low byte, so
                    ' characters 0x02 and 0x10 give 0x0210, which is 528.
                    EstatusImpresora = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    EstatusImpresora = 0
                End Try
            Else
                EstatusImpresora = 0
            End If

            ' Field 2 gives the fiscal status with the same two-character rule and the same 0
            ' default.
            lRetVal = GetMessageField(sMessage, lMessageLength, 2)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    EstatusFiscal = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    EstatusFiscal = 0
                End Try
            Else
                EstatusFiscal = 0
            End If

            ' Fields 3 and 4 are the command response and its code, the same pair other commands
            ' use as status and detail.
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    Respuesta = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    Respuesta = 0
                End Try
            Else
                Respuesta = 0
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 4)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    CodigoRespuesta = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    CodigoRespuesta = 0
                End Try
            Else
                CodigoRespuesta = 0
            End If

            ' lRetVal last held a GetMessageField result, so it is reset to report a successful
            ' exchange.
            lRetVal = SUCCESS
        End If
        ObtenerEstado = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 2/0x0A and copies fields 5 to 8 and 10 to 14 into the characteristic fields;
    ''' field 9 is not read. Returns SUCCESS or the link error, and does not examine the printer
    ''' status in field 3. ConfigLineasEncabezado and ConfigLineasCola call it to learn the line
    ''' width.
    ''' </summary>
    Public Function ObtenerCaracteristicasFiscales() As UInt32
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 2, subcommand 0x0A; the second field of zeros carries no parameter.
        sMessage1 = Chr(2) + Chr(&HA)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        ' Same unbounded poll as every command: it spins until the state leaves IDLE.
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            ' The same 200-character buffer is reused for every field below without being reset.
            ' Mid keeps only the first lMessageLength characters, so leftovers from a longer
            ' earlier value are ignored.
            lRetVal = GetMessageField(sMessage, lMessageLength, 5)
            If lMessageLength > 0 Then
                nombreVersion = Mid(sMessage, 1, lMessageLength)
            Else
                nombreVersion = ""
            End If

            ' Field 6 goes to idPais as text; an empty field gives "".
            lRetVal = GetMessageField(sMessage, lMessageLength, 6)
            If lMessageLength > 0 Then
                idPais = Mid(sMessage, 1, lMessageLength)
            Else
                idPais = ""
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 7)
            If lMessageLength > 0 Then
                Try
                    ' CLng parses the digits and the assignment narrows to UInt32. "12" gives 12,
                    ' while "abc" or "-1" throws inside the Try and stores 0.
                    versionFWHigh = CLng(Mid(sMessage, 1, lMessageLength))
                Catch ex As Exception
                    versionFWHigh = 0
                End Try
            Else
                versionFWHigh = 0
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 8)
            If lMessageLength > 0 Then
                Try
                    versionFWLow = CLng(Mid(sMessage, 1, lMessageLength))
                Catch ex As Exception
                    versionFWLow = 0
                End Try
            Else
                versionFWLow = 0
            End If

            ' Field 9 is skipped here; fields 10 and 11 are stored as text.
            lRetVal = GetMessageField(sMessage, lMessageLength, 10)
            If lMessageLength > 0 Then
                idMecanismoImpresion = Mid(sMessage, 1, lMessageLength)
            Else
                idMecanismoImpresion = ""
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 11)
            If lMessageLength > 0 Then
                nombreMecanismoImpresion = Mid(sMessage, 1, lMessageLength)
            Else
                nombreMecanismoImpresion = ""
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 12)
            If lMessageLength > 0 Then
                Try
                    ' infoMF, infoSD and infoMT come from fields 12, 13 and 14 with the same
                    ' parse-or-zero rule.
                    infoMF = CLng(Mid(sMessage, 1, lMessageLength))
                Catch ex As Exception
                    infoMF = 0
                End Try
            Else
                infoMF = 0
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 13)
            If lMessageLength > 0 Then
                Try
                    infoSD = CLng(Mid(sMessage, 1, lMessageLength))
                Catch ex As Exception
                    infoSD = 0
                End Try
            Else
                infoSD = 0
            End If

            lRetVal = GetMessageField(sMessage, lMessageLength, 14)
            If lMessageLength > 0 Then
                Try
                    infoMT = CLng(Mid(sMessage, 1, lMessageLength))
                Catch ex As Exception
                    infoMT = 0
                End Try
            Else
                infoMT = 0
            End If

            lRetVal = SUCCESS
        End If
        ObtenerCaracteristicasFiscales = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 4/2 and, on a zero status, stores fields 5 and 6 in Serial and Inventario. It
    ''' returns one of the following: SUCCESS; the detail code from field 4; the status itself when
    ''' field 4 is empty; 99999 when the status is empty or unreadable; or the link error.
    ''' ConfigDatosFiscalizacion depends on it for Inventario.
    ''' </summary>
    Public Function ObtenerDatosSerializacion() As UInt32
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 4, subcommand 2.
        sMessage1 = Chr(4) + Chr(2)
        ' The second field is two zero characters, as in the other parameterless commands.
        sMessage = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage, 2) 'parcialidad en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(200)
            ' Field 3 holds the printer's status for this command.
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    ' This status read joins bytes 0 and 2 of the UTF-16 array, the low bytes of
                    ' the first and second characters: 0x01 0x02 gives 258. Zero means SUCCESS.
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    ' 99999 is the shared sentinel for a status field that is empty or unreadable;
                    ' it is not a printer code.
                    lRetVal = 99999
                End Try
            Else
                lRetVal = 99999
            End If
            ' A nonzero status, including the 99999 sentinel, is replaced by the detail code from
            ' field 4. If field 4 is empty, the status value stays as the result.
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    Try
                        lRetVal = mypByte(0) * 256 + mypByte(2)
                    Catch ex As Exception
                        lRetVal = 99999
                    End Try
                End If
            Else
                sMessage = Space(200)
                ' Serial comes from field 5 and Inventario from field 6, each kept to its reported
                ' length.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Serial = Mid(sMessage, 1, lMessageLength)
                Else
                    Serial = ""
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Inventario = Mid(sMessage, 1, lMessageLength)
                Else
                    Inventario = ""
                End If
                ' Reset because lRetVal last held the GetMessageField result for field 6.
                lRetVal = SUCCESS
            End If
        End If
        ObtenerDatosSerializacion = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 5/1 with the date and time strings as the third and fourth fields. No format
    ''' check is made here, so the printer's status decides acceptance. Returns SUCCESS, field 4's
    ''' detail code, 99999 for an empty status, or the link error.
    ''' </summary>
    Public Function ConfigurarFechaHora(ByVal sFecha As String, ByVal sHora As String) As UInt32
        'sFecha (8 bytes aaaammdd)
        'sHora (6 bytes hhnnss)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(5) & Chr(1)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' Date then time, in that order, each sent at the length of the string passed.
        lRetVal = AddMessageField(sFecha, Len(sFecha)) ' aaaammdd
        lRetVal = AddMessageField(sHora, Len(sHora)) ' hhnnss

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            ' The status is read from field 3 into a 150-space buffer.
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                Try
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                Catch ex As Exception
                    lRetVal = 99999
                End Try
            Else
                lRetVal = 99999
            End If
            ' On a nonzero status the detail code from field 4 becomes the result. On zero nothing
            ' more is read, because this command only sets values.
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        ConfigurarFechaHora = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 5/2 and, on a zero status, stores fields 5 and 6 in Fecha and Hora as text. On
    ''' any failure those fields keep their previous values.
    ''' </summary>
    Public Function ObtenerFechaHora() As UInt32
        'sFecha (8 bytes aaaammdd)
        'sHora (6 bytes hhnnss)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(5) & Chr(2)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(200)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                ' 99999 is nonzero, so the branch below still consults field 4 and replaces the
                ' sentinel when that field has content.
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                ' Fecha comes from field 5 and Hora from field 6, stored as text without
                ' conversion.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Fecha = Mid(sMessage, 1, lMessageLength)
                Else
                    Fecha = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Hora = Mid(sMessage, 1, lMessageLength)
                Else
                    Hora = 0
                End If
                lRetVal = SUCCESS
            End If
        End If
        ObtenerFechaHora = lRetVal
    End Function

    ''' <summary>
    ''' Writes the company name, RNC and ten tax-rate fields with command 5/3. It checks parm,
    ''' refreshes the fiscal data and tests the stored RNC, refreshes Serial and Inventario,
    ''' normalizes the RNC, and then builds the message with a five-digit checksum. Returns 3 when
    ''' parm or the RNC test rejects the call, 2 for an RNC of the wrong length, and the
    ''' serialization code if that read fails. Otherwise it returns only the link result of the
    ''' send.
    ''' </summary>
    Public Function ConfigDatosFiscalizacion(ByVal parm As String, ByVal sRazonSocial As String, ByVal sNumRNC As String,
                                                 ByVal sITBIS_1 As String, ByVal sITBIS_2 As String, ByVal sITBIS_3 As String,
                                                 ByVal sITBIS_4 As String, ByVal sITBIS_5 As String, ByVal sITBIS_6 As String, ByVal sITBIS_7 As String,
                                                 ByVal sITBIS_8 As String, ByVal sITBIS_9 As String,
                                                 ByVal sITBIS_10 As String) As UInt32

        'sRazonSocial (35 bytes)
        'sNumRNC (12 bytes "999999999  ")
        'sITBIS_1 (2 bytes "00")
        'sITBIS_2 (2 bytes)
        'sITBIS_3 (2 bytes)
        'sITBIS_4 (2 bytes)
        'sITBIS_5 (2 bytes)
        'sITBIS_6 (2 bytes)
        'sITBIS_7 (2 bytes)
        'sITBIS_8 (2 bytes)
        'sITBIS_9 (2 bytes)
        'sITBIS_10 (2 bytes)
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim sCadena As String
        Dim checksum As UInt16
        Dim sFinal As String
        Dim lRetVal As UInt32

        ' Only two exact values of parm are accepted, "Config" and one other literal. Anything
        ' else returns 3 before the printer is contacted.
        If parm <> "<CONFIG_PASSWORD>" And parm <> "Config" Then
            Return PRO_RESP_COMM
        End If

        'LLamada a las funciones de lectura de los datos de fiscalización
        lRetVal = ObtenerDatosFiscalizacion()

        ' The call just above refreshes numRNC but its result is not tested. With parm "Config",
        ' the update is refused with 3 when the RNC reads as eleven question marks. The other
        ' accepted parm skips this test.
        If parm = "Config" AndAlso numRNC = "???????????" Then
            Return PRO_RESP_COMM
        End If

        'LLamada a las funciones de lectura de serial e Inventario
        lRetVal = ObtenerDatosSerializacion()
        ' The serialization read supplies Inventario for the checksum below. If it fails, its own
        ' code (link error, detail code or 99999) is returned and nothing is written.
        If lRetVal <> SUCCESS Then
            Return lRetVal
        End If

        'VALIDACIÓN DE LOS CAMPOS DE ENTRADA

        If sRazonSocial.Length < 0 Then
            Return IDLE
        End If
        ' The RNC is brought to 11 characters: 9 characters get two trailing spaces, 10 get one,
        ' 11 pass unchanged, and every other length returns 2. For example, "123456789" becomes
        ' "123456789  ".
        If sNumRNC.Length() < 0 Then
            Return IDLE
        ElseIf sNumRNC.Length() > 8 And sNumRNC.Length() < 12 Then
            If sNumRNC.Length() = 9 Then sNumRNC = sNumRNC + "  "
            If sNumRNC.Length() = 10 Then sNumRNC = sNumRNC + " "
        Else
            Return IDLE
        End If

        If sITBIS_1.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_2.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_3.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_4.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_5.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_6.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_7.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_8.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_9.Length() < 0 Then
            Return IDLE
        End If
        If sITBIS_10.Length() < 0 Then
            Return IDLE
        End If
        '-----------------

        PurgeMessage()
        ' After the command and parameter fields, the order is name, RNC, three empty fields,
        ' ITBIS_1 to ITBIS_10, then the checksum. The printer identifies each value by its
        ' position.
        sMessage1 = Chr(5) & Chr(3)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(sRazonSocial, Len(sRazonSocial))
        lRetVal = AddMessageField(sNumRNC, Len(sNumRNC))
        ' Se envían vacios los próximos tres parámetros
        lRetVal = AddMessageField("", 0)
        ' The three empty fields hold the positions between the RNC and the first rate, so all ten
        ' rates land where the printer expects them.
        lRetVal = AddMessageField("", 0)
        lRetVal = AddMessageField("", 0)
        ' ------------------------
        lRetVal = AddMessageField(sITBIS_1, Len(sITBIS_1))
        ' Rates are sent exactly as passed, at lengths taken from the strings themselves.
        lRetVal = AddMessageField(sITBIS_2, Len(sITBIS_2))
        lRetVal = AddMessageField(sITBIS_3, Len(sITBIS_3))
        lRetVal = AddMessageField(sITBIS_4, Len(sITBIS_4))
        lRetVal = AddMessageField(sITBIS_5, Len(sITBIS_5))
        lRetVal = AddMessageField(sITBIS_6, Len(sITBIS_6))
        lRetVal = AddMessageField(sITBIS_7, Len(sITBIS_7))
        lRetVal = AddMessageField(sITBIS_8, Len(sITBIS_8))
        lRetVal = AddMessageField(sITBIS_9, Len(sITBIS_9))
        lRetVal = AddMessageField(sITBIS_10, Len(sITBIS_10))

        ' The checksum covers the name, the padded RNC and the Inventario just read, in that
        ' order. Changing the padding or the order changes the number sent.
        sCadena = sRazonSocial + sNumRNC + Inventario

        ' Calcular número de verificación por el algoritmo Fletcher de módulo 65535  
        checksum = Fletcher16(sCadena, Len(sCadena), "<CHECKSUM_KEY>")
        sCadena = CStr(checksum)
        ' Left-pads the checksum to five digits: 123 gives "00123" and 7 gives "00007". For 65535,
        ' Mid returns "" and the value stays "65535".
        sFinal = Mid("00000", 1, 5 - Len(sCadena)) + sCadena
        lRetVal = AddMessageField(sFinal, Len(sFinal))

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        ' Unlike most commands, the answer status in field 3 is not read here; the return value is
        ' the link result alone.
        lRetVal = GetLastCommError()

        ConfigDatosFiscalizacion = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 5/7 and, on a zero status, stores fields 5 and 6 in razonSocial and numRNC and
    ''' fields 11 to 20 in ITBIS_1 to ITBIS_10; fields 7 to 10 are not read. Failures return the
    ''' detail code, 99999 or the link error and leave the fields as they were.
    ''' </summary>
    Public Function ObtenerDatosFiscalizacion() As UInt32
        'Inventario(24 bytes)
        'Serial (16 bytes)
        'sRazonSocial (35 bytes)
        'sNumRNC (12 bytes "999999999  ")
        'sITBIS_1 (2 bytes "00")
        'sITBIS_2 (2 bytes)
        'sITBIS_3 (2 bytes)
        'sITBIS_4 (2 bytes)
        'sITBIS_5 (2 bytes)
        'sITBIS_6 (2 bytes)
        'sITBIS_7 (2 bytes)
        'sITBIS_8 (2 bytes)
        'sITBIS_9 (2 bytes)
        'sITBIS_10 (2 bytes)

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 5, subcommand 7, with no parameter and no data fields.
        sMessage1 = Chr(5) & Chr(7)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                ' razonSocial keeps the printer's text at the reported length, including any
                ' padding spaces.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    razonSocial = Mid(sMessage, 1, lMessageLength)
                Else
                    razonSocial = ""
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    ' numRNC keeps the printer's text unchanged, trailing spaces included, and
                    ' ConfigDatosFiscalizacion compares it exactly.
                    numRNC = Mid(sMessage, 1, lMessageLength) ' Modificado en la 5_v875 para enviar string
                Else
                    numRNC = ""
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 11)
                If lMessageLength > 0 Then
                    ITBIS_1 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_1 = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 12)
                If lMessageLength > 0 Then
                    ITBIS_2 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_2 = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 13)
                If lMessageLength > 0 Then
                    ITBIS_3 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_3 = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 14)
                If lMessageLength > 0 Then
                    ITBIS_4 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_4 = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 15)
                If lMessageLength > 0 Then
                    ITBIS_5 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_5 = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 16)
                If lMessageLength > 0 Then
                    ITBIS_6 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_6 = 0
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 17)
                If lMessageLength > 0 Then
                    ITBIS_7 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_7 = 0
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 18)
                If lMessageLength > 0 Then
                    ITBIS_8 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_8 = 0
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 19)
                If lMessageLength > 0 Then
                    ITBIS_9 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_9 = 0
                End If

                lRetVal = GetMessageField(sMessage, lMessageLength, 20)
                If lMessageLength > 0 Then
                    ITBIS_10 = Mid(sMessage, 1, lMessageLength)
                Else
                    ITBIS_10 = 0
                End If

                lRetVal = SUCCESS
            End If
        End If
        ObtenerDatosFiscalizacion = lRetVal

    End Function

    ''' <summary>
    ''' Centers sTexto in a field of the printer's line width and sends it with command 5/8 as
    ''' header line iNumLinea. The width comes from ObtenerCaracteristicasFiscales, which is called
    ''' first and sends its own command. The centered text is then padded on the right to exactly
    ''' that width.
    ''' </summary>
    Public Function ConfigLineasEncabezado(ByVal iNumLinea As UInt16, ByVal sTexto As String) As UInt32
        ' iNumLinea = {1,2,3,4}
        ' sTexto (48 bytes)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim totalLine As Integer
        Dim lRetVal As UInt32
        Dim pad As String

        ' Its return value is ignored. On failure nombreVersion keeps whatever an earlier call
        ' stored; if it was never set, the 48-character default below applies.
        ObtenerCaracteristicasFiscales()

        If nombreVersion <> "" Then
            ' CInt throws on non-numeric text, which ends this method before anything is sent.
            totalLine = CInt(nombreVersion)
        Else
            totalLine = 48
        End If

        If Len(sTexto) = 0 Then
            ' An empty text is replaced by totalLine copies of the filler character, so a blank
            ' request still sends a full-width line. A width longer than the filler string makes
            ' Substring throw.
            sTexto = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ".Substring(0, totalLine)
        End If

        ' The / result is a Double that rounds half to even on assignment. At width 48, 20
        ' characters give 14, 21 characters give 13.5 rounded to 14, and 47 characters give 0.5
        ' rounded to 0.
        Dim add_space As Integer = (totalLine - Len(sTexto)) / 2

        ' A positive half-gap is used one space short: 20 characters in 48 get 13 leading spaces
        ' for a length of 33, and the right padding adds 15. Text longer than the width makes
        ' add_space negative, and Substring throws.
        If add_space > 0 Then
            pad = "                                                                                ".Substring(0, add_space - 1) & sTexto
        Else
            pad = "                                                                                ".Substring(0, add_space) & sTexto
        End If

        ' Right padding brings the line to exactly totalLine characters; 48-character text gets
        ' nothing added on either side.
        pad = pad & "                                                                                ".Substring(0, totalLine - Len(pad))

        PurgeMessage()
        ' Command 5/8; the line number field comes before the centered text.
        sMessage1 = Chr(5) & Chr(8)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' The line number is sent as unpadded decimal text, 3 as "3", and is not range-checked
        ' here.
        lRetVal = AddMessageField(CStr(iNumLinea), Len(CStr(iNumLinea))) ' menu
        ' pad is exactly totalLine characters long at this point.
        lRetVal = AddMessageField(pad, Len(pad)) ' nombre del menu

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        ConfigLineasEncabezado = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 5/9 for header line iNumLinea and, on a zero status, stores field 5 trimmed in
    ''' lineaEncabezado. Failures return the detail code, 99999 or the link error.
    ''' </summary>
    Public Function ObtenerLineasEncabezado(ByVal iNumLinea As UInt16) As UInt32


        ' iNumLinea = {1,2,3,4}
        ' Retorna sTexto (48 bytes)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32
        PurgeMessage()
        ' Command 5/9 with the line number as its only data field.
        sMessage1 = Chr(5) & Chr(9)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(CStr(iNumLinea), Len(CStr(iNumLinea))) ' menu

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    lineaEncabezado = Mid(sMessage, 1, lMessageLength)
                    ' Trimming removes the spaces the centering added, so only the visible content
                    ' is stored. Filler characters sent for a blank line are not spaces and
                    ' remain.
                    lineaEncabezado = LTrim(lineaEncabezado)
                    lineaEncabezado = RTrim(lineaEncabezado)
                Else
                    lineaEncabezado = ""
                End If
                lRetVal = SUCCESS
            End If
        End If
        ObtenerLineasEncabezado = lRetVal
    End Function

    ''' <summary>
    ''' Uses the same centering and width rules as ConfigLineasEncabezado, sent with command 5/10
    ''' for trailer line iNumLinea. It also calls ObtenerCaracteristicasFiscales first, so each call
    ''' sends two commands.
    ''' </summary>
    Public Function ConfigLineasCola(ByVal iNumLinea As UInt16, ByVal sTexto As String) As UInt32
        ' iNumLinea = {1,2,3,4}
        ' sTexto (48 bytes)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32
        Dim totalLine As Integer
        Dim pad As String

        ObtenerCaracteristicasFiscales()
        If nombreVersion <> "" Then
            totalLine = CInt(nombreVersion)
        Else
            totalLine = 48
        End If
        If Len(sTexto) = 0 Then
            sTexto = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ".Substring(0, totalLine)
        End If

        ' Half the gap, rounded to even: width 48 and 10 characters give 19, so 18 spaces lead,
        ' the result is 28 long, and 20 spaces follow.
        Dim add_space As Integer = (totalLine - Len(sTexto)) / 2

        If add_space > 0 Then
            pad = "                                                                                ".Substring(0, add_space - 1) & sTexto
        Else
            pad = "                                                                                ".Substring(0, add_space) & sTexto
        End If

        pad = pad & "                                                                                ".Substring(0, totalLine - Len(pad))

        PurgeMessage()
        sMessage1 = Chr(5) & Chr(10)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(CStr(iNumLinea), Len(CStr(iNumLinea))) ' menu
        lRetVal = AddMessageField(pad, Len(pad)) ' texto

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        ConfigLineasCola = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 5/11 for trailer line iNumLinea and stores field 5, trimmed, in lineaCola on a
    ''' zero status.
    ''' </summary>
    Public Function ObtenerLineasCola(ByVal iNumLinea As UInt16) As UInt32

        ' iNumLinea = {1,2,3,4}
        ' Retorna sTexto (48 bytes)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command 5/11 with only the line number as data.
        sMessage1 = Chr(5) & Chr(11)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(CStr(iNumLinea), Len(CStr(iNumLinea))) ' menu

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    lineaCola = Mid(sMessage, 1, lMessageLength)
                    lineaCola = LTrim(lineaCola)
                    lineaCola = RTrim(lineaCola)
                Else
                    lineaCola = ""
                End If
                lRetVal = SUCCESS
            End If
        End If
        ObtenerLineasCola = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 5/0xF0 with iModo as decimal text, which is not range-checked. Returns
    ''' SUCCESS, the detail code, 99999 or the link error.
    ''' </summary>
    Public Function ConfigModoOperacion(ByVal iModo As UInt16) As UInt32
        ' iModo ( {0,1} )
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Group 5, subcommand 0xF0.
        sMessage1 = Chr(5) & Chr(&HF0)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' iModo as decimal text, 1 as "1".
        lRetVal = AddMessageField(CStr(iModo), Len(CStr(iModo))) ' iModo

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        ConfigModoOperacion = lRetVal
    End Function

    ''' <summary>
    ''' Sends the same command as ObtenerEstado (0/1) but decodes only field 2 into lModo. It
    ''' returns SUCCESS whenever the reply arrives, even when lModo is set to 999 or 998, so callers
    ''' must check lModo to learn whether a mode was found.
    ''' </summary>
    Public Function ObtenerModoDeConfiguracion() As UInt32
        ' Retorna Modo ( {0,1} ) o sino error 99999
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(0) & Chr(1)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            ' Only field 2 is read; fields 1, 3 and 4 are ignored by this method.
            lRetVal = GetMessageField(sMessage, lMessageLength, 2)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then

                ' The first character's low byte minus 0xC0 is the mode: 0xC0 gives 0 and 0xC1
                ' gives 1. A byte of 0x80 is below the threshold and gives 999.
                If mypByte(0) >= &HC0 Then
                    ' Cuando es modo valido para mensajes
                    lModo = mypByte(0) - &HC0
                Else
                    ' Cuando es modo errado para mensajes
                    lModo = 999
                End If

            Else
                ' 998 marks an empty status field, distinct from the 999 used for a value below
                ' 0xC0.
                lModo = 998
            End If

            lRetVal = SUCCESS
        End If
        ObtenerModoDeConfiguracion = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 7/1 with the line count as decimal text; the count is not checked against any
    ''' maximum here. Returns SUCCESS, the detail code, 99999 or the link error.
    ''' </summary>
    Public Function AvanzarPapel(ByVal iCantidadLinAv As UInt16) As UInt32

        ' Función para avanzar linas de papel basado en configuración (registry["LINEAS_AVANCE_VENTA"]) el máximo de lineas que puede avanzar son 25.

        ' iCantidadLinAv ( 0 - 25 cuando no hay sensor de corte)
        ' Retorna "" o sino error 99999
        Dim mypByte() As Byte
        Dim sMessage As String = String.Empty
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(7) & Chr(1)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' Line count as unpadded decimal text, 25 as "25".
        lRetVal = AddMessageField(CStr(iCantidadLinAv), Len(CStr(iCantidadLinAv)))

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        AvanzarPapel = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 7/7 with the drawer number placed in the second character of the parameter
    ''' field instead of in a data field: drawer 2 is sent as Chr(0) &amp; Chr(2).
    ''' </summary>
    Public Function AbrirCajonDinero(ByVal iCajon As UInt16) As UInt32
        ' iCajon ( {1,2} )

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(7) & Chr(7)
        sMessage2 = Chr(0) & Chr(iCajon)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        AbrirCajonDinero = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 8/1 with iTipo in the parameter field. On a zero status it stores field 5 as
    ''' text in numZ.
    ''' </summary>
    Public Function ReporteZ(ByVal iTipo As UInt32) As UInt32
        ' iTipo ( {0,1,2} )
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(8) & Chr(1)
        ' iTipo goes in the second parameter character.
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    ' numZ keeps the text as sent; it is not parsed.
                    numZ = Mid(sMessage, 1, lMessageLength)
                Else
                    numZ = 0
                End If
                lRetVal = SUCCESS
            End If
        End If
        ReporteZ = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 8/5 with no parameter and returns only the status result; no field is stored.
    ''' </summary>
    Public Function ReporteX() As UInt32


        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(8) & Chr(5)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        ReporteX = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 8/10 with iTipo in the parameter field and, when the status allows, fills the
    ''' infJornada_ fields from answer fields 5 to 21 and 26. Returns SUCCESS, the detail code from
    ''' field 4, the status when field 4 is empty, or the link error.
    ''' </summary>
    Public Function InformacionJornadaFiscal(ByVal iTipo As UInt32) As UInt32
        ' iTipo ( {0,1,2} )

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(8) & Chr(10)
        ' iTipo goes in the second parameter character, as in ReporteZ.
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                ' Here an empty status counts as success instead of 99999, so the data fields are
                ' still read when field 3 is empty.
                lRetVal = SUCCESS
            End If
            If lRetVal = SUCCESS Then

                ' Fecha Apertura Jornada actual
                sMessage = Space(150)
                ' Each field gets a fresh 150-space buffer before it is read.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    infJornada_FechaApertura = Mid(sMessage, 1, lMessageLength)
                Else
                    infJornada_FechaApertura = 0
                End If

                ' Hora Apertura Jornada actual
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    infJornada_HoraApertura = Mid(sMessage, 1, lMessageLength)
                Else
                    infJornada_HoraApertura = 0
                End If

                ' Número Z actual de la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        ' CLng followed by narrowing to UInt32: "125" gives 125, while non-numeric
                        ' or negative text throws inside the Try and gives 0.
                        infJornada_NumZ = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_NumZ = 0
                    End Try

                Else
                    infJornada_NumZ = 0
                End If

                ' Cantidad de documentos de Venta Transmitidos
                sMessage = Space(150)
                ' Document counts come from fields 8, 9 and 10 under the same parse-or-zero rule.
                lRetVal = GetMessageField(sMessage, lMessageLength, 8)
                If lMessageLength > 0 Then
                    Try
                        infJornada_CantDocVenta = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_CantDocVenta = 0
                    End Try

                Else
                    infJornada_CantDocVenta = 0
                End If

                ' Cantidad de documentos de No Venta Transmitidos
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 9)
                If lMessageLength > 0 Then
                    Try
                        infJornada_CantDocNoVenta = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_CantDocNoVenta = 0
                    End Try

                Else
                    infJornada_CantDocNoVenta = 0
                End If


                ' Cantidad de documentos cancelados
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 10)
                If lMessageLength > 0 Then
                    Try
                        infJornada_CantDocCancelado = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_CantDocCancelado = 0
                    End Try

                Else
                    infJornada_CantDocCancelado = 0
                End If

                ' Cantidad de RNC o NIF Inicial en el rango de fechas o cierres de Z
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 11)
                If lMessageLength > 0 Then
                    ' RNC bounds are kept as text; an empty field stores "0".
                    infJornada_nifInicial = Mid(sMessage, 1, lMessageLength)
                Else
                    infJornada_nifInicial = 0
                End If

                ' Cantidad de RNC o NIF Final en el rango de fechas o cierres de Z
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 12)
                If lMessageLength > 0 Then
                    infJornada_nifFinal = Mid(sMessage, 1, lMessageLength)
                Else
                    infJornada_nifFinal = 0
                End If

                ' Total de Ventas a Consumidor Final en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 13)
                If lMessageLength > 0 Then
                    Try
                        ' Sales and tax totals come in pairs from fields 13 to 20, each parsed the
                        ' same way.
                        infJornada_TotalVentasConsumidorFinal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalVentasConsumidorFinal = 0
                    End Try

                Else
                    infJornada_TotalVentasConsumidorFinal = 0
                End If

                ' Total de ITBIS de Ventas a Consumidor Final en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 14)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalITBISVentasConsumidorFinal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalITBISVentasConsumidorFinal = 0
                    End Try

                Else
                    infJornada_TotalITBISVentasConsumidorFinal = 0
                End If

                ' Total de Ventas a Crédito Fiscal en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 15)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalVentasCreditoFiscal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalVentasCreditoFiscal = 0
                    End Try

                Else
                    infJornada_TotalVentasCreditoFiscal = 0
                End If


                ' Total de ITBIS de Ventas a Crédito Fiscal en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 16)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalITBISVentasCreditoFiscal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalITBISVentasCreditoFiscal = 0
                    End Try

                Else
                    infJornada_TotalITBISVentasCreditoFiscal = 0
                End If

                ' Total de Ventas a Notas de Crédito a Consumidor Final en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 17)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalVentasNC_ConsumidorFinal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalVentasNC_ConsumidorFinal = 0
                    End Try

                Else
                    infJornada_TotalVentasNC_ConsumidorFinal = 0
                End If

                ' Total de ITBIS de Ventas de Notas de Crédito a Consumidor Final en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 18)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalITBISVentasNC_ConsumidorFinal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalITBISVentasNC_ConsumidorFinal = 0
                    End Try

                Else
                    infJornada_TotalITBISVentasNC_ConsumidorFinal = 0
                End If

                ' Total de Ventas a Notas de Crédito a Crédito Fiscal en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 19)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalVentasNC_CreditoFiscal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalVentasNC_CreditoFiscal = 0
                    End Try

                Else
                    infJornada_TotalVentasNC_CreditoFiscal = 0
                End If


                ' Total de ITBIS de Ventas de Notas de Crédito a Crédito Fiscal en la jornada
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 20)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalITBISVentasNC_CreditoFiscal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalITBISVentasNC_CreditoFiscal = 0
                    End Try

                Else
                    infJornada_TotalITBISVentasNC_CreditoFiscal = 0
                End If


                ' Total de Descuentos y Recargos en la jornada
                sMessage = Space(150)
                ' Field 21 gives one total for discounts and surcharges.
                lRetVal = GetMessageField(sMessage, lMessageLength, 21)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalDescuentos = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalDescuentos = 0
                    End Try

                Else
                    infJornada_TotalDescuentos = 0
                End If

                ' Total de Donaciones en la jornada
                sMessage = Space(150)
                ' Field 26 holds donations; fields 22 to 25 are not read.
                lRetVal = GetMessageField(sMessage, lMessageLength, 26)
                If lMessageLength > 0 Then
                    Try
                        infJornada_TotalDonaciones = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infJornada_TotalDonaciones = 0
                    End Try

                Else
                    infJornada_TotalDonaciones = 0
                End If

                lRetVal = SUCCESS
            Else
                ' lRetVal tiene un códio de error)
                sMessage = Space(150)
                ' A nonzero status is replaced by the detail code in field 4 when that field has
                ' content.
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        InformacionJornadaFiscal = lRetVal

    End Function

    ''' <summary>
    ''' Requests closing records between two dates with command 9/1, steps through them with one
    ''' 9/32 per record, and ends the sequence with 9/33. The result is the status of the 9/33 step.
    ''' If the first request fails, the result is instead its status, detail code, 99999 or link
    ''' error.
    ''' </summary>
    Public Function INFCierreZPorFecha(ByVal iTipo As UInt32, ByVal sFInicial As String, ByVal sFFin As String) As UInt32
        'iTipo = {0,1,2}
        'sFInicial (8 bytes)  Los primeros 6 bytes es fecha y 2 bytes hora si se utiliza el
        'Registro 1, y si se usan los Registros 0 y 2, se utilizan solo los primeros 6 bytes de la fecha aaaammdd
        'sFFin (8 bytes)
        Dim lgLoop As Integer
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim sRetornoZ As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32
        Dim cantidadZ As UInt32

        PurgeMessage()
        ' Command group 9, subcommand 1.
        sMessage1 = Chr(9) & Chr(1)
        sMessage2 = Chr(0) & Chr(iTipo)
        ' iTipo is mapped to the parameter value: 0 sends 1, 1 sends 3 and 2 sends 5. Any other
        ' value is sent unchanged from the assignment above.
        If iTipo = 0 Then
            sMessage2 = Chr(0) & Chr(1)
        End If
        If iTipo = 1 Then
            sMessage2 = Chr(0) & Chr(3)
        End If
        If iTipo = 2 Then
            sMessage2 = Chr(0) & Chr(5)
        End If

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' Both dates are declared as 8 characters regardless of the string passed, so callers
        ' supply exactly 8.
        lRetVal = AddMessageField(sFInicial, 8)
        lRetVal = AddMessageField(sFFin, 8)

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then


            sMessage = Space(150)

            ' The record count in field 5 is read before the status in field 3 is checked. CInt
            ' has no Try here, so non-numeric text throws out of the method.
            lRetVal = GetMessageField(sMessage, lMessageLength, 5)
            If lMessageLength > 0 Then
                cantidadZ = CInt(Mid(sMessage, 1, lMessageLength))
            Else
                cantidadZ = 0

            End If

            sMessage = Space(150)
            ' The status is checked only after the count has been stored.
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                'Recorremos los cierres X y extraemos el pago total de cada Z en el rango
                For lgLoop = 1 To cantidadZ
                    ' One 9/32 request is sent per counted record, and a count of 0 skips the
                    ' loop. A failed pass does not stop the loop, and the next pass overwrites
                    ' lRetVal.
                    PurgeMessage()
                    sMessage1 = Chr(9) & Chr(32)
                    sMessage2 = Chr(0) & Chr(0)

                    lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                    lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                    lRetVal = SendSerialMessage()

                    Do
                        lRetVal = GetCommunicationState()
                    Loop While lRetVal = IDLE


                    lRetVal = GetLastCommError()
                    If lRetVal = SUCCESS Then

                        sMessage = Space(150)
                        lRetVal = GetMessageField(sMessage, lMessageLength, 3)
                        mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                        If lMessageLength > 0 Then
                            lRetVal = mypByte(0) * 256 + mypByte(2)
                        Else
                            lRetVal = 99999
                        End If
                        If lRetVal <> SUCCESS Then
                            sMessage = Space(150)
                            lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                            If lMessageLength > 0 Then
                                lRetVal = mypByte(0) * 256 + mypByte(2)
                            End If
                        Else
                            sMessage = Space(150)
                            ' Field 35 of a record reply is read only when that reply's status is
                            ' zero.
                            lRetVal = GetMessageField(sMessage, lMessageLength, 35)
                            If lMessageLength > 0 Then
                                sRetornoZ = Mid(sMessage, 1, lMessageLength)
                            Else
                                sRetornoZ = 0
                            End If
                        End If
                    End If
                Next

                ' The closing 9/33 request is sent after the loop whatever the passes returned,
                ' and its status becomes the method's result.
                PurgeMessage()
                sMessage1 = Chr(9) & Chr(33)
                sMessage2 = Chr(0) & Chr(0)

                lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                lRetVal = SendSerialMessage()

                Do
                    lRetVal = GetCommunicationState()
                Loop While lRetVal = IDLE


                lRetVal = GetLastCommError()
                If lRetVal = SUCCESS Then
                    sMessage = Space(150)
                    lRetVal = GetMessageField(sMessage, lMessageLength, 3)
                    mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                    If lMessageLength > 0 Then
                        lRetVal = mypByte(0) * 256 + mypByte(2)
                    Else
                        lRetVal = 99999
                    End If
                    If lRetVal <> SUCCESS Then
                        sMessage = Space(150)
                        lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                        mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                        If lMessageLength > 0 Then
                            lRetVal = mypByte(0) * 256 + mypByte(2)
                        End If
                    End If
                End If

            End If
        End If
        INFCierreZPorFecha = lRetVal

    End Function

    ''' <summary>
    ''' Same flow as INFCierreZPorFecha but selects by Z-number range with command 9/2; the Z
    ''' numbers go as decimal text. iTipo maps 0 to 1 and 1 to 3. lRetVal is Int64 here and is
    ''' narrowed to UInt32 on return.
    ''' </summary>
    Public Function INFCierreZPorCierreZ(ByVal iTipo As UInt32, ByVal iZInicial As UInt16, ByVal iZFinal As UInt16) As UInt32
        'iTipo = {0,1}
        'iZInicial (hasta 65000) < iZFInal
        'iZFInal (hasta 65000)
        Dim lgLoop As Integer
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim sRetornoZ As String
        Dim lMessageLength As Int64
        Dim lRetVal As Int64
        Dim cantidadZ As UInt32

        PurgeMessage()
        ' Command group 9, subcommand 2.
        sMessage1 = Chr(9) & Chr(2)
        sMessage2 = Chr(0) & Chr(iTipo)
        If iTipo = 0 Then
            sMessage2 = Chr(0) & Chr(1)
        End If
        If iTipo = 1 Then
            sMessage2 = Chr(0) & Chr(3)
        End If

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' Z numbers are sent unpadded at their own length, 15 as "15".
        lRetVal = AddMessageField(CStr(iZInicial), Len(CStr(iZInicial)))
        lRetVal = AddMessageField(CStr(iZFinal), Len(CStr(iZFinal)))
        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 5)
            If lMessageLength > 0 Then
                ' As in the date variant, the count is read first and parsed without a Try.
                cantidadZ = CInt(Mid(sMessage, 1, lMessageLength))
            Else
                cantidadZ = 0
            End If

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else

                'Recorremos los cierres X y extraemos el pago total de cada Z en el rango
                For lgLoop = 1 To cantidadZ
                    ' Per-record request, repeated cantidadZ times; failures inside do not end the
                    ' loop.
                    PurgeMessage()
                    sMessage1 = Chr(9) & Chr(32)
                    sMessage2 = Chr(0) & Chr(0)

                    lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                    lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                    lRetVal = SendSerialMessage()

                    Do
                        lRetVal = GetCommunicationState()
                    Loop While lRetVal = IDLE


                    lRetVal = GetLastCommError()
                    If lRetVal = SUCCESS Then
                        sMessage = Space(150)
                        lRetVal = GetMessageField(sMessage, lMessageLength, 3)
                        mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                        If lMessageLength > 0 Then
                            lRetVal = mypByte(0) * 256 + mypByte(2)
                        Else
                            lRetVal = 99999
                        End If
                        If lRetVal <> SUCCESS Then
                            sMessage = Space(150)
                            lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                            If lMessageLength > 0 Then
                                lRetVal = mypByte(0) * 256 + mypByte(2)
                            End If
                        Else
                            sMessage = Space(150)
                            lRetVal = GetMessageField(sMessage, lMessageLength, 35)
                            If lMessageLength > 0 Then
                                sRetornoZ = Mid(sMessage, 1, lMessageLength)
                            Else
                                sRetornoZ = 0
                            End If
                        End If
                    End If
                Next

                ' The 9/33 closing request runs after every pass and decides the result.
                PurgeMessage()
                sMessage1 = Chr(9) & Chr(33)
                sMessage2 = Chr(0) & Chr(0)

                lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                lRetVal = SendSerialMessage()

                Do
                    lRetVal = GetCommunicationState()
                Loop While lRetVal = IDLE


                lRetVal = GetLastCommError()
                If lRetVal = SUCCESS Then
                    sMessage = Space(150)
                    lRetVal = GetMessageField(sMessage, lMessageLength, 3)
                    mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                    If lMessageLength > 0 Then
                        lRetVal = mypByte(0) * 256 + mypByte(2)
                    Else
                        lRetVal = 99999
                    End If
                    If lRetVal <> SUCCESS Then
                        sMessage = Space(150)
                        lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                        mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                        If lMessageLength > 0 Then
                            lRetVal = mypByte(0) * 256 + mypByte(2)
                        End If
                    End If
                End If


            End If
        End If

        INFCierreZPorCierreZ = lRetVal

    End Function

    ''' <summary>
    ''' Requests transaction lines between two dates with command 9/81, sends 9/112 iCantLineas + 1
    ''' times, and always finishes with 9/113. No answer fields beyond the count are read, and the
    ''' return value is the link result of the 9/113 step alone.
    ''' </summary>
    Public Function INFTransacPorFecha(ByVal iTipo As UInt32, ByVal sFInicial As String, ByVal sFFin As String) As UInt32
        'iTipo = {0,1,2}
        'sFInicial (8 bytes)  Los primeros 6 bytes es fecha y 2 bytes hora si se utiliza el
        'Registro 1, y si se usan los Registros 0 y 2, se utilizan solo los primeros 6 bytes de la fecha aaaammdd
        'sFFin (8 bytes)
        Dim lgLoop As Int32
        Dim iCantLineas As UInt16
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As Int64
        Dim lRetVal As Int64

        PurgeMessage()
        ' Command 9/81.
        sMessage1 = Chr(9) & Chr(81)
        sMessage2 = Chr(0) & Chr(iTipo)
        ' Type mapping as in INFCierreZPorFecha: 0, 1 and 2 become 1, 3 and 5.
        If iTipo = 0 Then
            sMessage2 = Chr(0) & Chr(1)
        End If
        If iTipo = 1 Then
            sMessage2 = Chr(0) & Chr(3)
        End If
        If iTipo = 2 Then
            sMessage2 = Chr(0) & Chr(5)
        End If

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(sFInicial, 8)
        lRetVal = AddMessageField(sFFin, 8)
        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 5)
            If lMessageLength > 0 Then
                ' CInt into UInt16 has no Try here, so a count above 65535 or non-numeric text
                ' throws out of the method.
                iCantLineas = CInt(Mid(sMessage, 1, lMessageLength))
            Else
                iCantLineas = 0
            End If

            ' The loop runs from 0 to the count inclusive: a count of 3 sends four 9/112 requests,
            ' and a count of 0 still sends one.
            For lgLoop = 0 To iCantLineas

                PurgeMessage()
                sMessage1 = Chr(9) & Chr(112)
                sMessage2 = Chr(0) & Chr(0)

                lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                lRetVal = SendSerialMessage()
                Do
                    lRetVal = GetCommunicationState()
                Loop While lRetVal = IDLE

                ' Each pass checks only the link result; the answer fields of the 9/112 replies
                ' are not read.
                lRetVal = GetLastCommError()
            Next
        End If
        ' The 9/113 request sits outside the If, so it is sent even when the 9/81 exchange failed.
        PurgeMessage()
        sMessage1 = Chr(9) & Chr(113)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()

        INFTransacPorFecha = lRetVal
    End Function

    ''' <summary>
    ''' Same flow as INFTransacPorFecha but selects by Z range with command 9/82. iTipo maps 0 to 1
    ''' and 1 to 3, and the result is the link code of the final 9/113 step.
    ''' </summary>
    Public Function INFTransacPorCierreZ(ByVal iTipo As UInt32, ByVal iZInicial As UInt16, ByVal iZFinal As UInt16) As UInt32
        'iTipo = {0,1}
        'iZInicial (hasta 65000)
        'iZFinal (hasta 65000)

        Dim iCantLineas As UInt16
        Dim lgLoop As Integer
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As Int64
        Dim lRetVal As Int64


        PurgeMessage()
        ' Command 9/82.
        sMessage1 = Chr(9) & Chr(82)
        sMessage2 = Chr(0) & Chr(iTipo)
        If iTipo = 0 Then
            sMessage2 = Chr(0) & Chr(1)
        End If
        If iTipo = 1 Then
            sMessage2 = Chr(0) & Chr(3)
        End If

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(CStr(iZInicial), Len(CStr(iZInicial)))
        lRetVal = AddMessageField(CStr(iZFinal), Len(CStr(iZFinal)))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 5)
            If lMessageLength > 0 Then
                iCantLineas = CInt(Mid(sMessage, 1, lMessageLength))
            Else
                iCantLineas = 0
            End If

            ' Inclusive bounds again give iCantLineas + 1 requests.
            For lgLoop = 0 To iCantLineas

                PurgeMessage()
                sMessage1 = Chr(9) & Chr(112)
                sMessage2 = Chr(0) & Chr(0)

                lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
                lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

                lRetVal = SendSerialMessage()
                Do
                    lRetVal = GetCommunicationState()
                Loop While lRetVal = IDLE

                lRetVal = GetLastCommError()
            Next
        End If

        ' Always sent, success or not, and its link result is returned.
        PurgeMessage()
        sMessage1 = Chr(9) & Chr(113)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()

        INFTransacPorCierreZ = lRetVal

    End Function

    ''' <summary>
    ''' Opens a fiscal document with command 10/1, with iTipo in the parameter field. The data
    ''' fields follow in this order: logo, an empty field, branch, register, NCF, name, RNC and
    ''' reference NCF. Returns SUCCESS, the detail code, 99999 or the link error.
    ''' </summary>
    Public Function AbrirCF(ByVal iTipo As UInt32, ByVal iLogo As UInt16, ByVal sSucursal As String,
                            ByVal sCaja As String, ByVal sNcf As String, ByVal sRazonSocial As String, ByVal sRnc As String,
                            ByVal sNcfRef As String) As UInt32

        '              iTipo = {0,1,2,3,4,5,6,7}
        '              iLogo = {0..99}
        '              sSucursal (1)
        '              sCaja (3 bytes)
        '              sNcf (19 bytes)
        '              sRazonSocial (35 bytes)
        '              sRnc (12 bytes)
        '              sNcfRef (19 bytes) NCF de comprobante de abono     

        Dim mypByte() As Byte
        Dim sMessage As String = String.Empty
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 10, subcommand 1; iTipo is the second parameter character.
        sMessage1 = Chr(10) & Chr(1)
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        ' Logo number as two digits, 7 as "07", with a fixed field length of 2.
        lRetVal = AddMessageField(Format(iLogo, "00"), 2) '2 bytes

        ' This field is always empty; it keeps the following fields at the positions the printer
        ' expects.
        lRetVal = AddMessageField(sMessage, 0) 'ITBIS redundante para cada línea
        ' String fields are sent at their own lengths; the byte sizes noted above are not enforced
        ' here.
        lRetVal = AddMessageField(sSucursal, Len(sSucursal))
        lRetVal = AddMessageField(sCaja, Len(sCaja))
        lRetVal = AddMessageField(sNcf, Len(sNcf))
        lRetVal = AddMessageField(sRazonSocial, Len(sRazonSocial))
        lRetVal = AddMessageField(sRnc, Len(sRnc))
        lRetVal = AddMessageField(sNcfRef, Len(sNcfRef))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            ' The status is read from field 3, and field 4 supplies the detail code when it is
            ' nonzero.
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                ' Bytes 0 and 2 are the low bytes of the first and second characters, so
                ' characters 0x00 0x05 give 5. Every command reads its status this way.
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        AbrirCF = lRetVal

    End Function

    ''' <summary>
    ''' Variant of AbrirCF that packs Cantidad into the parameter field. Values 4 to 7 set the first
    ''' parameter character to 1 and are reduced by 4. Cantidad times 64 is then added to iTipo, and
    ''' the rest of the message matches AbrirCF field for field.
    ''' </summary>
    Public Function AbrirCFC(Cantidad As UInt32, ByVal iTipo As UInt32, ByVal iLogo As UInt16, ByVal sSucursal As String,
                            ByVal sCaja As String, ByVal sNcf As String, ByVal sRazonSocial As String, ByVal sRnc As String,
                            ByVal sNcfRef As String) As UInt32

        PurgeMessage()

        'iTipo = {0,1,2,3,4,5,6,7}
        'iLogo = {0..99}
        'sSucursal (1)
        'sCaja (3 bytes)
        'sNcf (19 bytes)
        'sRazonSocial (35 bytes)
        'sRnc (12 bytes)
        'sNcfRef (19 bytes) NCF de comprobante de abono     

        Dim mypByte() As Byte
        Dim sMessage As String = String.Empty
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32
        Dim secuencia As UInt16
        'Verifica la opcion requerida para comprobantes con impresora externa
        'agrega el (1) para envio off-line
        If Cantidad > 3 And Cantidad < 8 Then
            ' Cantidad 4 to 7 maps to 0 to 3 with secuencia 1; every other value keeps Cantidad
            ' and uses secuencia 0.
            Cantidad = Cantidad - 4
            secuencia = 1
        Else
            secuencia = 0
        End If
        ' Cantidad lands in the bits above 63: Cantidad 5 with iTipo 2 gives Cantidad 1 and iTipo
        ' 66, and Cantidad 2 with iTipo 3 gives 131. iTipo stays within one byte only while
        ' Cantidad is 0 to 3 and iTipo is below 64.
        iTipo = iTipo + (Cantidad * 64)

        sMessage1 = Chr(10) & Chr(1)
        ' The first parameter character is secuencia instead of the 0 that AbrirCF sends.
        sMessage2 = Chr(secuencia) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = AddMessageField(Format(iLogo, "00"), 2) '2 bytes

        lRetVal = AddMessageField(sMessage, 0) 'ITBIS redundante para cada línea
        lRetVal = AddMessageField(sSucursal, Len(sSucursal))
        lRetVal = AddMessageField(sCaja, Len(sCaja))
        lRetVal = AddMessageField(sNcf, Len(sNcf))
        lRetVal = AddMessageField(sRazonSocial, Len(sRazonSocial))
        lRetVal = AddMessageField(sRnc, Len(sRnc))
        lRetVal = AddMessageField(sNcfRef, Len(sNcfRef))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If

        AbrirCFC = lRetVal

    End Function

    ''' <summary>
    ''' Adds an item line with command 10/2. It sends ten description fields, then quantity, unit
    ''' price and rate as unpadded decimal text. Returns SUCCESS, the detail code, 99999 or the link
    ''' error; no item data comes back.
    ''' </summary>
    Public Function ItemCF(ByVal iTipo As UInt32, ByVal sDescripcion1 As String, ByVal sDescripcion2 As String,
                           ByVal sDescripcion3 As String, ByVal sDescripcion4 As String, ByVal sDescripcion5 As String,
                           ByVal sDescripcion6 As String, ByVal sDescripcion7 As String, ByVal sDescripcion8 As String,
                           ByVal sDescripcion9 As String, ByVal sDescripcion As String, ByVal lCantidad As UInt32,
                           ByVal lPrecio As UInt32, ByVal iTasa As UInt16) As UInt32

        'iTipo = {0,1,2,3,4,5,6,7,8}

        'sDescripcion1 (35 bytes)
        'sDescripcion2 (35 bytes)
        'sDescripcion3 (35 bytes)
        'sDescripcion4 (35 bytes)
        'sDescripcion5 (35 bytes)
        'sDescripcion6 (35 bytes)
        'sDescripcion7 (35 bytes)
        'sDescripcion8 (35 bytes)
        'sDescripcion9 (35 bytes)
        'sDescripcion10 (nunca se utiliza porque Max son 9 lineas) (35 bytes)
        'mantener esta descripcion para limitarse a 9lineas

        'iCantidad=(hasta 999)
        'Monto Unitario
        'iTasa = {0..999}
        'Impuesto aplicado (ITBIS)

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(10) & Chr(2)
        ' iTipo goes in the second parameter character.
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        ' All ten description fields are always sent, empty or not, so the numeric fields keep
        ' their positions.
        lRetVal = AddMessageField(sDescripcion1, Len(sDescripcion1))
        lRetVal = AddMessageField(sDescripcion2, Len(sDescripcion2))
        lRetVal = AddMessageField(sDescripcion3, Len(sDescripcion3))
        lRetVal = AddMessageField(sDescripcion4, Len(sDescripcion4))
        lRetVal = AddMessageField(sDescripcion5, Len(sDescripcion5))
        lRetVal = AddMessageField(sDescripcion6, Len(sDescripcion6))
        lRetVal = AddMessageField(sDescripcion7, Len(sDescripcion7))
        lRetVal = AddMessageField(sDescripcion8, Len(sDescripcion8))
        lRetVal = AddMessageField(sDescripcion9, Len(sDescripcion9))
        lRetVal = AddMessageField(sDescripcion, Len(sDescripcion))
        ' Numbers are sent in plain decimal with no padding or separators, 1500 as "1500"; any
        ' scaling of amounts is up to the caller.
        lRetVal = AddMessageField(CStr(lCantidad), Len(CStr(lCantidad)))
        lRetVal = AddMessageField(CStr(lPrecio), Len(CStr(lPrecio)))
        lRetVal = AddMessageField(CStr(iTasa), Len(CStr(iTasa)))

        lRetVal = SendSerialMessage()


        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If

        ItemCF = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 10/3 and, on a zero status, parses field 5 into SubtotalParcial.
    ''' </summary>
    Public Function SubtotalCF() As UInt32
        ' Retorna SubtotalParcial 150 bytes

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(10) & Chr(3)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(150)
                ' The subtotal comes in field 5.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Try
                        ' CInt limits the value to Int32 and the field is UInt32, so text that is
                        ' out of range or negative throws inside the Try and stores 0.
                        SubtotalParcial = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        SubtotalParcial = 0
                    End Try
                Else
                    SubtotalParcial = 0
                End If
                lRetVal = SUCCESS
            End If
        End If
        SubtotalCF = lRetVal
    End Function

    ''' <summary>
    ''' Applies a global discount or surcharge with command 10/4, with iTipo in the parameter field
    ''' and the description and amount as data. On a zero status it refreshes SubtotalParcial from
    ''' field 5.
    ''' </summary>
    Public Function DesRecGlobal(ByVal iTipo As UInt32, ByVal sDescripcion As String, ByVal lMonto As UInt32) As UInt32
        ' iTipo ( {0,1,2,3,4} )
        ' sDescripcion (35 bytes)
        ' lMonto ( < 100% Sobre Subtotal Parcial )
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(10) & Chr(4)
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = AddMessageField(sDescripcion, Len(sDescripcion))
        lRetVal = AddMessageField(CStr(lMonto), Len(CStr(lMonto)))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(150)
                ' The subtotal after the discount or surcharge comes in field 5.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Try
                        SubtotalParcial = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        SubtotalParcial = 0
                    End Try
                Else
                    SubtotalParcial = 0
                End If
                lRetVal = SUCCESS
            End If
        End If
        DesRecGlobal = lRetVal
    End Function

    ''' <summary>
    ''' Records a payment with command 10/5, with iTipo in the parameter field and the form code,
    ''' amount and three description lines as data. On a zero status it stores the paid amount from
    ''' field 5 in pago and the change from field 6 in cambio.
    ''' </summary>
    Public Function PagoCF(ByVal iTipo As UInt32, ByVal iForma As UInt16, ByVal lMonto As UInt32, ByVal sDescripcion1 As String,
                           ByVal sDescripcion2 As String, ByVal sDescripcion3 As String) As UInt32

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(10) & Chr(5)
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        ' iForma (0..999)
        ' lMonto
        lRetVal = AddMessageField(Format(iForma, "000"), 3)
        ' The form code just above is zero-padded to three digits, 5 as "005"; the amount follows
        ' as unpadded decimal text.
        lRetVal = AddMessageField(CStr(lMonto), Len(CStr(lMonto)))
        'metodos de pago ,String a 35 bytes c/U
        lRetVal = AddMessageField(sDescripcion1, Len(sDescripcion1))
        lRetVal = AddMessageField(sDescripcion2, Len(sDescripcion2))
        lRetVal = AddMessageField(sDescripcion3, Len(sDescripcion3))

        lRetVal = SendSerialMessage()


        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else

                sMessage = Space(200)
                ' pago comes from field 5 and cambio from field 6, each parsed with CInt under the
                ' parse-or-zero rule.
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Try
                        pago = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        pago = 0
                    End Try
                Else
                    pago = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        cambio = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        cambio = 0
                    End Try
                Else
                    cambio = 0
                End If
                lRetVal = SUCCESS
            End If

        End If
        PagoCF = lRetVal

    End Function

    ''' <summary>
    ''' Closes the open fiscal document with command 10/6, parameter 1, sending three flag fields
    ''' each followed by an empty value. On a zero status it stores nif (field 5), montoTotal (field
    ''' 6) and cambio (field 7).
    ''' </summary>
    Public Function CerrarCF() As UInt32
        ' Retorna nif (35), montoTotal (10), Cambio(10)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(10) & Chr(6)
        ' Parameter value 1 is the second character, unlike the zero parameter of most commands.
        sMessage2 = Chr(0) & Chr(1)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' Flags "1", "2" and "3" each precede an empty field, and the six fields are always sent
        ' in this order.
        lRetVal = AddMessageField("1", 1) 'bandera de traducción (no acepta valor derecho.=0)
        lRetVal = AddMessageField("", 0) 'nombre-nif
        lRetVal = AddMessageField("2", 1) 'bandera de traducción
        lRetVal = AddMessageField("", 0) 'nombre-cliente
        lRetVal = AddMessageField("3", 1) 'bandera de traducción
        lRetVal = AddMessageField("", 0) 'nombre-cedula

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    nif = Mid(sMessage, 1, lMessageLength)
                Else
                    ' An empty nif stores the string "0".
                    nif = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        ' montoTotal goes through CInt; out-of-range or non-numeric text stores 0.
                        montoTotal = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        montoTotal = 0
                    End Try
                Else
                    montoTotal = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        cambio = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        cambio = 0
                    End Try
                Else
                    cambio = 0
                End If

                lRetVal = SUCCESS
            End If
        End If
        CerrarCF = lRetVal

    End Function
    ''' <summary>
    ''' Sends command 10/7 with no parameter. Returns SUCCESS, the detail code, 99999 or the link
    ''' error.
    ''' </summary>
    Public Function CancelarCF() As UInt32
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()

        sMessage1 = Chr(10) & Chr(7)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If
        CancelarCF = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 10/10 and, on a zero status, fills the infComprobante_ fields from answer
    ''' fields 5 to 25. Returns SUCCESS, the detail code, 99999 or the link error.
    ''' </summary>
    Public Function InformacionComprobanteFiscal() As UInt32
        ' Retorna infComprobante_nif (35 bytes), infComprobante_TipoDoc (valores c/U 2 bytes),
        ' infComprobante_TotalBruto (10 bytes), infComprobante_TotalNeto (10 bytes), infComprobante_TotalITBIS (10 bytes),
        ' infComprobante_CantItemConITBIS (3 bytes), infComprobante_CantItemExentos (3 bytes), infComprobante_ModoOperacion (35 bytes).

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()

        sMessage1 = Chr(10) & Chr(10)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes


        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then

            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else

                'Nif del cliente (35 bytes)
                sMessage = Space(150)
                ' The customer NIF is stored as text; an empty field gives "".
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    infComprobante_nif = Mid(sMessage, 1, lMessageLength)
                Else
                    infComprobante_nif = ""
                End If

                'Tipo de Documento (valores c/U 2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        ' CInt then narrowing to UInt16: values outside 0 to 65535, or non-numeric
                        ' text, store 0 through the Try.
                        infComprobante_TipoDoc = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_TipoDoc = 0
                    End Try
                Else
                    infComprobante_TipoDoc = 0
                End If

                'Total Bruto (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        ' Totals go through CLng into UInt32 under the parse-or-zero rule.
                        infComprobante_TotalBruto = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_TotalBruto = 0
                    End Try
                Else
                    infComprobante_TotalBruto = 0
                End If

                'Total Neto (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 8)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_TotalNeto = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_TotalNeto = 0
                    End Try
                Else
                    infComprobante_TotalNeto = 0
                End If

                'Total ITBIS (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 9)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_TotalITBIS = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_TotalITBIS = 0
                    End Try
                Else
                    infComprobante_TotalITBIS = 0
                End If

                'Cantidad de Items con ITBIS (3 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 10)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantItemConITBIS = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantItemConITBIS = 0
                    End Try
                Else
                    infComprobante_CantItemConITBIS = 0
                End If

                'Cantidad de Items Exentos (3 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 11)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantItemExentos = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantItemExentos = 0
                    End Try
                Else
                    infComprobante_CantItemExentos = 0
                End If


                'Modo de Operación (35 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 12)
                If lMessageLength > 0 Then
                    Try
                        ' Mode is stored as text: the Catch assigns "0", while an empty field
                        ' assigns "".
                        infComprobante_ModoOperacion = Mid(sMessage, 1, lMessageLength)
                    Catch ex As Exception
                        infComprobante_ModoOperacion = 0
                    End Try
                Else
                    infComprobante_ModoOperacion = ""
                End If

                'Cantidad de Descuentos y Recargos Aplicados (2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 13)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantDescRec = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantDescRec = 0
                    End Try
                Else
                    infComprobante_CantDescRec = 0
                End If

                'Cantidad de Decimales (2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 14)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantDecimales = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantDecimales = 0
                    End Try
                Else
                    infComprobante_CantDecimales = 0
                End If

                'Cantidad de Tasas de Impuesto (2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 15)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantTasasImpuesto = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantTasasImpuesto = 0
                    End Try
                Else
                    infComprobante_CantTasasImpuesto = 0
                End If

                'Monto Total Pagado (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 16)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_TotalPagado = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_TotalPagado = 0
                    End Try
                Else
                    infComprobante_TotalPagado = 0
                End If

                'Cantidad de Pagos (2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 17)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantPagos = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantPagos = 0
                    End Try
                Else
                    infComprobante_CantPagos = 0
                End If


                'Cambio (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 18)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_Cambio = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_Cambio = 0
                    End Try
                Else
                    infComprobante_Cambio = 0
                End If

                'Cantidad de Donaciones (2 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 19)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_CantDonaciones = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_CantDonaciones = 0
                    End Try
                Else
                    infComprobante_CantDonaciones = 0
                End If

                'Monto Ley (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 20)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_MontoLey = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_MontoLey = 0
                    End Try
                Else
                    infComprobante_MontoLey = 0
                End If

                'estado del comprobante (1 byte)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 21)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_Estado = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_Estado = 0
                    End Try
                Else
                    infComprobante_Estado = 0
                End If

                'Monto de descuentos por Item (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 22)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_MontoDescuentoItem = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_MontoDescuentoItem = 0
                    End Try
                Else
                    infComprobante_MontoDescuentoItem = 0
                End If

                'Monto de descuentos Globales(10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 23)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_MontoDescuentoGlobal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_MontoDescuentoGlobal = 0
                    End Try
                Else
                    infComprobante_MontoDescuentoGlobal = 0
                End If

                'Monto de recargos por Item (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 24)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_MontoRecargoItem = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_MontoRecargoItem = 0
                    End Try
                Else
                    infComprobante_MontoRecargoItem = 0
                End If

                'Monto de Recargos Globales (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 25)
                If lMessageLength > 0 Then
                    Try
                        infComprobante_MontoRecargoGlobal = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infComprobante_MontoRecargoGlobal = 0
                    End Try
                Else
                    infComprobante_MontoRecargoGlobal = 0
                End If
                '-----------------

                lRetVal = SUCCESS
            End If
        End If
        InformacionComprobanteFiscal = lRetVal
    End Function

    ''' <summary>
    ''' Sends command 10/12 and, on a zero status, fills the infPago_ fields. Fields 5 to 8 hold
    ''' totals, and amounts by payment form sit at the even field numbers from 10 to 28; the odd
    ''' fields between them are not read.
    ''' </summary>
    Public Function InformacionPago() As UInt32
        ' Retorna infPago_TotalPago (10 bytes), infPago_MontoDonaciones (10 bytes), infPago_MontoAPagar(10 bytes),
        ' infPago_MontoCambio (10 bytes), infPago_MontoEfectivo (10 bytes), infPago_MontoCheque (10 bytes),
        ' infPago_MontoTD (10 bytes), infPago_MontoTC (10 bytes), infPago_MontoCupon (10 bytes),
        ' infPago_MontoOtros_1 (10 bytes), infPago_MontoOtros_2 (10 bytes), infPago_MontoOtros_3 (10 bytes),
        ' infPago_MontoTP (10 bytes), infPago_MontoNC (10 bytes)

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()

        ' Command group 10, subcommand 12, with no parameter.
        sMessage1 = Chr(10) & Chr(12)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else

                'Monto total de pagos (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Try
                        ' The first two amounts use CInt and the rest use CLng; either way a
                        ' failed or out-of-range conversion to UInt32 stores 0.
                        infPago_TotalPago = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_TotalPago = 0
                    End Try
                Else
                    infPago_TotalPago = 0
                End If

                'Monto donaciones (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoDonaciones = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoDonaciones = 0
                    End Try
                Else
                    infPago_MontoDonaciones = 0
                End If

                'Monto a pagar (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoAPagar = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoAPagar = 0
                    End Try
                Else
                    infPago_MontoAPagar = 0
                End If

                'Monto cambio (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 8)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoCambio = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoCambio = 0
                    End Try
                Else
                    infPago_MontoCambio = 0
                End If

                'Monto Efectivo (10 bytes)
                sMessage = Space(150)
                ' From here on only even field numbers are read: 10, 12, 14 and so on up to 28.
                lRetVal = GetMessageField(sMessage, lMessageLength, 10)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoEfectivo = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoEfectivo = 0
                    End Try
                Else
                    infPago_MontoEfectivo = 0
                End If

                'Monto Cheque (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 12)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoCheque = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoCheque = 0
                    End Try
                Else
                    infPago_MontoCheque = 0
                End If

                'Cantidad de TC (10 bytes)
                sMessage = Space(150)
                ' Field 14 goes to infPago_MontoTC and field 16 to infPago_MontoTD, as the order
                ' of the reads shows.
                lRetVal = GetMessageField(sMessage, lMessageLength, 14)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoTC = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoTC = 0
                    End Try
                Else
                    infPago_MontoTC = 0
                End If

                'Monto TD (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 16)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoTD = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoTD = 0
                    End Try
                Else
                    infPago_MontoTD = 0
                End If

                'Cantidad de TP (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 18)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoTP = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoTP = 0
                    End Try
                Else
                    infPago_MontoTP = 0
                End If

                'Cantidad de Cupon (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 20)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoCupon = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoCupon = 0
                    End Try
                Else
                    infPago_MontoCupon = 0
                End If

                'Cantidad de MontoOtros_1 (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 22)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoOtros_1 = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoOtros_1 = 0
                    End Try
                Else
                    infPago_MontoOtros_1 = 0
                End If

                'Cantidad de MontoOtros_2 (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 24)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoOtros_2 = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoOtros_2 = 0
                    End Try
                Else
                    infPago_MontoOtros_2 = 0
                End If

                'Cantidad de MontoOtros_3 (10 bytes)
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 26)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoOtros_3 = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoOtros_3 = 0
                    End Try
                Else
                    infPago_MontoOtros_3 = 0
                End If

                'Cantidad de Notas de Credito (10 bytes)
                sMessage = Space(150)
                ' Credit notes come from field 28, the last field read.
                lRetVal = GetMessageField(sMessage, lMessageLength, 28)
                If lMessageLength > 0 Then
                    Try
                        infPago_MontoNC = CLng(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        infPago_MontoNC = 0
                    End Try
                Else
                    infPago_MontoNC = 0
                End If

                lRetVal = SUCCESS
            End If
        End If
        InformacionPago = lRetVal
    End Function

    ''' <summary>
    ''' Adds a donation with command 10/16, with iTipo in the parameter field and the description
    ''' and amount as data. On a zero status, field 5 is stored in cambio.
    ''' </summary>
    Public Function DonacionesCF(ByVal iTipo As UInt32, ByVal Descripcion As String, ByVal monto As UInt32) As UInt32
        ' iTipo ( {0,1,2,3,4} )
        ' sDescripcion (35 bytes)
        ' lMonto ( < 100% Sobre Subtotal Parcial )
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 10, subcommand 16.
        sMessage1 = Chr(10) & Chr(16)
        sMessage2 = Chr(0) & Chr(iTipo)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = AddMessageField(Descripcion, Len(Descripcion))
        lRetVal = AddMessageField(CStr(monto), Len(CStr(monto)))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    Try
                        cambio = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        cambio = 0
                    End Try
                Else
                    cambio = 0
                End If
                lRetVal = SUCCESS
            End If
        End If
        DonacionesCF = lRetVal
    End Function

    ''' <summary>
    ''' Prints a comment line with command 10/18, sending lineaComen as the only data field at its
    ''' own length.
    ''' </summary>
    Public Function LineaComentario(ByVal lineaComen As String) As UInt32
        ' Línas cometarios utilizadas para envío de leyendas menos de 35 octetos
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(10) & Chr(18)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        ' The text is sent as is; no length limit is applied here.
        lRetVal = AddMessageField(lineaComen, Len(lineaComen))

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If
        LineaComentario = lRetVal
    End Function

    ''' <summary>
    ''' Prints a comment line with command 10/18 like LineaComentario, but prefixes the text with
    ''' ESC ESC and either a style byte or a barcode descriptor. Style flags take precedence: if any
    ''' is set, only the three-byte style prefix is sent, even when m_bCodigoBarra is true.
    ''' </summary>
    Public Function LineaComentarioTextoEnriquecido(ByVal lineaComen As String, ByVal m_bNegrita As Boolean, ByVal m_bDobleAlto As Boolean, ByVal m_bDobleAncho As Boolean, ByVal m_bSubrayado As Boolean, ByVal m_bReducido As Boolean, ByVal m_bCodigoBarra As Boolean, ByVal nTipoCodigoBarra As UInt16, ByVal m_strAlto As String, ByVal m_nAncho As String, ByVal m_nImprime As UInt16) As UInt32
        ' Only bytes 0 to 7 of this array are used in building the prefix.
        Dim nCaracterEspecial(512) As Byte
        ' The prefix starts with two ESC bytes; byte 2 carries the style bits.
        nCaracterEspecial(0) = ESC
        nCaracterEspecial(1) = ESC

        If (m_bNegrita = True) Then

            ' Style bits combine with Or: bold 4, double height 8, double width 16, underline 32,
            ' reduced 64. Bold with underline gives 36.
            nCaracterEspecial(2) = nCaracterEspecial(2) Or 4
        End If

        If (m_bDobleAlto = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 8
        End If

        If (m_bDobleAncho = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 16
        End If

        If (m_bSubrayado = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 32
        End If

        If (m_bReducido = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 64
        End If

        If (m_bCodigoBarra = True) Then

            ' Barcode mode overwrites byte 2 with 128, discarding any style bits, and fills bytes
            ' 3 to 7 with type, height, width, print flag and position.
            nCaracterEspecial(2) = 128 'COLOCA EL CARACTER ESPECIAL PARA CODIGO DE BARRA

            nCaracterEspecial(3) = nTipoCodigoBarra   'COLOCA EL TIPO DE CODIGO DE BARRA

            ' CInt parses the height text, and the Byte assignment throws above 255. The width is
            ' stored as its value plus 1, so "2" becomes 3.
            nCaracterEspecial(4) = CInt(m_strAlto)     'COLOCA LA ALTURA DEL CODIGO DE BARRA

            nCaracterEspecial(5) = CInt(m_nAncho) + 1  'COLOCA EL ANCHO DEL CODIGO DE BARRA

            ' Adding 48 turns 0 or 1 into the digit characters "0" (48) or "1" (49).
            nCaracterEspecial(6) = m_nImprime + 48 'COLOCA SI IMPRIME O NO LOS CARACTERES EN CODIGO DE BARRA

            nCaracterEspecial(7) = 48             'COLOCA LA POSICION DE LOS CARACTERES DEL CODIGO DE BARRA

        End If

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As Int64
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(10) & Chr(18)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        If (m_bNegrita = True Or m_bDobleAlto = True Or m_bDobleAncho = True Or m_bSubrayado = True Or m_bReducido = True) Then

            ' With only bold and double width set, the prefix is Chr(27) & Chr(27) & Chr(20).
            sMessage2 = Chr(nCaracterEspecial(0)) & Chr(nCaracterEspecial(1)) & Chr(nCaracterEspecial(2))

        ElseIf (m_bCodigoBarra = True) Then

            ' Eight-byte barcode prefix: type 4, height "50", width "2" and print flag 1 give 27,
            ' 27, 128, 4, 50, 3, 49, 48.
            sMessage2 = Chr(nCaracterEspecial(0)) & Chr(nCaracterEspecial(1)) & Chr(nCaracterEspecial(2)) & Chr(nCaracterEspecial(3)) & Chr(nCaracterEspecial(4)) & Chr(nCaracterEspecial(5)) & Chr(nCaracterEspecial(6)) & Chr(nCaracterEspecial(7))

        Else

            ' With no flags set, the text goes without a prefix, as in LineaComentario.
            sMessage2 = ""

        End If

        ' sMessage2 has already been added as the parameter field; it is rebuilt here as prefix
        ' plus text for the data field.
        sMessage2 = sMessage2 + lineaComen

        lRetVal = AddMessageField(sMessage2, Len(sMessage2)) 'mismo longitud de antes + caracter especial

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If

        End If
        LineaComentarioTextoEnriquecido = lRetVal

    End Function

    ''' <summary>
    ''' Sends command 10/0x30 with parameter 1 and, on a zero status, stores nif, montoTotal and
    ''' cambio from fields 5, 6 and 7. UltimoCF_SinImpresion sends the same command with parameter
    ''' 0.
    ''' </summary>
    Public Function UltimoCF() As UInt32
        ' Retorna nif (35), montoTotal (10), Cambio(10)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        ' Command group 10, subcommand 0x30, with 1 as the second parameter character.
        sMessage1 = Chr(10) & Chr(&H30)
        sMessage2 = Chr(0) & Chr(1)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(200)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    nif = Mid(sMessage, 1, lMessageLength)
                Else
                    ' An empty nif stores the string "0" here.
                    nif = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        montoTotal = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        montoTotal = 0
                    End Try
                Else
                    montoTotal = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        cambio = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        cambio = 0
                    End Try
                Else
                    cambio = 0
                End If

                lRetVal = SUCCESS
            End If
        End If
        UltimoCF = lRetVal

    End Function

    ''' <summary>
    ''' Same as UltimoCF, except that the parameter character is 0 and an empty nif stores "".
    ''' </summary>
    Public Function UltimoCF_SinImpresion() As UInt32
        ' Retorna nif (35), montoTotal (10), Cambio(10)
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(10) & Chr(&H30)
        ' The parameter character is 0, the only difference in the message from UltimoCF.
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            Else
                sMessage = Space(200)
                lRetVal = GetMessageField(sMessage, lMessageLength, 5)
                If lMessageLength > 0 Then
                    nif = Mid(sMessage, 1, lMessageLength)
                Else
                    nif = ""
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 6)
                If lMessageLength > 0 Then
                    Try
                        montoTotal = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        montoTotal = 0
                    End Try
                Else
                    montoTotal = 0
                End If
                lRetVal = GetMessageField(sMessage, lMessageLength, 7)
                If lMessageLength > 0 Then
                    Try
                        cambio = CInt(Mid(sMessage, 1, lMessageLength))
                    Catch ex As Exception
                        cambio = 0
                    End Try
                Else
                    cambio = 0
                End If

                lRetVal = SUCCESS
            End If
        End If
        UltimoCF_SinImpresion = lRetVal

    End Function

    ''' <summary>
    ''' Opens a non-fiscal document with command 14/1 and no data. Returns SUCCESS, the detail code,
    ''' 99999 or the link error.
    ''' </summary>
    Public Function AbrirDNF() As UInt32

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command group 14, subcommand 1.
        sMessage1 = Chr(14) & Chr(1)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        lRetVal = SendSerialMessage()
        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE

        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        AbrirDNF = lRetVal

    End Function

    ''' <summary>
    ''' Adds one text line to the non-fiscal document with command 14/2, sent at its own length.
    ''' </summary>
    Public Function LineaDNF(ByVal sLinea As String) As UInt32

        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        ' Command 14/2, the same code LineaDNF_TextoEnriquecido uses.
        sMessage1 = Chr(14) & Chr(2)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes
        lRetVal = AddMessageField(sLinea, Len(sLinea))

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        LineaDNF = lRetVal

    End Function

    ''' <summary>
    ''' Non-fiscal counterpart of LineaComentarioTextoEnriquecido, with the same prefix rules and
    ''' byte values, sent with command 14/2 as in LineaDNF.
    ''' </summary>
    Public Function LineaDNF_TextoEnriquecido(ByVal sLinea As String, ByVal m_bNegrita As Boolean, ByVal m_bDobleAlto As Boolean, ByVal m_bDobleAncho As Boolean, ByVal m_bSubrayado As Boolean, ByVal m_bReducido As Boolean, ByVal m_bCodigoBarra As Boolean, ByVal nTipoCodigoBarra As UInt16, ByVal m_strAlto As String, ByVal m_nAncho As String, ByVal m_nImprime As UInt16) As UInt32

        ' Same prefix buffer as the comment-line version: ESC ESC, a style byte, then barcode
        ' bytes 3 to 7.
        Dim nCaracterEspecial(512) As Byte
        nCaracterEspecial(0) = ESC
        nCaracterEspecial(1) = ESC

        If (m_bNegrita = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 4
        End If

        If (m_bDobleAlto = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 8
        End If

        If (m_bDobleAncho = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 16
        End If

        If (m_bSubrayado = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 32
        End If

        If (m_bReducido = True) Then

            nCaracterEspecial(2) = nCaracterEspecial(2) Or 64
        End If

        If (m_bCodigoBarra = True) Then

            ' The barcode marker overrides the style bits in byte 2.
            nCaracterEspecial(2) = 128 'COLOCA EL CARACTER ESPECIAL PARA CODIGO DE BARRA

            nCaracterEspecial(3) = nTipoCodigoBarra   'COLOCA EL TIPO DE CODIGO DE BARRA

            nCaracterEspecial(4) = CInt(m_strAlto)     'COLOCA LA ALTURA DEL CODIGO DE BARRA

            nCaracterEspecial(5) = CInt(m_nAncho) + 1  'COLOCA EL ANCHO DEL CODIGO DE BARRA

            nCaracterEspecial(6) = m_nImprime + 48 'COLOCA SI IMPRIME O NO LOS CARACTERES EN CODIGO DE BARRA

            nCaracterEspecial(7) = 48             'COLOCA LA POSICION DE LOS CARACTERES DEL CODIGO DE BARRA

        End If


        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32

        PurgeMessage()
        sMessage1 = Chr(14) & Chr(2)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes

        ' Style flags win over the barcode flag here as well.
        If (m_bNegrita = True Or m_bDobleAlto = True Or m_bDobleAncho = True Or m_bSubrayado = True Or m_bReducido = True) Then

            sMessage2 = Chr(nCaracterEspecial(0)) & Chr(nCaracterEspecial(1)) & Chr(nCaracterEspecial(2))

        ElseIf (m_bCodigoBarra = True) Then

            sMessage2 = Chr(nCaracterEspecial(0)) & Chr(nCaracterEspecial(1)) & Chr(nCaracterEspecial(2)) & Chr(nCaracterEspecial(3)) & Chr(nCaracterEspecial(4)) & Chr(nCaracterEspecial(5)) & Chr(nCaracterEspecial(6)) & Chr(nCaracterEspecial(7))

        Else

            sMessage2 = ""

        End If

        ' The parameter field was already added; sMessage2 is reused for prefix plus line.
        sMessage2 = sMessage2 + sLinea

        lRetVal = AddMessageField(sMessage2, Len(sMessage2)) 'mismo longitud de antes + caracter especial

        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        LineaDNF_TextoEnriquecido = lRetVal

    End Function

    ''' <summary>
    ''' Closes the non-fiscal document with command 14/6 and a zero parameter, the same message
    ''' CerrarDNF_2(0) sends.
    ''' </summary>
    Public Function CerrarDNF() As UInt32
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(14) & Chr(6)
        sMessage2 = Chr(0) & Chr(0)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes


        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        CerrarDNF = lRetVal

    End Function


    ''' <summary>
    ''' Closes the non-fiscal document with command 14/6, putting iCortarPapel in the second
    ''' parameter character; CerrarDNF is the case where that value is 0.
    ''' </summary>
    Public Function CerrarDNF_2(ByVal iCortarPapel As UInt32) As UInt32
        Dim mypByte() As Byte
        Dim sMessage As String
        Dim sMessage1 As String
        Dim sMessage2 As String
        Dim lMessageLength As UInt32
        Dim lRetVal As UInt32


        PurgeMessage()
        sMessage1 = Chr(14) & Chr(6)
        ' iCortarPapel occupies the second parameter character.
        sMessage2 = Chr(0) & Chr(iCortarPapel)

        lRetVal = AddMessageField(sMessage1, 2) 'secuencia de escape
        lRetVal = AddMessageField(sMessage2, 2) 'length en 2 bytes


        lRetVal = SendSerialMessage()

        Do
            lRetVal = GetCommunicationState()
        Loop While lRetVal = IDLE


        lRetVal = GetLastCommError()
        If lRetVal = SUCCESS Then
            sMessage = Space(150)
            lRetVal = GetMessageField(sMessage, lMessageLength, 3)
            mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            If lMessageLength > 0 Then
                lRetVal = mypByte(0) * 256 + mypByte(2)
            Else
                lRetVal = 99999
            End If
            If lRetVal <> SUCCESS Then
                sMessage = Space(150)
                lRetVal = GetMessageField(sMessage, lMessageLength, 4)
                mypByte = System.Text.Encoding.Unicode.GetBytes(sMessage)
                If lMessageLength > 0 Then
                    lRetVal = mypByte(0) * 256 + mypByte(2)
                End If
            End If
        End If
        CerrarDNF_2 = lRetVal

    End Function

    ''' <summary>
    ''' Opens serial port numPuerto at a fixed 9600 baud and returns the library's result unchanged.
    ''' </summary>
    Public Function AbrirPuerto(ByVal numPuerto As UInt16) As UInt32
        AbrirPuerto = OpenSerialPort(numPuerto, 9600)
    End Function

    ''' <summary>
    ''' Closes the port opened by AbrirPuerto and returns the library's result.
    ''' </summary>
    Public Function CerrarPuerto() As UInt32
        CerrarPuerto = CloseSerialPort()
    End Function


    ''' <summary>
    ''' Returns Fletcher16 over sparam_1 only when sparam_2 equals the key literal that
    ''' ConfigDatosFiscalizacion passes. For any other key, lRetVal keeps its default of 0, so 0 is
    ''' returned.
    ''' </summary>
    Private Function Fletcher16_Comand(ByVal sparam_1 As String, ByVal sparam_2 As String) As UInt16
        Dim lRetVal As UInt32

        If sparam_2 = "<CHECKSUM_KEY>" Then
            ' The full string length is used as the checksum length, and the key is passed through
            ' unchanged.
            lRetVal = Fletcher16(sparam_1, sparam_1.Length, sparam_2)
        End If

        Return lRetVal
    End Function

End Class
