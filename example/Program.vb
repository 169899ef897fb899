' The host's part: registers a request, hands its XML to RequestXmlTransformation and prints the
' response document.
' Usage: Example <request file> <mode: 0 account enquiry, 3 account balance, 6 balance transfer> <request id> [stub reply file]
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Example <request file> <mode: 0, 3 or 6> <request id> [stub reply file]")
            Return 2
        End If
        Dim iRequest_Id As Integer = Integer.Parse(args(2))
        Using con As New NpgsqlConnection(ConfigurationManager.AppSettings("ConnectionString")),
              cmd As New NpgsqlCommand("INSERT INTO Request (Request_Id, BankingResponseFileName) VALUES (@Request_Id, @FileName) " &
                                       "ON CONFLICT (Request_Id) DO UPDATE SET Request_Status = 1, BankingResponseFileName = EXCLUDED.BankingResponseFileName", con)
            cmd.Parameters.AddWithValue("Request_Id", iRequest_Id)
            cmd.Parameters.AddWithValue("FileName", If(args.Length > 3, args(3), ""))
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim xmlRequest As New XmlDocument
        xmlRequest.Load(args(0))
        Dim xmlResponse As XmlDocument = New ObteNia.clsXMLtransformation().RequestXmlTransformation(xmlRequest, Integer.Parse(args(1)), iRequest_Id)
        Console.WriteLine(XDocument.Parse(xmlResponse.OuterXml).ToString())
        Return 0
    End Function

End Module
