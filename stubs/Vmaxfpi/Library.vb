''' <summary>
''' Stand-in for vmaxfpi.dll, the printer's communication library: the ten members that
''' VmaxComClass declares, with the same names and signatures. The serial line is replaced by a
''' direct call to the stand-in printer in Printer.vb; one character is one byte of the line.
''' </summary>
Public Module Library

    Private Const API_VERSION As String = "VMAXFPI stand-in 1.0"
    Private portOpen As Boolean
    Private message As New List(Of String)
    Private reply As New List(Of String)
    Private commResult As UInt32 = 1

    Public Sub GetApiVersion(ByRef szVersion As String)
        Mid(szVersion, 1) = API_VERSION
    End Sub

    ''' <summary>The printer is on port 1; any other port has no printer and gives comm error 1.</summary>
    Public Function OpenSerialPort(ByVal iSerialPort As UInt16, ByVal lBaudRate As UInt32) As UInt32
        If iSerialPort <> 1 Then Return 1
        portOpen = True
        Return 0
    End Function

    Public Function CloseSerialPort() As UInt32
        portOpen = False
        Return 0
    End Function

    Public Sub PurgeMessage()
        message.Clear()
    End Sub

    ''' <summary>Appends the first lFieldLength characters of szField, padded with Chr(0).</summary>
    Public Function AddMessageField(ByRef szField As String, ByVal lFieldLength As UInt32) As UInt32
        message.Add(Left(szField, lFieldLength).PadRight(lFieldLength, Chr(0)))
        Return 0
    End Function

    ''' <summary>The exchange is synchronous: the reply is kept, and the message is emptied.</summary>
    Public Function SendSerialMessage() As UInt32
        If portOpen Then
            reply = Printer.Answer(message)
            commResult = 0
        Else
            reply = New List(Of String)
            commResult = 1
        End If
        message = New List(Of String)
        Return commResult
    End Function

    Public Function GetCommunicationState() As UInt32
        Return commResult
    End Function

    Public Function GetLastCommError() As UInt32
        Return commResult
    End Function

    ''' <summary>Writes reply field lAnswerField (from 1) at the start of szField.</summary>
    Public Function GetMessageField(ByRef szField As String, ByRef lFieldLength As UInt32, ByVal lAnswerField As UInt32) As UInt32
        If lAnswerField < 1 OrElse lAnswerField > reply.Count Then
            lFieldLength = 0
            Return 1
        End If
        Dim field As String = reply(lAnswerField - 1)
        If field <> "" Then Mid(szField, 1) = field
        lFieldLength = Len(field)
        Return 0
    End Function

    ''' <summary>Fletcher-16 over the bytes of the first lFieldLength characters; parm is not used.</summary>
    Public Function Fletcher16(ByRef szField As String, ByVal lFieldLength As UInt32, ByRef parm As String) As UInt16
        Dim sum1 As Integer = 0
        Dim sum2 As Integer = 0
        For Each c As Char In Left(szField, lFieldLength)
            sum1 = (sum1 + Asc(c)) Mod 255
            sum2 = (sum2 + sum1) Mod 255
        Next
        Return sum2 * 256 + sum1
    End Function

End Module
