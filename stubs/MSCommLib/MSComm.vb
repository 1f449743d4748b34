' Replacement for the MSComm serial control, with only the members SerialDriver calls. It does
' the real serial I/O through System.IO.Ports. Port number N opens the port named by the
' environment variable COM<N> (e.g. COM1=/dev/pts/3), else the port named COM<N>.
Imports System.IO.Ports

Public Class MSComm

    Private Port As New SerialPort

    Public Property CommPort As Integer
    ' "baud,parity,data bits,stop bits", e.g. "9600,N,8,1"
    Public Property Settings As String = "9600,N,8,1"
    ' 0 none, 1 XOn/XOff, 2 RTS, 3 both: the same numbers as Handshake
    Public Property Handshaking As Integer
    ' Only text mode (0) is read
    Public Property InputMode As Integer

    ' Setting it opens or closes the port; a failure raises its error
    Public Property PortOpen As Boolean
        Get
            Return Port.IsOpen
        End Get
        Set(ByVal value As Boolean)
            If Not value Then
                Port.Close()
            ElseIf Not Port.IsOpen Then
                Dim parts() As String = Settings.Split(","c)
                Port.PortName = If(Environment.GetEnvironmentVariable("COM" & CommPort), "COM" & CommPort)
                Port.BaudRate = CInt(parts(0))
                ' N, O, E, M, S in the order of Parity
                Port.Parity = "NOEMS".IndexOf(parts(1).ToUpper())
                Port.DataBits = CInt(parts(2))
                Port.StopBits = If(parts(3) = "1.5", StopBits.OnePointFive, CInt(parts(3)))
                Port.Handshake = Handshaking
                Port.Open()
            End If
        End Set
    End Property

    Public WriteOnly Property Output As String
        Set(ByVal value As String)
            Port.Write(value)
        End Set
    End Property

    ' What has arrived so far, taken out of the buffer
    Public ReadOnly Property Input As String
        Get
            Return Port.ReadExisting()
        End Get
    End Property

End Class
