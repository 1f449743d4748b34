' SerialDriver on port 7 over a socat pseudo-terminal pair, the test playing the board's side.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own socat pair, temp folder,
''' driver and board port, and Dispose tears them down afterwards.
''' </summary>
Public Class SerialDriverTests
    Implements IDisposable

    Private Folder As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' socat links two raw pseudo-terminals inside the folder: "driver" is the end SerialDriver
    ''' opens, and "board" is the end the test reads and writes.
    ''' </summary>
    Private Socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & Folder & "/driver pty,raw,echo=0,link=" & Folder & "/board")
    Private Board As SerialPort
    Private Driver As New SerialDriver

    Public Sub New()
        ' socat creates the links after it starts, so the test waits up to five seconds for both
        ' before opening either end.
        SpinWait.SpinUntil(Function() File.Exists(Folder & "/driver") AndAlso File.Exists(Folder & "/board"), 5000)
        ' MSComm looks up COM7 first, so PortConnect(7) opens the driver end of the pair.
        Environment.SetEnvironmentVariable("COM7", Folder & "/driver")
        ' With a 2000 ms read timeout, Frame raises an error instead of hanging when the driver
        ' sends nothing.
        Board = New SerialPort(Folder & "/board") With {.ReadTimeout = 2000}
        Board.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Driver.PortClose()
        Board.Close()
        Socat.Kill()
        Directory.Delete(Folder, True)
    End Sub

    ' Reads the next frame the board gets, its CR taken off
    Private Function Frame() As String
        Return Board.ReadTo(vbCr)
    End Function

    ' Answers the next frame with the reply, handing the frame back
    Private Function Answer(ByVal reply As String) As Task(Of String)
        ' LongRunning gives the blocking read its own thread, so the board side can wait for a
        ' frame while the test thread makes the call that sends it.
        Return Task.Factory.StartNew(Function()
                                         Dim received As String = Frame()
                                         Board.Write(reply)
                                         Return received
                                     End Function, TaskCreationOptions.LongRunning)
    End Function

    <Fact>
    Public Sub ConnectAndCloseOpenTheLineForCommands()
        Assert.Equal("ERR", Driver.TurnOn(1, 1, 0))
        Assert.Equal("OK", Driver.PortConnect(7))
        Assert.Equal("OK", Driver.TurnOn(1, 1, 0))
        Assert.Equal("@1 N1", Frame())
        Assert.Equal("OK", Driver.PortClose())
        Assert.Equal("ERR", Driver.TurnOn(1, 1, 0))
    End Sub

    <Fact>
    Public Sub ConnectToMissingPortAnswersErr()
        ' No COM99 variable is set, so MSComm falls back to the plain name COM99.
        Assert.Equal("ERR", Driver.PortConnect(99))
    End Sub

    <Fact>
    Public Sub SwitchOneChannelSendsItsFrame()
        Driver.PortConnect(7)
        Assert.Equal("OK", Driver.TurnOn(1, 3, 0))
        Assert.Equal("@1 N3", Frame())
        Assert.Equal("OK", Driver.TurnOff(2, 5, 0))
        Assert.Equal("@2 F5", Frame())
        Assert.Equal("OK", Driver.Toggle(12, 8, 0))
        Assert.Equal("@12 T8", Frame())
    End Sub

    <Fact>
    Public Sub SwitchAllSendsChannelZero()
        Driver.PortConnect(7)
        Assert.Equal("OK", Driver.TurnOnAll(1, 0))
        Assert.Equal("@1 N0", Frame())
        Assert.Equal("OK", Driver.TurnOffAll(2, 0))
        Assert.Equal("@2 F0", Frame())
        Assert.Equal("OK", Driver.Toggle_All(3, 0))
        Assert.Equal("@3 T0", Frame())
    End Sub

    <Fact>
    Public Sub CheckStatusReadsTheChannelDigitElseErr()
        Assert.Equal("ERR", Driver.CheckStatus(2, 4, 0))
        Driver.PortConnect(7)
        ' The reply task starts before CheckStatus, so the digit is written only after the frame
        ' arrives, inside the driver's 300 ms wait.
        Dim received = Answer("1" & vbCrLf)
        Assert.Equal("1", Driver.CheckStatus(2, 4, 300))
        Assert.Equal("@2 S4", received.Result)
    End Sub

    <Fact>
    Public Sub CheckStatusAllTurnsHexIntoBinaryElseErr()
        Driver.PortConnect(7)
        Dim received = Answer("A5" & vbCrLf)
        ' Hex A5 is 1010 0101, so channel 8 comes first and channel 1 last.
        Assert.Equal("10100101", Driver.CheckStatusAll(3, 300))
        Assert.Equal("@3 S0", received.Result)
        ' "ZZ" is not hex, so no bit string can be formed.
        Answer("ZZ" & vbCrLf)
        Assert.Equal("ERR", Driver.CheckStatusAll(3, 300))
    End Sub

End Class
