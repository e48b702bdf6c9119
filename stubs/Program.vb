' Starts every stand-in on 127.0.0.1 and prints its port. Each argument, and each line typed on the
' console, is a card ("track 1|track 2") presented to the terminal stand-in.
Module Program
    Sub Main(args As String())
        Dim gateway As New Shift4Gateway()
        gateway.Start(17000, 17001)
        Dim pcCharge As New PcCharge()
        pcCharge.Start(17002)
        Dim fusebox As New Fusebox()
        fusebox.Start(17003)
        Dim terminal As New Terminal()
        terminal.Start(17004)
        Dim sixCard As New SixCard()
        sixCard.Start(17080)
        Console.WriteLine("Shift4 gateway, plain TCP: 127.0.0.1:" & gateway.Plain.Port)
        Console.WriteLine("Shift4 gateway, TLS: localhost:" & gateway.Tls.Port)
        Console.WriteLine("PC Charge, TLS: localhost:" & pcCharge.Tls.Port)
        Console.WriteLine("Elavon Fusebox, HTTPS: https://localhost:" & fusebox.Tls.Port & "/")
        Console.WriteLine("Elavon EMV terminal, TLS: localhost:" & terminal.Tls.Port)
        Console.WriteLine("SIX Card token service, HTTP: 127.0.0.1:17080")
        For Each card As String In args
            terminal.Present(card)
        Next
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            terminal.Present(line)
            line = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
