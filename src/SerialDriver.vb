' Sends short text commands over one shared MSComm serial port to addressed boards and, for status
' requests, reads the reply back from the same port. PortConnect must open the port first, since
' every other method writes to it without checking. Each command builds an "@" frame from the
' board address, a command letter and a channel, writes it, and then blocks the calling thread for
' the given number of milliseconds. Any runtime error is caught and turned into "ERR"; otherwise
' "OK" is returned, which only means the write raised no error.
Imports System
Imports System.Threading

Public Class SerialDriver

    ''' <summary>
    ''' Only serial port object, shared by every method, so all calls on one SerialDriver go
    ''' through one port.
    ''' </summary>
    Private COMPort As New MSCommLib.MSComm

    Public Function PortConnect(ByVal PortNumber As Integer) As String

        On Error GoTo ERR_END

        With COMPort
            .CommPort = PortNumber
            ' Fixed line format of 9600 baud, no parity, 8 data bits and 1 stop bit, with no
            ' handshaking and text-mode input.
            .Settings = "9600,N,8,1"
            .Handshaking = 0
            .InputMode = 0
            ' Opening is skipped when the port is already open, but the settings above are
            ' still assigned first.
            If .PortOpen = False Then
                .PortOpen = True
            End If
        End With

        PortConnect = "OK"

        Exit Function
ERR_END:
        PortConnect = "ERR"

    End Function

    Public Function PortClose() As String

        ' Resume Next skips any error from closing, so ERR_END is never reached and the
        ' function returns "OK" even when closing fails.
        On Error Resume Next

        COMPort.PortOpen = False

        PortClose = "OK"

        Exit Function
ERR_END:
        PortClose = "ERR"

    End Function

    Public Function TurnOn(ByVal BoardAddress As Integer, ByVal ChannelNumber As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        ' For BoardAddress 1 and ChannelNumber 3 this builds "@1 N3" followed by a carriage
        ' return.
        outgoing = "@" & BoardAddress & Space(1) & "N" & ChannelNumber & vbCr

        COMPort.Output = outgoing

        ' Blocks the caller for the whole wait, even though nothing is read back here.
        Thread.Sleep(MilliSecondWait)

        TurnOn = "OK"

        Exit Function
ERR_END:
        TurnOn = "ERR"

    End Function
    Public Function TurnOff(ByVal BoardAddress As Integer, ByVal ChannelNumber As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        outgoing = "@" & BoardAddress & Space(1) & "F" & ChannelNumber & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        TurnOff = "OK"
        Exit Function
ERR_END:
        TurnOff = "ERR"

    End Function

    Public Function Toggle(ByVal BoardAddress As Integer, ByVal ChannelNumber As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        outgoing = "@" & BoardAddress & Space(1) & "T" & ChannelNumber & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        Toggle = "OK"

        Exit Function
ERR_END:
        Toggle = "ERR"

    End Function

    Public Function TurnOnAll(ByVal BoardAddress As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        ' Sends channel 0, the same frame TurnOn would build for channel 0.
        outgoing = "@" & BoardAddress & Space(1) & "N0" & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        TurnOnAll = "OK"

        Exit Function
ERR_END:
        TurnOnAll = "ERR"

    End Function

    Public Function TurnOffAll(ByVal BoardAddress As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        outgoing = "@" & BoardAddress & Space(1) & "F0" & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        TurnOffAll = "OK"

        Exit Function
ERR_END:
        TurnOffAll = "ERR"

    End Function

    Public Function Toggle_All(ByVal BoardAddress As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String

        outgoing = "@" & BoardAddress & Space(1) & "T0" & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        Toggle_All = "OK"

        Exit Function
ERR_END:
        Toggle_All = "ERR"

    End Function

    Public Function CheckStatus(ByVal BoardAddress As Integer, ByVal ChannelNumber As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String
        Dim strStatus As String

        outgoing = "@" & BoardAddress & Space(1) & "S" & ChannelNumber & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        ' Takes whatever has arrived by the end of the wait, so a wait that is too short can
        ' leave the reply incomplete.
        strStatus = COMPort.Input
        ' Keeps the third character from the end. For example, "ABCDE" becomes "CDE" and then
        ' "C".
        strStatus = Right(strStatus, 3)
        strStatus = Left(strStatus, 1)

        ' The one-character string must be a digit; anything else answers "ERR".
        CheckStatus = CInt(strStatus)

        Exit Function
ERR_END:

        CheckStatus = "ERR"
    End Function

    Public Function CheckStatusAll(ByVal BoardAddress As Integer, ByVal MilliSecondWait As Integer) As String

        On Error GoTo ERR_END

        Dim outgoing As String
        Dim strStatus As String, strBinStatus As String

        outgoing = "@" & BoardAddress & Space(1) & "S0" & vbCr

        COMPort.Output = outgoing

        Thread.Sleep(MilliSecondWait)

        strStatus = COMPort.Input
        ' Takes the two characters just before the last two as a hex byte. For example,
        ' "xxA5yy" gives "A5", which becomes "10100101".
        strStatus = Right(strStatus, 4)
        strStatus = Left(strStatus, 2)
        strBinStatus = HexToBinary(strStatus)
        strBinStatus = Right(strBinStatus, 8)

        CheckStatusAll = strBinStatus

        Exit Function
ERR_END:

        CheckStatusAll = "ERR"
    End Function

    ''' <summary>
    ''' An input longer than 8 digits keeps only its last 8. An empty input pads to zeros, and
    ''' an invalid digit raises an error from CLng that reaches the caller's handler.
    ''' </summary>
    Private Function HexToBinary(ByVal strHex As String) As String
        ' Convert the lowest byte of a hex value to an 8-digit binary string

        Dim I As Short
        Dim J As Short
        Dim lngHEX As Long
        Dim intMask As Short
        Dim strBIN As String

        ' Prefix with zeroes to make 8 hex digits
        ' Padding to 8 hex digits yields 32 bits, so the final Mid can always take bits 25 to
        ' 32.
        strHex = Right("00000000" & strHex, 8)

        ' Convert each hex digit to binary
        For I = 8 To 1 Step -1
            ' Get the decimal value of a single hex digit
            lngHEX = CLng("&H" & Mid$(strHex, I, 1))

            ' Convert the hex digit to its 4-bit binary representation
            intMask = 1
            strBIN = ""

            ' Tests masks 1, 2, 4 and 8 and prepends each bit, so the most significant bit
            ' ends up first. For example, hex "A" gives "1010".
            For J = 3 To 0 Step -1
                If (lngHEX And intMask) Then
                    strBIN = "1" & strBIN
                Else
                    strBIN = "0" & strBIN
                End If
                intMask = intMask * 2
            Next J

            ' Build the string of binary digits
            HexToBinary = strBIN & HexToBinary
        Next

        ' Keep the lowest 8 bits
        HexToBinary = Mid$(HexToBinary, 25, 8)

    End Function

End Class
