Imports System.Globalization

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

    Private Const UNKNOWN_COMMAND As Integer = &H101
    Private Const REFUSED_VALUE As Integer = &H102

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
                Put(5, Clock().ToString("yyyyMMdd"))
                Put(6, Clock().ToString("HHmmss"))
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
            Case Else
                Throw New Refusal(UNKNOWN_COMMAND)
        End Select
    End Sub

    ''' <summary>Request field n, from 1; "" where the request has none.</summary>
    Private Function Field(ByVal n As Integer) As String
        Return If(n <= request.Count, request(n - 1), "")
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
    Private Sub Put(ByVal n As Integer, ByVal value As String)
        While data.Count < n - 4
            data.Add("")
        End While
        data(n - 5) = value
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
