' Stand-in for a relay board: opens the far end of a socat pseudo-terminal pair, named on the
' command line, and answers the frames "@<address> <letter><channel>" + CR that SerialDriver
' writes, until it is stopped.
Imports System.IO.Ports

Module RelayBoard

    Sub Main(ByVal args() As String)

        ' Eight channel bits per board address, channel 1 the lowest; all off at start
        Dim boards As New Dictionary(Of Integer, Integer)
        Dim port As New SerialPort(args(0), 9600)
        port.Open()

        Do
            Dim frame() As String = port.ReadTo(vbCr).Split("@"c).Last().Split(" "c)
            Dim address As Integer = CInt(frame(0))
            Dim channel As Integer = CInt(frame(1).Substring(1))
            ' Channel 0 means all eight
            Dim mask As Integer = If(channel = 0, &HFF, 1 << (channel - 1))
            Dim state As Integer
            boards.TryGetValue(address, state)

            Select Case frame(1)(0)
                Case "N"c
                    state = state Or mask
                Case "F"c
                    state = state And Not mask
                Case "T"c
                    state = state Xor mask
                Case "S"c
                    port.Write(If(channel = 0, state.ToString("X2"), CStr((state >> (channel - 1)) And 1)) & vbCrLf)
            End Select

            boards(address) = state
        Loop

    End Sub

End Module
