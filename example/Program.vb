''' <summary>
''' Uses Lorrinix as a caller does: checks the registration, then lists the network's computers.
''' Arguments: an optional serial to apply, then an optional domain to list.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim registration = LorrinixRegistration.Instance
        registration.RegistrationSetup("Example security token", "Example passkey", "Lorrinix.Example", "Lorrinix.Example.Licence")
        If args.Length > 0 Then
            Dim applied = registration.SetRegistrationKey(args(0))
            Console.WriteLine("SetRegistrationKey: {0} {1}", applied, registration.ErrorMessage)
        End If
        Dim registered = registration.ApplicationIsRegistered()
        Console.WriteLine("ApplicationIsRegistered: {0}; Caption: {1}; DaysRemaining: {2}", registered, registration.Caption, registration.DaysRemaining)

        Dim network As New NetworkComputersInfo()
        AddHandler network.LogMessage, Sub(sender, e) Console.WriteLine("LogMessage ({0}): {1}", e.Severity, e.Message)
        For Each computer In network.ListComputers(If(args.Length > 1, args(1), Nothing))
            Console.WriteLine(computer)
        Next
    End Sub

End Module
