''' <summary>
''' Stand-in for the fiscal printer behind vmaxfpi.dll: a plain in-memory printer, one per process,
''' that answers the requests VmaxComClass sends as ../shared/printer-standin.md describes. What it
''' prints goes as text lines to the file that VMAXFPI_PAPER names, or else to standard output.
''' </summary>
Friend Module Printer

    Private Class Refusal
        Inherits Exception
        Public ReadOnly Code As Integer
        Public Sub New(ByVal code As Integer)
            Me.Code = code
        End Sub
    End Class

    ''' <summary>A fiscal receipt: amounts in cents, Paid by payment method 1 to 10.</summary>
    Private Class Receipt
        Public Nif As String = ""
        Public Type As Integer
        Public State As Integer
        Public Sales, ItemDiscounts, ItemSurcharges, GlobalDiscounts, GlobalSurcharges, Itbis, Donations As Long
        Public ItemsTaxed, ItemsExempt, DiscountsApplied, Payments, DonationCount As Integer
        Public Rates As New HashSet(Of Long)
        Public Paid(10) As Long
        Public Day As Day

        Public Function Net() As Long
            Return Sales - ItemDiscounts + ItemSurcharges - GlobalDiscounts + GlobalSurcharges
        End Function

        Public Function Due() As Long
            Return Net() + Itbis + Donations
        End Function

        Public Function TotalPaid() As Long
            Return Paid.Sum()
        End Function

        Public Function Change() As Long
            Return Math.Max(0, TotalPaid() - Due())
        End Function
    End Class

    ''' <summary>
    ''' A fiscal day: Net and Itbis by receipt group (sales to final consumer and fiscal credit,
    ''' credit notes to each); ZDate and ZTime once its Z is made.
    ''' </summary>
    Private Class Day
        Public OpenDate, OpenTime, ZDate, ZTime As String
        Public Number, Fiscal, NonFiscal, Cancelled As Integer
        Public FirstNif As String = ""
        Public LastNif As String = ""
        Public Net(3), Itbis(3) As Long
        Public Discounts, Donations, Paid As Long
    End Class

    Private Const UNKNOWN_COMMAND As Integer = &H101
    Private Const REFUSED_VALUE As Integer = &H102
    Private Const DOCUMENT_OPEN As Integer = &H201
    Private Const NOT_OPEN As Integer = &H202

    Private ReadOnly receiptNames() As String = {"FACTURA PARA CONSUMIDOR FINAL", "FACTURA CON VALOR FISCAL",
                                                 "NOTA DE CREDITO A CONSUMIDOR FINAL", "NOTA DE CREDITO CON VALOR FISCAL"}
    Private ReadOnly paymentNames() As String = {"EFECTIVO", "CHEQUE", "TARJETA DE CREDITO", "TARJETA DE DEBITO", "TP",
                                                 "CUPON", "OTROS 1", "OTROS 2", "OTROS 3", "NOTA DE CREDITO"}

    Private ReadOnly serial As String = "VMX0001234567"
    Private ReadOnly inventory As String = "INV-2026-000042"
    Private businessName As String = "COMERCIAL EL EJEMPLO SRL"
    Private rnc As String = "10100000001"
    Private itbis() As String = {"18", "16", "08", "00", "00", "00", "00", "00", "00", "00"}
    Private header() As String = {"", "", "", ""}
    Private footer() As String = {"", "", "", ""}
    Private mode As Integer
    Private openDocument As Integer
    Private clockOffset As TimeSpan
    Private current As Receipt
    Private lastClosed As Receipt
    Private nextNif As Integer = 1
    Private nonFiscalIssued As Integer
    Private ReadOnly closings As New List(Of Day)
    Private ReadOnly transactions As New List(Of Receipt)
    Private today As Day = NewDay()
    Private report As Queue(Of Object)
    Private reportNext As Integer
    Private request As List(Of String)
    Private data As List(Of String)

    ''' <summary>Runs one request and returns the reply's fields, from field 1.</summary>
    Friend Function Answer(ByVal message As List(Of String)) As List(Of String)
        request = message
        data = New List(Of String)
        Dim code As Integer = 0
        Try
            Dim command As String = Field(1).PadRight(2, Chr(0))
            Execute(Asc(command(0)) * 256 + Asc(command(1)))
        Catch r As Refusal
            code = r.Code
            data.Clear()
        End Try
        Dim result As String = Chr(code \ 256) & Chr(code Mod 256)
        Dim reply As New List(Of String) From {Chr(0) & Chr(0), Chr(&HC0 + mode) & Chr(openDocument), result, result}
        reply.AddRange(data)
        Return reply
    End Function

    Private Sub Execute(ByVal command As Integer)
        Select Case command
            Case &H1
            Case &H20A
                Put(5, "48")
                Put(6, "214")
                Put(7, "1")
                Put(8, "0")
                Put(10, "VMX-T80")
                Put(11, "Stand-in thermal printer")
                Put(12, closings.Count)
                Put(13, transactions.Count)
                Put(14, nonFiscalIssued)
            Case &H402
                Put(5, serial)
                Put(6, inventory)
            Case &H501
                Dim time As DateTime
                If Not DateTime.TryParseExact(Field(3) & Field(4), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then
                    Throw New Refusal(REFUSED_VALUE)
                End If
                clockOffset = time - DateTime.Now
            Case &H502
                Dim time As DateTime = Clock()
                Put(5, time.ToString("yyyyMMdd"))
                Put(6, time.ToString("HHmmss"))
            Case &H503
                Dim text As String = Field(3) & Field(4) & inventory
                If Field(18) <> Format(Library.Fletcher16(text, Len(text), ""), "00000") Then Throw New Refusal(&H301)
                businessName = Field(3)
                rnc = Field(4)
                For i As Integer = 0 To 9
                    itbis(i) = Field(8 + i)
                Next
            Case &H507
                Put(5, businessName)
                Put(6, rnc)
                For i As Integer = 0 To 9
                    Put(11 + i, itbis(i))
                Next
            Case &H508
                header(Line()) = Field(4)
            Case &H509
                Put(5, header(Line()))
            Case &H50A
                footer(Line()) = Field(4)
            Case &H50B
                Put(5, footer(Line()))
            Case &H5F0
                If Field(3) <> "0" AndAlso Field(3) <> "1" Then Throw New Refusal(REFUSED_VALUE)
                mode = CInt(Field(3))
            Case &H701
                Dim count As String = ""
                For Each c As Char In Field(3)
                    If Not Char.IsDigit(c) Then Exit For
                    count &= c
                Next
                If count = "" OrElse CInt(count) > 25 Then Throw New Refusal(REFUSED_VALUE)
                For i As Integer = 1 To CInt(count)
                    Print("")
                Next
            Case &H707
                Dim drawer As Integer = OptionByte()
                If drawer <> 1 AndAlso drawer <> 2 Then Throw New Refusal(REFUSED_VALUE)
                Print("[drawer " & drawer & " opened]")
            Case &H801
                If openDocument <> 0 Then Throw New Refusal(DOCUMENT_OPEN)
                Dim time As DateTime = Clock()
                today.ZDate = time.ToString("yyyyMMdd")
                today.ZTime = time.ToString("HHmmss")
                closings.Add(today)
                PrintDay("REPORTE Z " & today.Number, today)
                Put(5, today.Number)
                today = NewDay()
            Case &H805
                PrintDay("REPORTE X", today)
            Case &H80A
                Put(5, today.OpenDate)
                Put(6, today.OpenTime)
                Put(7, today.Number)
                Put(8, today.Fiscal)
                Put(9, today.NonFiscal)
                Put(10, today.Cancelled)
                Put(11, today.FirstNif)
                Put(12, today.LastNif)
                For group As Integer = 0 To 3
                    Put(13 + 2 * group, today.Net(group))
                    Put(14 + 2 * group, today.Itbis(group))
                Next
                Put(21, today.Discounts)
                Put(26, today.Donations)
            Case &H901, &H902, &H951, &H952
                Dim byDate As Boolean = (command And 1) = 1
                Dim low As Long = If(byDate, DateNumber(3), Number(3))
                Dim high As Long = If(byDate, DateNumber(4), Number(4))
                If low > high Then Throw New Refusal(REFUSED_VALUE)
                Dim within As Func(Of String, Integer, Boolean) =
                    Function(dayDate, number)
                        Dim key As Long = If(byDate, CLng(dayDate), number)
                        Return low <= key AndAlso key <= high
                    End Function
                If command < &H950 Then
                    report = New Queue(Of Object)(closings.Where(Function(d) within(d.ZDate, d.Number)))
                    reportNext = &H920
                    Print("REPORTE DE CIERRES Z " & low & " - " & high)
                Else
                    report = New Queue(Of Object)(transactions.Where(Function(r) within(r.Day.OpenDate, r.Day.Number)))
                    reportNext = &H970
                    Print("REPORTE DE TRANSACCIONES " & low & " - " & high)
                End If
                Put(5, report.Count)
            Case &H920, &H970
                If reportNext <> command OrElse report.Count = 0 Then Throw New Refusal(NOT_OPEN)
                If command = &H920 Then
                    Dim d As Day = report.Dequeue()
                    PrintDay("CIERRE Z " & d.Number & "  " & d.ZDate & " " & d.ZTime, d)
                    Put(5, d.Number)
                    Put(6, d.ZDate)
                    Put(35, d.Paid)
                Else
                    Dim r As Receipt = report.Dequeue()
                    Print("NIF " & r.Nif & "  " & r.Day.OpenDate & "  Z " & r.Day.Number & "  " & Money(r.Due()))
                End If
            Case &H921, &H971
                If reportNext <> command - 1 Then Throw New Refusal(NOT_OPEN)
                reportNext = 0
                Print("FIN DEL REPORTE")
            Case &HA01
                If openDocument <> 0 Then Throw New Refusal(DOCUMENT_OPEN)
                Dim type As Integer = OptionByte() And 63
                If type > 7 Then Throw New Refusal(REFUSED_VALUE)
                current = New Receipt With {.Nif = Format(nextNif, "00000000"), .Type = type, .State = 1}
                nextNif += 1
                If today.FirstNif = "" Then today.FirstNif = current.Nif
                today.LastNif = current.Nif
                openDocument = 1
                PrintLines(header)
                Print(receiptNames(type Mod 4) & If(Asc(Field(2)(0)) = 1, " (OFF-LINE)", ""))
                Print("NIF " & current.Nif & "  NCF " & Field(7))
                PrintLines({Field(8), Field(9), Field(10)})
            Case &HA02
                Dim r As Receipt = OpenReceipt()
                Dim quantity As Long = Number(13)
                Dim price As Long = Number(14)
                Dim amount As Long = quantity * price
                Dim rate As Long = Number(15)
                If rate > 999 Then Throw New Refusal(REFUSED_VALUE)
                Dim tax As Long = (amount * rate + 500) \ 1000
                Select Case OptionByte()
                    Case 1
                        r.ItemDiscounts += amount
                        r.Itbis -= tax
                        r.DiscountsApplied += 1
                    Case 2
                        r.ItemSurcharges += amount
                        r.Itbis += tax
                        r.DiscountsApplied += 1
                    Case Else
                        r.Sales += amount
                        r.Itbis += tax
                        If rate = 0 Then
                            r.ItemsExempt += 1
                        Else
                            r.ItemsTaxed += 1
                            r.Rates.Add(rate)
                        End If
                End Select
                PrintLines(request.Skip(2).Take(10))
                Print(quantity & " x " & Money(price) & "  " & Money(amount) & If(OptionByte() = 1, "-", ""))
            Case &HA03
                Put(5, OpenReceipt().Due())
            Case &HA04
                Dim r As Receipt = OpenReceipt()
                Dim amount As Long = Number(4)
                Select Case OptionByte()
                    Case 0
                        If amount >= r.Due() Then Throw New Refusal(REFUSED_VALUE)
                        r.GlobalDiscounts += amount
                    Case 1
                        r.GlobalSurcharges += amount
                    Case Else
                        Throw New Refusal(REFUSED_VALUE)
                End Select
                r.DiscountsApplied += 1
                Print(Field(3) & "  " & If(OptionByte() = 0, "-", "+") & Money(amount))
                Put(5, r.Due())
            Case &HA05
                Dim r As Receipt = OpenReceipt()
                Dim method As Integer = Array.IndexOf({"001", "002", "003", "004", "005", "006", "007", "008", "009", "010"}, Field(3)) + 1
                If method = 0 Then Throw New Refusal(REFUSED_VALUE)
                Dim amount As Long = Number(4)
                r.Paid(method) += amount
                r.Payments += 1
                Print(paymentNames(method - 1) & "  " & Money(amount))
                PrintLines({Field(5), Field(6), Field(7)})
                Put(5, r.TotalPaid())
                Put(6, r.Change())
            Case &HA06
                Dim r As Receipt = OpenReceipt()
                If r.TotalPaid() < r.Due() Then Throw New Refusal(&H203)
                r.State = 2
                openDocument = 0
                lastClosed = r
                today.Fiscal += 1
                today.Net(r.Type Mod 4) += r.Net()
                today.Itbis(r.Type Mod 4) += r.Itbis
                today.Discounts += r.ItemDiscounts + r.GlobalDiscounts
                today.Donations += r.Donations
                today.Paid += r.TotalPaid()
                r.Day = today
                transactions.Add(r)
                PrintTotals(r)
                PrintLines(footer)
                Put(5, r.Nif)
                Put(6, r.Due())
                Put(7, r.Change())
            Case &HA07
                OpenReceipt().State = 3
                openDocument = 0
                today.Cancelled += 1
                Print("*** CANCELADO ***")
            Case &HA0A
                Dim r As Receipt = If(current, New Receipt)
                Put(5, r.Nif)
                Put(6, r.Type)
                Put(7, r.Sales)
                Put(8, r.Net())
                Put(9, r.Itbis)
                Put(10, r.ItemsTaxed)
                Put(11, r.ItemsExempt)
                Put(12, mode)
                Put(13, r.DiscountsApplied)
                Put(14, "2")
                Put(15, r.Rates.Count)
                Put(16, r.TotalPaid())
                Put(17, r.Payments)
                Put(18, r.Change())
                Put(19, r.DonationCount)
                Put(21, r.State)
                Put(22, r.ItemDiscounts)
                Put(23, r.GlobalDiscounts)
                Put(24, r.ItemSurcharges)
                Put(25, r.GlobalSurcharges)
            Case &HA0C
                Dim r As Receipt = If(current, New Receipt)
                Put(5, r.TotalPaid())
                Put(6, r.Donations)
                Put(7, r.Due())
                Put(8, r.Change())
                For method As Integer = 1 To 10
                    Put(8 + 2 * method, r.Paid(method))
                Next
            Case &HA10
                Dim r As Receipt = OpenReceipt()
                Dim amount As Long = Number(4)
                r.Donations += amount
                r.DonationCount += 1
                Print(Field(3) & "  " & Money(amount))
                Put(5, r.Change())
            Case &HA12
                OpenReceipt()
                Print(Field(3))
            Case &HA30
                If lastClosed Is Nothing Then Throw New Refusal(NOT_OPEN)
                If OptionByte() = 1 Then
                    Print("COPIA  NIF " & lastClosed.Nif)
                    PrintTotals(lastClosed)
                End If
                Put(5, lastClosed.Nif)
                Put(6, lastClosed.Due())
                Put(7, lastClosed.Change())
            Case &HE01
                If openDocument <> 0 Then Throw New Refusal(DOCUMENT_OPEN)
                openDocument = 2
                Print("DOCUMENTO NO FISCAL")
            Case &HE02
                If openDocument <> 2 Then Throw New Refusal(NOT_OPEN)
                Print(Field(3))
            Case &HE06
                If openDocument <> 2 Then Throw New Refusal(NOT_OPEN)
                openDocument = 0
                today.NonFiscal += 1
                nonFiscalIssued += 1
                If OptionByte() = 1 Then Print("[paper cut]")
            Case Else
                Throw New Refusal(UNKNOWN_COMMAND)
        End Select
    End Sub

    ''' <summary>Request field n, from 1; "" where the request has none.</summary>
    Private Function Field(ByVal n As Integer) As String
        Return If(n <= request.Count, request(n - 1), "")
    End Function

    ''' <summary>Request field n as a whole number: digits only, else the value is refused.</summary>
    Private Function Number(ByVal n As Integer) As Long
        Dim value As Long
        If Not Long.TryParse(Field(n), NumberStyles.None, CultureInfo.InvariantCulture, value) Then Throw New Refusal(REFUSED_VALUE)
        Return value
    End Function

    ''' <summary>Request field n as a date "aaaammdd", else the value is refused.</summary>
    Private Function DateNumber(ByVal n As Integer) As Long
        Dim value As DateTime
        If Not DateTime.TryParseExact(Field(n), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Throw New Refusal(REFUSED_VALUE)
        Return CLng(Field(n))
    End Function

    ''' <summary>The open receipt; a command that needs one is refused without it.</summary>
    Private Function OpenReceipt() As Receipt
        If openDocument <> 1 Then Throw New Refusal(NOT_OPEN)
        Return current
    End Function

    ''' <summary>The second byte of field 2, which carries a command's type or option.</summary>
    Private Function OptionByte() As Integer
        Return Asc(Field(2).PadRight(2, Chr(0))(1))
    End Function

    ''' <summary>A header or footer line number from field 3, "1" to "4", as an index.</summary>
    Private Function Line() As Integer
        Dim n As Integer = Array.IndexOf({"1", "2", "3", "4"}, Field(3))
        If n < 0 Then Throw New Refusal(REFUSED_VALUE)
        Return n
    End Function

    ''' <summary>Sets reply data field n (from 5), leaving any skipped field empty.</summary>
    Private Sub Put(ByVal n As Integer, ByVal value As Object)
        While data.Count < n - 4
            data.Add("")
        End While
        data(n - 5) = CStr(value)
    End Sub

    Private Function Money(ByVal cents As Long) As String
        Return (cents / 100).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A new day, opened now, that will get the next Z number.</summary>
    Private Function NewDay() As Day
        Dim time As DateTime = Clock()
        Return New Day With {.OpenDate = time.ToString("yyyyMMdd"), .OpenTime = time.ToString("HHmmss"), .Number = closings.Count + 1}
    End Function

    Private Sub PrintDay(ByVal title As String, ByVal d As Day)
        Print(title)
        Print("JORNADA " & d.OpenDate & " " & d.OpenTime & "  NIF " & d.FirstNif & " - " & d.LastNif)
        Print("DOCUMENTOS FISCALES " & d.Fiscal & "  NO FISCALES " & d.NonFiscal & "  CANCELADOS " & d.Cancelled)
        For group As Integer = 0 To 3
            Print(receiptNames(group) & "  " & Money(d.Net(group)) & "  ITBIS " & Money(d.Itbis(group)))
        Next
        Print("DESCUENTOS " & Money(d.Discounts) & "  DONACIONES " & Money(d.Donations) & "  PAGADO " & Money(d.Paid))
    End Sub

    Private Sub PrintTotals(ByVal r As Receipt)
        Print("SUBTOTAL  " & Money(r.Net()))
        Print("ITBIS  " & Money(r.Itbis))
        Print("TOTAL  " & Money(r.Due()))
        Print("CAMBIO  " & Money(r.Change()))
    End Sub

    ''' <summary>Prints the lines that hold text; an empty line or a line of Chr(255) is not printed.</summary>
    Private Sub PrintLines(ByVal lines As IEnumerable(Of String))
        For Each text As String In lines
            If text.Trim(" "c, Chr(0), Chr(255)) <> "" Then Print(text)
        Next
    End Sub

    Private Function Clock() As DateTime
        Return DateTime.Now + clockOffset
    End Function

    ''' <summary>
    ''' Prints one line. A line that starts with Chr(27) Chr(27) carries a style (3 bytes) or a
    ''' barcode (8 bytes, third byte 128); the paper shows those bytes' values in brackets.
    ''' </summary>
    Private Sub Print(ByVal text As String)
        If text.StartsWith(Chr(27) & Chr(27)) AndAlso text.Length > 2 Then
            Dim n As Integer = Math.Min(If(Asc(text(2)) = 128, 8, 3), text.Length)
            Dim bytes As New List(Of String)
            For Each c As Char In text.Substring(0, n)
                bytes.Add(CStr(Asc(c)))
            Next
            text = "[" & String.Join(" ", bytes) & "]" & text.Substring(n)
        End If
        Dim paper As String = Environment.GetEnvironmentVariable("VMAXFPI_PAPER")
        If String.IsNullOrEmpty(paper) Then
            Console.WriteLine(text)
        Else
            IO.File.AppendAllText(paper, text & vbLf)
        End If
    End Sub

End Module
