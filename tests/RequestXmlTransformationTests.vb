' Each test drives RequestXmlTransformation end to end against the database and the connector's
' in-memory accounts, then checks the response and the rows recorded for the request. Transform
' registers a new request row and keeps its id in iRequest_Id, and Query and BankRequest read rows
' for that id, so they must follow the Transform they refer to. The tests share database rows, the
' connector's balances and the config file that WithSetting rewrites, which is why they run one at
' a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each job run through RequestXmlTransformation as the example runs it: a request row registered,
' the request XML handed in, with the example's settings, the database that scripts/db.sh loads and
' the connector stand-in in Production mode unless a test changes DeploymentMode.
Public Class RequestXmlTransformationTests

    Private iRequest_Id As Integer

    <Fact>
    Public Sub AccountBalanceMapsTheBanksCurrencyAndBalanceOrItsError()
        Dim xResponse As XElement = Transform(<INT_Request_GetAccountBalance><Data><CustId>C000205</CustId><AccountNo>20045</AccountNo></Data></INT_Request_GetAccountBalance>, 3)
        Assert.Equal("INT_Response_GetAccountBalance", xResponse.Name.LocalName)
        Assert.Equal({"S", "C000205", "20045", "EUR", "5000.00"}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<CustID>.Value, xResponse.<Data>.<AccountNo>.Value, xResponse.<Data>.<Currency>.Value, xResponse.<Data>.<FreeBalance>.Value})

        xResponse = Transform(<INT_Request_GetAccountBalance><Data><CustId>C000205</CustId><AccountNo>555</AccountNo></Data></INT_Request_GetAccountBalance>, 3)
        Assert.Equal({"F", "Account not found"}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})
    End Sub

    <Fact>
    Public Sub BalanceTransferMovesTheAmountOrSaysWhyNot()
        ' Balances are read first because the connector keeps them in memory across calls, so
        ' earlier tests may already have moved them; the assertions check only the change.
        Dim decDebit As Decimal = FreeBalance("1001234567"), decCredit As Decimal = FreeBalance("1007654321")
        Dim xRequest As XElement = Request("AccountBalanceTransfer.xml")
        Dim xResponse As XElement = Transform(xRequest, 6)
        Assert.Equal({"INT_Response_GetAccountBalanceTransfer", "S"}, {xResponse.Name.LocalName, xResponse.<Data>.<Status>.Value})
        ' Read before the FreeBalance calls below, because each of them runs Transform and
        ' replaces iRequest_Id.
        Dim xBankRequest As XElement = BankRequest()
        ' Account numbers are expected padded to 16 digits and the amount in minor units padded to
        ' 17, e.g. 100.25 becomes 10025 and then "00000000000010025".
        Assert.Equal({"0000001001234567", "0000001007654321", "00000000000010025", "00000000000000000"}, {xBankRequest.<DebitAccNo>.Value, xBankRequest.<CreditAccNo>.Value, xBankRequest.<TransactionAmt>.Value, xBankRequest.<CommisionAmt>.Value})
        Assert.Equal({decDebit - 100.25D, decCredit + 100.25D}, {FreeBalance("1001234567"), FreeBalance("1007654321")})

        ' The connector refuses this amount before moving anything, so the debit account keeps the
        ' balance it had after the first transfer.
        xRequest.<Data>.<CrDr>.<TxnAmount>.Value = "99999.00"
        xResponse = Transform(xRequest, 6)
        Assert.Equal({"F", "Insufficient balance in the debit account"}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})
        Assert.Equal(decDebit - 100.25D, FreeBalance("1001234567"))
    End Sub

    <Fact>
    Public Sub TransferFromAnAccountWithoutBranchMappingStopsBeforeTheBank()
        Dim xRequest As XElement = Request("AccountBalanceTransfer.xml")
        xRequest.<Data>.<CrDr>.<AccountNo>.Value = "9999999999"
        Assert.ThrowsAny(Of Exception)(Function() Transform(xRequest, 6))
        ' The expected state is status 2 (processing) with no XML recorded, so the exception comes
        ' before the bank request is saved.
        Assert.Equal(2, Query("SELECT Request_Status FROM Request WHERE Request_Id = @Request_Id").Rows(0)(0))
        Assert.Equal(0, Query("SELECT Xml_Type FROM RequestResponseXML WHERE Request_Id = @Request_Id").Rows.Count)
    End Sub

    <Fact>
    Public Sub AccountEnquiryPutsTheHoldersFieldsUnderTheRoot()
        Dim xResponse As XElement = Transform(Request("AccountEnquiry.xml"), 0)
        Assert.Equal("INT_Response_L3Creatation", xResponse.Name.LocalName)
        Assert.Equal({"20045", "C000205", "Anna", "Berg", "205"}, {xResponse.<account>.Value, xResponse.<cif>.Value, xResponse.<firstname>.Value, xResponse.<lname>.Value, xResponse.<HOME_BRANCH>.Value})
        ' For example, id 42 gives "FENSANOR00000042".
        Assert.Equal("FENSANOR" & iRequest_Id.ToString.PadLeft(8, "0"c), BankRequest().<ReferenceNumber>.Value)
    End Sub

    <Fact>
    Public Sub UnknownModeIsAnInvalidInterfaceAndOnlyItsResponseIsRecorded()
        Dim xResponse As XElement = Transform(Request("AccountBalance.xml"), 5)
        Assert.Equal({"INT_Response_", "F", "You are calling invalid Interface."}, {xResponse.Name.LocalName, xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})
        ' Only the type 1 response is recorded; no bank request or reply is saved for an unknown
        ' mode.
        Assert.Equal(New Object() {1}, Query("SELECT Xml_Type FROM RequestResponseXML WHERE Request_Id = @Request_Id").AsEnumerable().Select(Function(row) row(0)))
    End Sub

    <Fact>
    Public Sub BankFailureAndUnmappableReplyGiveTheDescriptionsFromTheDatabase()
        ' FindAccount fails to load the missing file and throws FENSANORConnectorException. The
        ' cached accounts and path are assigned only after a successful load, so once the setting
        ' is restored no reload happens and the balances are kept.
        Dim xResponse As XElement = WithSetting("FENSANORAccountsFile", "missing.xml", Function() Transform(Request("AccountEnquiry.xml"), 0))
        Assert.Equal({"F", "FENSANOR Communication with the core banking system failed."}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})

        ' The stub file holds a balance reply, which cannot be mapped into an enquiry response.
        xResponse = WithSetting("DeploymentMode", "0", Function() Transform(Request("AccountEnquiry.xml"), 0, "AccountBalance.xml"))
        Assert.Equal({"F", "The core banking reply could not be transformed."}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})
    End Sub

    <Fact>
    Public Sub StatusTimesAndTheRequestReplyAndResponseXmlAreRecorded()
        Dim xResponse As XElement = Transform(Request("AccountBalance.xml"), 3)
        ' The comparison is done in SQL, so the second column comes back as a boolean.
        Dim rowRequest As DataRow = Query("SELECT Request_Status, Request_ProcessTime <= Request_CompleteTime FROM Request WHERE Request_Id = @Request_Id").Rows(0)
        Assert.Equal(New Object() {3, True}, {rowRequest(0), rowRequest(1)})
        Dim rowsXml As DataRowCollection = Query("SELECT Xml_Type, Xml FROM RequestResponseXML WHERE Request_Id = @Request_Id ORDER BY Id").Rows
        ' Ordered by Id, the rows are the bank request (2), the bank reply (3) and then the
        ' response (1).
        Assert.Equal(New Object() {2, 3, 1}, {rowsXml(0)(0), rowsXml(1)(0), rowsXml(2)(0)})
        Assert.Equal("1001234567", XElement.Parse(rowsXml(0)(1)).<AccountNumber>.Value)
        ' The reply is stored exactly as the connector serializes it, including the declaration
        ' that Serialize adds.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?>", rowsXml(1)(1))
        Assert.True(XNode.DeepEquals(xResponse, XElement.Parse(rowsXml(2)(1))))
    End Sub

    <Fact>
    Public Sub StubModeMapsTheNamedFileAndTestingModeGivesTheTransformationError()
        Dim xResponse As XElement = WithSetting("DeploymentMode", "0", Function() Transform(Request("AccountBalance.xml"), 3, "AccountBalance.xml"))
        ' The stub values come from the named file in the stub folder, not from the connector's
        ' accounts.
        Assert.Equal({"S", "USD", "987.65"}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<Currency>.Value, xResponse.<Data>.<FreeBalance>.Value})

        xResponse = WithSetting("DeploymentMode", "1", Function() Transform(Request("AccountBalance.xml"), 3))
        Assert.Equal({"F", "The core banking reply could not be transformed."}, {xResponse.<Data>.<Status>.Value, xResponse.<Data>.<ErrorDesc>.Value})
    End Sub

    <Fact>
    Public Sub HeaderValuesAreCutToTheirLengthsAndExpiryDateIsMonthsAhead()
        ' The 19-character setting is cut to its first 15 characters.
        Assert.Equal("OBTENIAHOSTUSER", WithSetting("HostUserId", "OBTENIAHOSTUSER0001", Function() ObteNia.clsStaticParameterFENSANOR.HostUserId))
        Assert.Equal("OPS", ObteNia.clsStaticParameterFENSANOR.HoldDeptCode)
        Assert.Equal(DateTime.Now.AddMonths(12).ToString("ddMMyyyy"), ObteNia.clsStaticParameterFENSANOR.ExpiryDate)
    End Sub

    ''' <summary>
    ''' Registers a request row, with the stub reply file name, and returns the response document.
    ''' </summary>
    Private Function Transform(ByVal xRequest As XElement, ByVal iMode As Integer, Optional ByVal strStubFile As String = "") As XElement
        ' Takes the next id in one statement; on an empty table COALESCE makes it 1.
        ' Request_Status is not set here.
        iRequest_Id = Query("INSERT INTO Request (Request_Id, BankingResponseFileName) SELECT COALESCE(MAX(Request_Id), 0) + 1, @FileName FROM Request RETURNING Request_Id", strStubFile).Rows(0)(0)
        Dim xmlRequest As New XmlDocument
        xmlRequest.LoadXml(xRequest.ToString())
        ' The result is round-tripped through text so the tests can use XElement axis properties.
        Return XElement.Parse(New ObteNia.clsXMLtransformation().RequestXmlTransformation(xmlRequest, iMode, iRequest_Id).OuterXml)
    End Function

    Private Function BankRequest() As XElement
        Return XElement.Parse(Query("SELECT Xml FROM RequestResponseXML WHERE Request_Id = @Request_Id AND Xml_Type = 2").Rows(0)(0))
    End Function

    Private Function FreeBalance(ByVal strAccountNo As String) As Decimal
        ' CustId is left empty. The connector finds the account by number alone, ignoring leading
        ' zeros.
        Return Decimal.Parse(Transform(<INT_Request_GetAccountBalance><Data><CustId/><AccountNo><%= strAccountNo %></AccountNo></Data></INT_Request_GetAccountBalance>, 3).<Data>.<FreeBalance>.Value)
    End Function

    Private Shared Function Request(ByVal strFile As String) As XElement
        Return XElement.Load(Path.Combine(AppContext.BaseDirectory, "requests", strFile))
    End Function

    Private Function Query(ByVal sql As String, Optional ByVal strFileName As String = "") As DataTable
        Dim dtResult As New DataTable
        Using adapter As New NpgsqlDataAdapter(sql, ConfigurationManager.AppSettings("ConnectionString"))
            ' Both parameters are bound on every statement; FileName is used only by the insert in
            ' Transform.
            adapter.SelectCommand.Parameters.AddWithValue("Request_Id", iRequest_Id)
            adapter.SelectCommand.Parameters.AddWithValue("FileName", strFileName)
            adapter.Fill(dtResult)
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Runs with one appSettings value changed in the test host's config file, then puts it back.
    ''' </summary>
    Private Shared Function WithSetting(Of T)(ByVal strKey As String, ByVal strValue As String, ByVal run As Func(Of T)) As T
        ' The setting must already exist in the config file, because Settings(strKey) is
        ' dereferenced directly.
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim strSaved As String = config.AppSettings.Settings(strKey).Value
        Try
            SaveSetting(config, strKey, strValue)
            Return run()
        Finally
            ' Runs even when run throws, so a failing test does not leave the changed value in the
            ' file.
            SaveSetting(config, strKey, strSaved)
        End Try
    End Function

    Private Shared Sub SaveSetting(ByVal config As Configuration, ByVal strKey As String, ByVal strValue As String)
        config.AppSettings.Settings(strKey).Value = strValue
        config.Save(ConfigurationSaveMode.Modified)
        ' Without the refresh, ConfigurationManager.AppSettings would keep returning the cached
        ' value. clsStaticParameter reads settings on each access, so the new value takes effect
        ' at once.
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

End Class
