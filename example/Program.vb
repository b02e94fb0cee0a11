' Example for library users: one demo company sends the UBL invoice beside this file to another
' through MojERacun; the buyer then lists its inbox and receives the document.
' Start the stand-ins first (dotnet run --project stubs), then: dotnet run --project example [base URL]
Imports System.IO
Imports eRacunV2

Module Program

    Sub Main(args As String())
        Dim baseUrl = If(args.Length > 0, args(0), "http://127.0.0.1:5080/")
        Dim json As New JsonTools()

        ' The two demo companies and their credentials, as in stubs/participants.json.
        Dim seller As New MojERacun With {.ServiceUrl = baseUrl & "mojeracun/", .UserName = 1001,
            .Password = "prodaja-lozinka", .CompanyId = "11111111119", .SoftwareId = "Test-001"}
        Dim buyer As New MojERacun With {.ServiceUrl = baseUrl & "mojeracun/", .UserName = 1002,
            .Password = "nabava-lozinka", .CompanyId = "22222222226", .SoftwareId = "Test-002"}

        ' 1. The seller sends the invoice; the reply carries the document's ElectronicId.
        ' An invoice number may be sent once, so each run numbers the sample anew.
        Dim invoiceXml = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "invoice.xml")) _
            .Replace("<cbc:ID>1-1-1</cbc:ID>", "<cbc:ID>" & DateTime.Now.ToString("HHmmss") & "-1-1</cbc:ID>")
        If seller.Send(invoiceXml) <> "True" Then
            Console.WriteLine("Send: " & seller.ErrorMessage)
            Return
        End If
        Dim electronicId = json.GetPropertyValue(seller.ServiceResponseRaw, "ElectronicId")
        Console.WriteLine("Sent, ElectronicId " & electronicId)

        ' 2. The buyer lists its inbox.
        If buyer.QueryInbox() <> "True" Then
            Console.WriteLine("QueryInbox: " & buyer.ErrorMessage)
            Return
        End If
        Console.WriteLine("Inbox: " & buyer.ServiceResponseRaw)

        ' 3. The buyer receives the document: the reply is the invoice XML itself.
        If buyer.Receive(electronicId) <> "True" Then
            Console.WriteLine("Receive: " & buyer.ErrorMessage)
            Return
        End If
        Console.WriteLine("Received XML:")
        Console.WriteLine(buyer.ServiceResponseRaw)
    End Sub

End Module
