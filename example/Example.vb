' Switches channels of board 1 through SerialDriver on the port number given on the command line,
' printing what each call answered and the channels read back after it.
Module Example

    Private Driver As New SerialDriver

    Private Sub Show(ByVal command As String, ByVal answer As String)
        Console.WriteLine(command & " = " & answer & ", CheckStatus(1, 3) = " & Driver.CheckStatus(1, 3, 200) &
                          ", CheckStatusAll(1) = " & Driver.CheckStatusAll(1, 200))
    End Sub

    Sub Main(ByVal args() As String)

        Console.WriteLine("PortConnect(" & args(0) & ") = " & Driver.PortConnect(CInt(args(0))))
        Show("TurnOn(1, 3)", Driver.TurnOn(1, 3, 50))
        Show("Toggle(1, 1)", Driver.Toggle(1, 1, 50))
        Show("TurnOff(1, 3)", Driver.TurnOff(1, 3, 50))
        Show("TurnOnAll(1)", Driver.TurnOnAll(1, 50))
        Show("TurnOffAll(1)", Driver.TurnOffAll(1, 50))
        Show("Toggle_All(1)", Driver.Toggle_All(1, 50))
        Console.WriteLine("PortClose() = " & Driver.PortClose())

    End Sub

End Module
