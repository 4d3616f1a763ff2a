''' <summary>
''' The host's part: EasySSL starts every tunnel that the registry defines, behind its licence
''' check, and StopAll ends them.
''' </summary>
Module Program
    Sub Main()
        Dim Tunnels As New EasySSL()
        Console.WriteLine("RalnoMex runs the tunnels that the registry defines. Press Enter to stop.")
        Console.ReadLine()
        Tunnels.StopAll()
    End Sub
End Module
