' The host example's start: creates the module by its ProgId as the engine does, starts it, opens
' an explorer, presses its button when asked, sends one message and prints its recipients.
Imports ElnetoInterfaceEngine

Module Program

    ''' <summary>
    ''' Arguments, each "name=value" or a flag: to=, subject=, private, account=, from=,
    ''' onbehalf=, user=, accounts=, meeting (see Engine) and button.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim options As New Dictionary(Of String, String)
        For Each arg As String In args
            Dim pair() As String = arg.Split({"="c}, 2)
            options(pair(0).ToLower()) = If(pair.Length > 1, pair(1), "")
        Next
        Dim opt = Function(name As String, fallback As String) If(options.ContainsKey(name), options(name), fallback)

        Dim user As String = opt("user", "Pat Lee;pat@example.com")
        Dim engine As New Engine(user, opt("accounts", Split(user, ";")(1)))
        Dim theModule As IModuleAPI = CreateObject("CComplianceCopies_NET.CComplianceCopies")
        Console.WriteLine(theModule.FriendlyName & " " & theModule.Version & " (key " & theModule.Key & ")")
        theModule.YSStartup(engine)
        theModule.YSExplorerOpen(Nothing)
        If options.ContainsKey("button") Then theModule.YSButtonAction(0, False)

        Dim mail = engine.CreateMessage(opt("to", ""), opt("subject", ""), options.ContainsKey("private"), opt("account", ""), opt("from", ""), opt("onbehalf", ""), options.ContainsKey("meeting"))
        engine.Send(mail)
        Dim typeNames() As String = {"", "To", "CC", "BCC"}
        For Each recipient In mail.Recipients
            Console.WriteLine(typeNames(recipient.Type) & ": " & recipient.Name & If(recipient.Resolved, " (resolved)", " (unresolved)"))
        Next

        theModule.YSShutdown()
        Return 0
    End Function

End Module
