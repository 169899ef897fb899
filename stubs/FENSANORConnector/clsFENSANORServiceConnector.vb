' Stand-in for the bank's FENSANOR connector. The real one carries each request over a message queue
' to the core banking system, which is not to be had here; this one answers from the accounts in its
' data file (setting FENSANORAccountsFile, relative to the program's folder), read once and kept in
' memory for the life of the process, so transfers move balances between later calls. Every reply is
' worked out from the request and that data; a data file that cannot be read stands for a bank that
' cannot be reached.
Public Class clsFENSANORServiceConnector

    Private Shared ReadOnly objDataLock As New Object
    Private Shared xmlAccounts As XmlDocument
    Private Shared strAccountsFile As String

    ''' <summary>
    ''' From &lt;XML&gt;&lt;ReferenceNumber/&gt;&lt;AccountNumber/&gt;&lt;BankCode/&gt;&lt;/XML&gt;: the account's
    ''' Currency and AccountBalance, or a non-zero ErrorCode.
    ''' </summary>
    Public Function getAccountBalance(ByVal xmlRequest As XmlDocument) As String
        SyncLock objDataLock
            Dim xmlReply As XmlDocument = NewReply(xmlRequest)
            Dim xmlAccount As XmlElement = FindAccount(RequestField(xmlRequest, "AccountNumber"))
            If xmlAccount Is Nothing Then Return AccountNotFound(xmlReply)
            AddField(xmlReply, "ErrorCode", "0")
            AddField(xmlReply, "ErrorDescription", "")
            AddField(xmlReply, "AccountNumber", xmlAccount.GetAttribute("Number"))
            AddField(xmlReply, "Currency", xmlAccount.GetAttribute("Currency"))
            AddField(xmlReply, "AccountBalance", xmlAccount.GetAttribute("Balance"))
            Return Serialize(xmlReply)
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves TransactionAmt, in minor units, from DebitAccNo to CreditAccNo; a reply with
    ''' Error_Desc, and nothing moved, when an account is unknown, the currency is not the debit
    ''' account's or its balance is too small.
    ''' </summary>
    Public Function getAccountBalanceTransfer(ByVal xmlRequest As XmlDocument) As String
        SyncLock objDataLock
            Dim xmlReply As XmlDocument = NewReply(xmlRequest)
            Dim xmlDebit As XmlElement = FindAccount(RequestField(xmlRequest, "DebitAccNo"))
            Dim xmlCredit As XmlElement = FindAccount(RequestField(xmlRequest, "CreditAccNo"))
            Dim decAmount As Decimal = Decimal.Parse(RequestField(xmlRequest, "TransactionAmt"), CultureInfo.InvariantCulture) / Decimal.Parse(xmlAccounts.DocumentElement.GetAttribute("AmountMultiplier"), CultureInfo.InvariantCulture)
            Dim strError As String = ""
            If xmlDebit Is Nothing Then
                strError = "Debit account not found"
            ElseIf xmlCredit Is Nothing Then
                strError = "Credit account not found"
            ElseIf RequestField(xmlRequest, "Currency") <> xmlDebit.GetAttribute("Currency") Then
                strError = "Currency does not match the debit account"
            ElseIf Balance(xmlDebit) < decAmount Then
                strError = "Insufficient balance in the debit account"
            End If
            If strError <> "" Then
                AddField(xmlReply, "Error_Desc", strError)
            Else
                xmlDebit.SetAttribute("Balance", (Balance(xmlDebit) - decAmount).ToString(CultureInfo.InvariantCulture))
                xmlCredit.SetAttribute("Balance", (Balance(xmlCredit) + decAmount).ToString(CultureInfo.InvariantCulture))
                AddField(xmlReply, "TransactionAmt", decAmount.ToString(CultureInfo.InvariantCulture))
            End If
            Return Serialize(xmlReply)
        End SyncLock
    End Function

    ''' <summary>
    ''' From &lt;XML&gt;&lt;ReferenceNumber/&gt;&lt;AccountNumber/&gt;&lt;/XML&gt;: the holder's fields, one
    ''' element each, or a non-zero ErrorCode.
    ''' </summary>
    Public Function getAccountEnquiry(ByVal xmlRequest As XmlDocument) As String
        SyncLock objDataLock
            Dim xmlReply As XmlDocument = NewReply(xmlRequest)
            Dim xmlAccount As XmlElement = FindAccount(RequestField(xmlRequest, "AccountNumber"))
            If xmlAccount Is Nothing Then Return AccountNotFound(xmlReply)
            AddField(xmlReply, "ErrorCode", "0")
            AddField(xmlReply, "ErrorDescription", "")
            AddField(xmlReply, "account", xmlAccount.GetAttribute("Number"))
            AddField(xmlReply, "error", "")
            AddField(xmlReply, "DateTime", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            For Each xmlField As XmlAttribute In xmlAccount("Holder").Attributes
                AddField(xmlReply, xmlField.Name, xmlField.Value)
            Next
            Return Serialize(xmlReply)
        End SyncLock
    End Function

    ''' <summary>
    ''' The account whose number equals the given one, leading zeros aside; Nothing when there is
    ''' none. Reads the data file first when it is not yet in memory.
    ''' </summary>
    Private Shared Function FindAccount(ByVal strNumber As String) As XmlElement
        Dim strFile As String = Nothing
        Try
            strFile = Path.Combine(AppContext.BaseDirectory, ConfigurationManager.AppSettings("FENSANORAccountsFile"))
            If xmlAccounts Is Nothing OrElse strFile <> strAccountsFile Then
                Dim xmlData As New XmlDocument With {.XmlResolver = Nothing}
                xmlData.Load(strFile)
                xmlAccounts = xmlData
                strAccountsFile = strFile
            End If
        Catch ex As Exception
            Throw New FENSANORConnectorException("FENSANOR host unreachable: account data " & strFile & " could not be read", ex)
        End Try
        For Each xmlAccount As XmlElement In xmlAccounts.GetElementsByTagName("Account")
            If xmlAccount.GetAttribute("Number").TrimStart("0"c) = strNumber.Trim().TrimStart("0"c) Then Return xmlAccount
        Next
        Return Nothing
    End Function

    Private Shared Function Balance(ByVal xmlAccount As XmlElement) As Decimal
        Return Decimal.Parse(xmlAccount.GetAttribute("Balance"), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function RequestField(ByVal xmlRequest As XmlDocument, ByVal strName As String) As String
        Dim xmlField As XmlNode = xmlRequest.DocumentElement(strName)
        Return If(xmlField Is Nothing, "", xmlField.InnerText)
    End Function

    Private Shared Function NewReply(ByVal xmlRequest As XmlDocument) As XmlDocument
        Dim xmlReply As New XmlDocument
        xmlReply.AppendChild(xmlReply.CreateElement("XML"))
        AddField(xmlReply, "ReferenceNumber", RequestField(xmlRequest, "ReferenceNumber"))
        Return xmlReply
    End Function

    Private Shared Function AccountNotFound(ByVal xmlReply As XmlDocument) As String
        AddField(xmlReply, "ErrorCode", "1")
        AddField(xmlReply, "ErrorDescription", "Account not found")
        Return Serialize(xmlReply)
    End Function

    Private Shared Sub AddField(ByVal xmlReply As XmlDocument, ByVal strName As String, ByVal strValue As String)
        xmlReply.DocumentElement.AppendChild(xmlReply.CreateElement(strName)).InnerText = strValue
    End Sub

    Private Shared Function Serialize(ByVal xmlReply As XmlDocument) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & xmlReply.OuterXml
    End Function

End Class
