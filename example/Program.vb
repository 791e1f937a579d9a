' The library's example: dotnet run --project example -- PORT [NUMBER]
Module Program
    Sub Main(args As String())
        ' Without a port name there is nothing to open, so it prints the usage and stops.
        If args.Length = 0 Then
            Console.WriteLine("usage: example PORT [NUMBER]")
            Return
        End If
        Dim box As New IcBoxClassLibrary.IcBox()
        Console.WriteLine("ports: " & String.Join(", ", box.GetPorts().Cast(Of String)()))
        ' initialize comes before openCom, with the same port name.
        box.initialize(args(0))
        If Not box.openCom(args(0)) Then
            Console.WriteLine("could not open " & args(0))
            Return
        End If
        Console.WriteLine("version: " & box.getVersionInfo())
        Console.WriteLine("id: " & box.getId())
        Console.WriteLine("RX level: " & box.getRXLevel())
        Console.WriteLine("RX mode: " & box.getRXMode())
        Console.WriteLine("on hook: " & box.getOnHook())
        Console.WriteLine("connected: " & box.checkConnectionStatus())
        ' Dials only when a second argument is given.
        If args.Length > 1 Then Console.WriteLine("dialled " & args(1) & ": " & box.dialNumber(args(1)))
        ' Waits up to 10000 for a line the box sends, and prints an empty string if none comes.
        Console.WriteLine("event: " & box.getEvent(10000))
        ' closeCom frees the line.
        box.closeCom()
    End Sub
End Module
