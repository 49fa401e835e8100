' Reads the card's certificate fields, then the pending TaxCore commands:
'   mono CoreExample.exe PIN API-ADDRESS [TOKEN]
' Without a token it asks the API for one with the card's certificate (Windows only).
Imports WelroVo.Core

Module Program
    Sub Main(args As String())
        AppConfiguration.GetInstance().PIN = args(0)
        TaxAuthorityCommander.ApiAddress = args(1)
        Dim card As New SmartCardManager(False)
        card.CheckSmartCard()
        Console.WriteLine("Card: " & card.Status.ToString())
        Console.WriteLine(card.GetInfo())
        Dim commander As New TaxAuthorityCommander
        If args.Length > 2 Then TaxAuthorityCommander.Token = args(2) Else commander.GetToken()
        Console.WriteLine("Commands: " & commander.GetCommands())
    End Sub
End Module
