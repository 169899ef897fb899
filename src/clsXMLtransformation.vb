' Turns an incoming request into the bank connector's XML, sends it, and maps the reply back into
' a back-office response, logging progress in the database along the way. RequestXmlTransformation
' is the only public entry point. It reads the per-interface default parameters, chooses a request
' builder by the numeric interface mode, saves the serialized request, and passes it to
' GetResponseFromFENSANORByInterfaceName. That method calls the matching connector method and then
' the matching response mapper. Builders and mappers read instance fields (the reference prefix
' and the default-parameter document) that the entry point sets first, so they depend on that call
' order. Failures in mapping or communication come back as a "Status F" error document rather than
' an exception.
Imports System.Xml
Imports System.Text

Public Class clsXMLtransformation
    ''' <summary>
    ''' Holds the text of the most recent query built by GetDefaultParametersXML,
    ''' GetErrorDescByRespCode or CreateBankRequestForL3Creation; each of them overwrites it before
    ''' executing.
    ''' </summary>
    Dim sql As String
    Dim objDal As CommonLib.NewDal
    ''' <summary>
    ''' Reference-number prefix that RequestXmlTransformation assigns before any builder runs; the
    ''' balance and enquiry builders start their ReferenceNumber from it, so calling a builder first
    ''' would leave it Nothing.
    ''' </summary>
    Dim strRefNoPrefix As String
    ''' <summary>
    ''' Replaced with a fresh instance at the start of every RequestXmlTransformation call;
    ''' GetResponseFromFENSANORByInterfaceName also uses it to look up the bank response file name
    ''' for the request id.
    ''' </summary>
    Dim objclsDBUpdate As New CommonLib.clsDBUpdate
    ''' <summary>
    ''' Default-parameter document for the current interface mode, loaded by
    ''' RequestXmlTransformation and then passed to both the request builder and the connector.
    ''' </summary>
    Dim xmlFENSANORDefaultParam As XmlDocument

    Public Enum DeploymentMode
        [Stub] = 0
        [Testing] = 1
        [Production] = 2
    End Enum

    Public Enum Interface_Name
        [L3Creatation] = 0
        [AccountBalance] = 3
        [AccountBalanceTransfer] = 6
    End Enum

#Region "ExternalResponseVars"


#End Region
#Region "Request Interface with FENSANOR"

    ''' <summary>
    ''' Drives one request end to end: marks the request as being processed, builds the bank XML for
    ''' the mode, stores it, gets and maps the reply, then marks completion and stores the response.
    ''' An unknown mode skips the bank call and returns an "invalid Interface" error document, which
    ''' is still stored as the response.
    ''' </summary>
    Public Function RequestXmlTransformation(ByVal xmlDocIntegraRequest As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        Dim clsShared As New CommonLib.clsShared
        Try
            objclsDBUpdate = New CommonLib.clsDBUpdate
            ' The status update runs before any XML is built, so even requests that fail later are
            ' recorded with a processing time.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")
            Dim xmlDocFENSANORRequest As New XmlDocument
            Dim bXmlTransformation As Boolean = True
            ' Must be set before the Select, because CreateRequestDataBlockAccountBalanceXml and
            ' CreateRequestDataBlockAccountEnquiryXml read this field to start their reference
            ' numbers.
            strRefNoPrefix = "FENSANOR"

            ' Each case loads its own default parameters first, because the builder and later the
            ' connector both read values such as RefNoLen and BankCode from that document.
            Select Case iInterface_Mode
                Case Interface_Name.AccountBalance
                    'Get Default Parameters for generate request
                    xmlFENSANORDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestDataBlockAccountBalanceXml(xmlDocFENSANORRequest, xmlDocIntegraRequest, xmlFENSANORDefaultParam, iRequest_Id)

                Case Interface_Name.AccountBalanceTransfer
                    'Get Default Parameters for generate request
                    xmlFENSANORDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestAccountBalanceTransferXml(xmlDocFENSANORRequest, xmlDocIntegraRequest, xmlFENSANORDefaultParam, iRequest_Id)

                Case Interface_Name.L3Creatation
                    'Get Default Parameters for generate request
                    xmlFENSANORDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestDataBlockAccountEnquiryXml(xmlDocFENSANORRequest, xmlDocIntegraRequest, xmlFENSANORDefaultParam, iRequest_Id)

                ' For any mode outside the three enum values, no request is stored and the
                ' connector is never called.
                Case Else
                    bXmlTransformation = False
            End Select

            Dim xmlDocStoreResponse As New XmlDocument
            If bXmlTransformation = True Then
                Dim strRequestXml As String = xmlDocFENSANORRequest.InnerXml
                ' The replacement works on the serialized text rather than the DOM, so it changes
                ' every occurrence of that attribute text in the request.
                strRequestXml = strRequestXml.Replace("schemaLocation=", "xsi:schemaLocation=")
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, strRequestXml)
                ' Reloading the rewritten string means the document sent to the connector matches
                ' the saved request text exactly.
                xmlDocStoreResponse.LoadXml(strRequestXml)
                xmlDocResponse = GetResponseFromFENSANORByInterfaceName(xmlDocStoreResponse, xmlDocIntegraRequest, xmlFENSANORDefaultParam, iInterface_Mode, iRequest_Id)
            Else
                xmlDocResponse = GenerateErrorXml(iInterface_Mode, "", "You are calling invalid Interface.")
            End If
            ' Only reached on the non-exception path; when an exception escapes, neither the
            ' completion time nor the response XML is saved, and the exception is logged and
            ' rethrown to the caller.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocResponse.InnerXml)
            Return xmlDocResponse

        Catch ex As Exception
            Dim strErrSource As String = "clsxmltransformation : RequestXmlTransformation "
            Dim strErrStackTrace As String = ex.StackTrace
            Dim strErrNumber As String = Err.Number
            Dim strErrDesc As String = ex.Message & " Source : " & ex.Source & _
                        "interface mode :" & iInterface_Mode & _
                        "request id :" & iRequest_Id & _
                        "Interface_Name :" & Interface_Name.AccountBalanceTransfer

            Dim strErrVendor As String = ""
            Dim strErrAction As String = ""
            Dim strErrObjectName As String = ""
            CommonLib.clsWriteErrorLog.WriteLogFilethrd(strErrSource, strErrStackTrace, strErrNumber, strErrDesc, strErrVendor, strErrAction, strErrObjectName)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a flat XML root holding ReferenceNumber, AccountNumber and BankCode. The account
    ''' number is read from /Data/AccountNo under the incoming document's root element, and the bank
    ''' code comes from the default parameters.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountBalanceXml(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer) As Boolean
        Try
            Dim xmlRoot As XmlElement = xmlDocFENSANORRequest.CreateElement("XML")
            xmlDocFENSANORRequest.AppendChild(xmlRoot)
            Dim strAccountNo As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            Dim strReferenceNumber As String
            strReferenceNumber = strRefNoPrefix
            ' The id is zero-padded so that prefix plus id fills RefNoLen. For example, with the
            ' 8-character prefix, RefNoLen 16 and request id 42, the id becomes "00000042" and
            ' the reference is 16 characters. A RefNoLen shorter than the prefix gives a negative
            ' width, and PadLeft throws.
            strReferenceNumber = strReferenceNumber & iRequest_Id.ToString.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("RefNoLen")(0).InnerText) - Len(strReferenceNumber), "0")
            Dim strBankCode As String = xmlFENSANORDefaultParam.GetElementsByTagName("BankCode")(0).InnerText

            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "ReferenceNumber", strReferenceNumber)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "AccountNumber", strAccountNo)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "BankCode", strBankCode)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the transfer request from the incoming CrDr legs and the default parameters. It looks
    ''' up a branch code for the debit account and composes a dated reference number. The account
    ''' numbers and amounts are zero-padded to configured widths before nine fields are written
    ''' under the root.
    ''' </summary>
    Private Function CreateRequestAccountBalanceTransferXml(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer) As Boolean
        Try
            Dim strCommisionAmt As String
            Dim strDebitAccNo As String
            Dim strCreditAccNo As String
            Dim strCurrency As String
            Dim strRefNoFixedVal As String
            Dim strNarration As String
            Dim strAmountMultiplier As String
            Dim strTransactionAmt As String
            Dim strJDay As String = ConvertToJulianday()
            Dim strTrancationType As String
            Dim xmlRoot As XmlElement = xmlDocFENSANORRequest.CreateElement("XML")
            xmlDocFENSANORRequest.AppendChild(xmlRoot)

            ' Transaction type and commission amount come straight from the default parameters,
            ' not from the incoming request, so every transfer for this interface carries the same
            ' values.
            strTrancationType = xmlFENSANORDefaultParam.GetElementsByTagName("Txntype")(0).InnerText

            strDebitAccNo = ""
            strCreditAccNo = ""
            strCurrency = ""
            strNarration = ""
            strTransactionAmt = ""
            strCommisionAmt = xmlFENSANORDefaultParam.GetElementsByTagName("CommAmt")(0).InnerText

            ' Every CrDr element is visited. Type "Dr" fills the debit account, currency and
            ' amount, and any other type fills the credit account and narration. If several legs
            ' share a side, the last one wins, and a missing child element raises an exception
            ' that the outer Catch rethrows.
            Dim xmlIntegraCrDrList As XmlNodeList = xmlComeFromIntegra.GetElementsByTagName("CrDr")
            For Each CrDrNode As XmlNode In xmlIntegraCrDrList
                Dim strCrDrType As String = CrDrNode.Item("Type").InnerText
                If strCrDrType = "Dr" Then
                    strDebitAccNo = CrDrNode.Item("AccountNo").InnerText
                    strCurrency = CrDrNode.Item("TxnCurr").InnerText
                    strTransactionAmt = CrDrNode.Item("TxnAmount").InnerText
                Else
                    strCreditAccNo = CrDrNode.Item("AccountNo").InnerText
                    strNarration = CrDrNode.Item("Narration").InnerText
                End If
            Next
            Dim strRefBranchCode As String

            Dim objNewDal As New CommonLib.NewDal

            strRefBranchCode = ""
            'Get Branch Code Mapping for Fensanor
            Dim strSQLqry As String = "USP_GetValueByCode 'GetBranchCode','" & Replace(strDebitAccNo, "'", "''") & "'"
            Try
                ' Takes the first cell of the first row. An empty result makes Rows(0) throw, and
                ' that exception is logged as a missing branch mapping and rethrown, which stops
                ' the transfer request.
                strRefBranchCode = objNewDal.GetTableBySqlQuery(strSQLqry, "temp", 0).Rows(0).Item(0).ToString
            Catch ex As Exception
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("BranchCode Mapping Does Not Exists", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, strSQLqry, "", "")
                Throw ex
            End Try

            strRefNoFixedVal = xmlFENSANORDefaultParam.GetElementsByTagName("RefNoFixedVal")(0).InnerText
            ' Fixed value, 4-digit current year, 3-digit day of year and branch code left-padded
            ' to 5 digits, in that order. A 2-character fixed value gives a 14-character stem
            ' before the request id is added.
            Dim strReferenceNumber As String = strRefNoFixedVal & Now.Year.ToString & strJDay & strRefBranchCode.PadLeft(5, "0")
            ' The id fills the remaining width. Continuing the example, RefNoLen 20 minus the
            ' 14-character stem pads id 42 to "000042", giving a 20-character reference. A stem
            ' longer than RefNoLen gives a negative width, and PadLeft throws.
            strReferenceNumber = strReferenceNumber & iRequest_Id.ToString.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("RefNoLen")(0).InnerText) - Len(strReferenceNumber), "0")

            ' Both account numbers are left-padded to their configured lengths. With DebitAclen
            ' 16, a 6-digit account becomes 16 characters, and a longer account is left unchanged.
            strDebitAccNo = strDebitAccNo.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("DebitAclen")(0).InnerText), "0")
            strCreditAccNo = strCreditAccNo.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("CreditAclen")(0).InnerText), "0")


            strAmountMultiplier = xmlFENSANORDefaultParam.GetElementsByTagName("AmountMultiplier")(0).InnerText
            ' Converts the decimal amount to whole minor units. For example, "125.50" times
            ' multiplier "100" gives 12550. Both strings are parsed with the current culture, and
            ' Math.Round uses its default midpoint rule.
            strTransactionAmt = Math.Round(Convert.ToDouble(strTransactionAmt) * Convert.ToDouble(strAmountMultiplier), 0).ToString
            ' Padded like the account numbers. With TranAmtlen 12, "12550" becomes "000000012550".
            strTransactionAmt = strTransactionAmt.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("TranAmtlen")(0).InnerText), "0")

            strCommisionAmt = strCommisionAmt.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("CommAmtlen")(0).InnerText), "0")

            strRefNoFixedVal = ""

            Dim strReconReference As String
            ' The fixed value was cleared just above, so ReconReference is always written as an
            ' empty element.
            strReconReference = strRefNoFixedVal

            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "ReferenceNumber", strReferenceNumber)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "TrancationType", strTrancationType)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "DebitAccNo", strDebitAccNo)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "CreditAccNo", strCreditAccNo)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "Currency", strCurrency)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "Narration", strNarration)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "TransactionAmt", strTransactionAmt)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "CommisionAmt", strCommisionAmt)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "ReconReference", strReconReference)

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#Region "Sub Methods for RequestInterface"
    ''' <summary>
    ''' Returns the current local day of year as three digits; for example, the 32nd day of the year
    ''' gives "032". The transfer reference number uses it.
    ''' </summary>
    Function ConvertToJulianday() As String

        Return Now.DayOfYear.ToString.PadLeft(3, "0")

    End Function
    ''' <summary>
    ''' Builds a flat root holding ReferenceNumber and AccountNumber for the enquiry, using the
    ''' account number read from /Data/AccountNo under the incoming root.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountEnquiryXml(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer) As Boolean
        Try
            Dim xmlRoot As XmlElement = xmlDocFENSANORRequest.CreateElement("XML")
            xmlDocFENSANORRequest.AppendChild(xmlRoot)
            Dim strAccountNo As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            ' RefNoLen minus the request id's digit count.
            Dim iRefNoPaddRightLength As Integer = Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("RefNoLen")(0).InnerText) - Len(iRequest_Id.ToString)
            Dim strReferenceNumber As String
            strReferenceNumber = strRefNoPrefix
            strReferenceNumber = strReferenceNumber & iRequest_Id.ToString.PadLeft(Convert.ToInt16(xmlFENSANORDefaultParam.GetElementsByTagName("RefNoLen")(0).InnerText) - Len(strReferenceNumber), "0")

            ' This assignment replaces the reference built just above and is the one sent. The
            ' prefix is right-padded with zeros to RefNoLen minus the id's digit count, then the
            ' unpadded id is appended. For example, RefNoLen 16 with id 42 gives the 8-character
            ' prefix plus "000000" plus "42", 16 characters in all.
            strReferenceNumber = strRefNoPrefix.PadRight(iRefNoPaddRightLength, "0") & iRequest_Id.ToString

            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "ReferenceNumber", strReferenceNumber)
            AddXMLNode(xmlDocFENSANORRequest, xmlRoot, "AccountNumber", strAccountNo)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region
#End Region

#Region "Response Transformation"
    ''' <summary>
    ''' Calls the connector method for the mode, passing the stored request, the original request,
    ''' the default parameters, the request id and the response file name looked up for that id. It
    ''' then hands the raw reply to the matching mapper. A mode with no case returns an empty
    ''' document.
    ''' </summary>
    Private Function GetResponseFromFENSANORByInterfaceName(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocFENSANORResponse As New XmlDocument
        Dim xmlDocFENSANORResToIntegraRes As New XmlDocument
        Dim clsFENSANORConnector As New ObteNia.clsFENSANORConnector

        Try
            Select Case iInterface_Mode
                Case Interface_Name.AccountBalance
                    ' The file-name lookup runs before the connector call, so a failure in either
                    ' step lands in the Catch below.
                    xmlDocFENSANORResponse = clsFENSANORConnector.getAccountBalanceResponse(xmlDocFENSANORRequest, xmlComeFromIntegra, xmlFENSANORDefaultParam, iRequest_Id, objclsDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id))
                    xmlDocFENSANORResToIntegraRes = FENSANORRespToIntegraResAccountBalance(xmlDocFENSANORResponse, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.AccountBalanceTransfer
                    xmlDocFENSANORResponse = clsFENSANORConnector.getAccountBalanceTransferResponse(xmlDocFENSANORRequest, xmlComeFromIntegra, xmlFENSANORDefaultParam, iRequest_Id, objclsDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id))
                    xmlDocFENSANORResToIntegraRes = FENSANORRespToIntegraResAccountBalanceTransfer(xmlDocFENSANORResponse, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.L3Creatation
                    xmlDocFENSANORResponse = clsFENSANORConnector.getAccountEnquiryResponse(xmlDocFENSANORRequest, xmlComeFromIntegra, xmlFENSANORDefaultParam, iRequest_Id, objclsDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id))
                    xmlDocFENSANORResToIntegraRes = FENSANORRespToIntegraResAccountEnquiry(xmlDocFENSANORResponse, xmlComeFromIntegra, iInterface_Mode)

            End Select
            Return xmlDocFENSANORResToIntegraRes
        Catch ex As Exception
            ' Any exception in this block, whether from the connector, the file-name lookup or a
            ' mapper that lets one escape, is reported as a communication failure.
            ' GenerateErrorXml then resolves this code to a description and prefixes it.
            Dim strErrorDesc As String = CommonLib.clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, strErrorDesc)
        End Try

    End Function

    ''' <summary>
    ''' Maps a balance reply into a response with Header/ExtendedData "No" and a Data block. On
    ''' success it copies CustId and AccountNo from the original request, and Currency and
    ''' AccountBalance from the reply. On failure it writes only Status F and ErrorDesc.
    ''' </summary>
    Private Function FENSANORRespToIntegraResAccountBalance(ByVal xmlDocFENSANORResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        Dim xmlDocFENSANORRespToIntegraRes As New XmlDocument
        Try
            Dim xmlResponse As XmlElement

            Dim xmlReqHeader As XmlElement
            Dim xmlReqBody As XmlElement
            Dim strRootNodeName As String = CreateRootElementForIntegraResponse(xmlDocFENSANORRespToIntegraRes, iInterface_Mode)
            xmlResponse = xmlDocFENSANORRespToIntegraRes.CreateElement(strRootNodeName)
            xmlDocFENSANORRespToIntegraRes.AppendChild(xmlResponse)

            'XML Header Portion

            xmlReqHeader = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Header", "")
            AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqHeader, "ExtendedData", "No")

            'XML Body Portion

            xmlReqBody = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Data", "")

            'Authentication Successfull?
            Dim strErrorDescription As String
            Dim strErrorCode As String
            ' A missing ErrorDescription or ErrorCode element throws on Item(0) and is treated as
            ' an empty string, so a reply without error elements counts as success.
            Try
                strErrorDescription = xmlDocFENSANORResponse.GetElementsByTagName("ErrorDescription").Item(0).InnerText
            Catch ex As Exception
                strErrorDescription = ""
            End Try
            Try
                strErrorCode = xmlDocFENSANORResponse.GetElementsByTagName("ErrorCode").Item(0).InnerText
            Catch ex As Exception
                strErrorCode = ""
            End Try
            ' Success means an empty code or exactly "0". Any other text, such as "00" or " 0", is
            ' taken as failure.
            If strErrorCode = "" Or strErrorCode = "0" Then
                Dim strAccountStatus As String
                Dim strCustId As String = xmlComeFromIntegra.GetElementsByTagName("CustId").Item(0).InnerText

                Dim strAccountNo As String = xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText
                Dim strAcctCurrency As String = xmlDocFENSANORResponse.GetElementsByTagName("Currency").Item(0).InnerText
                Dim strFreeBalance As String = xmlDocFENSANORResponse.GetElementsByTagName("AccountBalance").Item(0).InnerText


                strAccountStatus = "Y"
                ' Parsing through Decimal normalises the balance text; "0001250.50" becomes
                ' "1250.50" when converted back to a string with the current culture. A
                ' non-numeric balance throws here and produces the transformation error document
                ' instead.
                strFreeBalance = Convert.ToDecimal(strFreeBalance)

                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "S")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", strErrorDescription.Trim)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "CustID", strCustId.Trim)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "AccountNo", strAccountNo.Trim)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Currency", strAcctCurrency.Trim)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "FreeBalance", strFreeBalance)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "AccountUsable", strAccountStatus.Trim)
            Else
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "F")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", strErrorDescription)
            End If

        Catch ex As Exception
            Dim strErrorDesc As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorDesc)
        End Try
        Return xmlDocFENSANORRespToIntegraRes

    End Function

    ''' <summary>
    ''' Maps a transfer reply. Failure is signalled only by the presence of an Error_Desc element,
    ''' and the reply's code fields are not read. RefNo is always written as an empty element in
    ''' both outcomes.
    ''' </summary>
    Private Function FENSANORRespToIntegraResAccountBalanceTransfer(ByVal xmlDocFENSANORResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        Dim xmlDocFENSANORRespToIntegraRes As New XmlDocument
        Try
            Dim xmlResponse As XmlElement

            Dim xmlReqHeader As XmlElement
            Dim xmlReqBody As XmlElement
            Dim strRootNodeName As String = CreateRootElementForIntegraResponse(xmlDocFENSANORRespToIntegraRes, iInterface_Mode)
            xmlResponse = xmlDocFENSANORRespToIntegraRes.CreateElement(strRootNodeName)
            xmlDocFENSANORRespToIntegraRes.AppendChild(xmlResponse)

            'XML Header Portion

            xmlReqHeader = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Header", "")
            AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqHeader, "ExtendedData", "No")

            'XML Body Portion

            xmlReqBody = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Data", "")

            'Authentication Successfull?


            Dim strErrorCode As String = "0"
            Dim strErrorDescription As String = ""
            Dim strRefNo As String = ""

            ' When several Error_Desc elements exist, only the first one's text becomes the
            ' description.
            Dim xmlErrDescList As XmlNodeList = xmlDocFENSANORResponse.GetElementsByTagName("Error_Desc")
            If xmlErrDescList.Count > 0 Then
                strErrorCode = "1"
                strErrorDescription = xmlErrDescList.Item(0).InnerText
            End If

            ' The string is compared with the integer 0 through VB conversion: "0" is equal and
            ' "1" is not. Only those two values are ever assigned above.
            If strErrorCode = 0 Then
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "S")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", "")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "RefNo", strRefNo)
            Else
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "F")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", strErrorDescription)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "RefNo", strRefNo)
            End If

        Catch ex As Exception
            ' An exception while building this response is logged with the same source label
            ' as the entry point, then turned into a transformation error document.
            Dim strErrSource As String = "clsxmltransformation : RequestXmlTransformation "
            Dim strErrStackTrace As String = ex.StackTrace
            Dim strErrNumber As String = Err.Number
            Dim strErrDesc As String = ex.Message & " Source : " & ex.Source & _
                        "interface mode :" & iInterface_Mode & _
                        "Interface_Name :" & Interface_Name.AccountBalanceTransfer

            Dim strErrVendor As String = ""
            Dim strErrAction As String = ""
            Dim strErrObjectName As String = ""
            CommonLib.clsWriteErrorLog.WriteLogFilethrd(strErrSource, strErrStackTrace, strErrNumber, strErrDesc, strErrVendor, strErrAction, strErrObjectName)

            Dim strErrorDesc As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorDesc)


        End Try
        Return xmlDocFENSANORRespToIntegraRes

    End Function

    ''' <summary>
    ''' Maps an enquiry reply. On success, every listed customer field is copied from the first
    ''' matching tag in the reply and appended directly under the root, beside Header and Data
    ''' rather than inside Data. On failure, Status F and ErrorDesc go inside Data.
    ''' </summary>
    Private Function FENSANORRespToIntegraResAccountEnquiry(ByVal xmlDocFENSANORResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument


        Dim xmlDocFENSANORRespToIntegraRes As New XmlDocument


        Try
            Dim xmlResponse As XmlElement

            Dim xmlReqHeader As XmlElement
            Dim xmlReqBody As XmlElement
            Dim strRootNodeName As String = CreateRootElementForIntegraResponse(xmlDocFENSANORRespToIntegraRes, iInterface_Mode)
            xmlResponse = xmlDocFENSANORRespToIntegraRes.CreateElement(strRootNodeName)
            xmlDocFENSANORRespToIntegraRes.AppendChild(xmlResponse)

            'XML Header Portion

            xmlReqHeader = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Header", "")
            AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqHeader, "ExtendedData", "No")

            'XML Body Portion

            xmlReqBody = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Data", "")

            'Authentication Successfull?
            Dim strErrorDescription As String
            Dim strErrorCode As String
            ' Missing ErrorDescription or ErrorCode elements are treated as empty, exactly as in
            ' the balance mapper.
            Try
                strErrorDescription = xmlDocFENSANORResponse.GetElementsByTagName("ErrorDescription").Item(0).InnerText
            Catch ex As Exception
                strErrorDescription = ""
            End Try
            Try
                strErrorCode = xmlDocFENSANORResponse.GetElementsByTagName("ErrorCode").Item(0).InnerText
            Catch ex As Exception
                strErrorCode = ""
            End Try
            If strErrorCode = "" Or strErrorCode = "0" Then
                ' Each field reads Item(0) of its tag, so if any one tag is absent the exception
                ' abandons the whole response and the Catch returns the transformation error
                ' document.
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "account", xmlDocFENSANORResponse.GetElementsByTagName("account").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "address1", xmlDocFENSANORResponse.GetElementsByTagName("address1").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "address2", xmlDocFENSANORResponse.GetElementsByTagName("address2").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "address3", xmlDocFENSANORResponse.GetElementsByTagName("address3").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "cif", xmlDocFENSANORResponse.GetElementsByTagName("cif").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "city", xmlDocFENSANORResponse.GetElementsByTagName("city").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "COUNTRY", xmlDocFENSANORResponse.GetElementsByTagName("COUNTRY").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "CUSTOMER_TYPE", xmlDocFENSANORResponse.GetElementsByTagName("CUSTOMER_TYPE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "DateTime", xmlDocFENSANORResponse.GetElementsByTagName("DateTime").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "district", xmlDocFENSANORResponse.GetElementsByTagName("district").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "dob", xmlDocFENSANORResponse.GetElementsByTagName("dob").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "DOM_COUNTRY", xmlDocFENSANORResponse.GetElementsByTagName("DOM_COUNTRY").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "email", xmlDocFENSANORResponse.GetElementsByTagName("email").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "error", xmlDocFENSANORResponse.GetElementsByTagName("error").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "FATHER_NAME", xmlDocFENSANORResponse.GetElementsByTagName("FATHER_NAME").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "firstname", xmlDocFENSANORResponse.GetElementsByTagName("firstname").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "GENDER_CODE", xmlDocFENSANORResponse.GetElementsByTagName("GENDER_CODE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "HOME_BRANCH", xmlDocFENSANORResponse.GetElementsByTagName("HOME_BRANCH").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "idissued_date", xmlDocFENSANORResponse.GetElementsByTagName("idissued_date").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "idissuedat", xmlDocFENSANORResponse.GetElementsByTagName("idissuedat").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "idnum", xmlDocFENSANORResponse.GetElementsByTagName("idnum").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "idtype", xmlDocFENSANORResponse.GetElementsByTagName("idtype").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "landnum", xmlDocFENSANORResponse.GetElementsByTagName("landnum").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "lname", xmlDocFENSANORResponse.GetElementsByTagName("lname").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "MARITAL_STATUS", xmlDocFENSANORResponse.GetElementsByTagName("MARITAL_STATUS").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "midname", xmlDocFENSANORResponse.GetElementsByTagName("midname").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "mobnum", xmlDocFENSANORResponse.GetElementsByTagName("mobnum").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "MOTHER_NAME", xmlDocFENSANORResponse.GetElementsByTagName("MOTHER_NAME").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "NATIONALITY", xmlDocFENSANORResponse.GetElementsByTagName("NATIONALITY").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "NPA_NON_TRADE", xmlDocFENSANORResponse.GetElementsByTagName("NPA_NON_TRADE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "NPA_TRADE", xmlDocFENSANORResponse.GetElementsByTagName("NPA_TRADE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "pannum", xmlDocFENSANORResponse.GetElementsByTagName("pannum").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "PHONE_BUSINESS", xmlDocFENSANORResponse.GetElementsByTagName("PHONE_BUSINESS").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "pincode", xmlDocFENSANORResponse.GetElementsByTagName("pincode").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "relativeindi", xmlDocFENSANORResponse.GetElementsByTagName("relativeindi").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "relativename", xmlDocFENSANORResponse.GetElementsByTagName("relativename").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "RESIDENTIAL_STATUS", xmlDocFENSANORResponse.GetElementsByTagName("RESIDENTIAL_STATUS").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "salutation", xmlDocFENSANORResponse.GetElementsByTagName("salutation").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "state", xmlDocFENSANORResponse.GetElementsByTagName("state").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Status", xmlDocFENSANORResponse.GetElementsByTagName("Status").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "subdist", xmlDocFENSANORResponse.GetElementsByTagName("subdist").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "TITLE_CODE", xmlDocFENSANORResponse.GetElementsByTagName("TITLE_CODE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "uidnum", xmlDocFENSANORResponse.GetElementsByTagName("uidnum").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "VIP_CODE", xmlDocFENSANORResponse.GetElementsByTagName("VIP_CODE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "VISA_DETAILS", xmlDocFENSANORResponse.GetElementsByTagName("VISA_DETAILS").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "VISA_EXP_DATE", xmlDocFENSANORResponse.GetElementsByTagName("VISA_EXP_DATE").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "VISA_ISSUE_BY", xmlDocFENSANORResponse.GetElementsByTagName("VISA_ISSUE_BY").Item(0).InnerText)
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "VISA_ISSUE_DATE", xmlDocFENSANORResponse.GetElementsByTagName("VISA_ISSUE_DATE").Item(0).InnerText)
            Else
                ' Only this branch reports a description; on the success path the reply's own
                ' "Status" and "error" tags are copied under the root instead.
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "F")
                AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", strErrorDescription)
            End If


        Catch ex As Exception
            Dim strErrorDesc As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorDesc)
        End Try

        Return xmlDocFENSANORRespToIntegraRes

    End Function

    ''' <summary>
    ''' Returns "S" only when the first ActCode element's trimmed text is "000". With no ActCode
    ''' element or any other code, it returns "F".
    ''' </summary>
    Private Function GetStatusFENSANORResponse(ByVal iInterface_Mode As Integer, ByVal xmlDocFENSANORResponse As XmlDocument) As Char
        Dim strResponseStatus As Char = "F"
        Dim xmlActCodeList As XmlNodeList = xmlDocFENSANORResponse.GetElementsByTagName("ActCode")
        If xmlActCodeList.Count > 0 Then
            If xmlActCodeList.Item(0).InnerText.Trim = "000" Then
                strResponseStatus = "S"
            End If
        End If
        Return strResponseStatus
    End Function

    ''' <summary>
    ''' Returns the given document unchanged for every mode.
    ''' </summary>
    Private Function CheckFENSANORResponse(ByVal xmlFENSANORResponse As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance

        End Select

        Return xmlFENSANORResponse
    End Function

#End Region

    ''' <summary>
    ''' Builds a failure response whose root name comes from the mode, with an empty Header and a
    ''' Data block holding Status F and ErrorDesc. A custom message longer than 2 characters is used
    ''' as given. Otherwise the description is looked up from the response code in the database.
    ''' </summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, ByVal ErrorRespCode As String, Optional ByVal strCustomErrorMsg As String = "") As XmlDocument

        Dim xmlDocFENSANORRespToIntegraRes As New XmlDocument
        Dim xmlResponse As XmlElement
        Dim strRootNodeName As String = CreateRootElementForIntegraResponse(xmlDocFENSANORRespToIntegraRes, iInterface_Mode)
        xmlResponse = xmlDocFENSANORRespToIntegraRes.CreateElement(strRootNodeName)
        xmlDocFENSANORRespToIntegraRes.AppendChild(xmlResponse)
        Dim xmlReqHeader As XmlElement
        Dim xmlReqBody As XmlElement
        xmlReqHeader = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Header", "")
        xmlReqBody = AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlResponse, "Data", "")


        Dim strErrorDesc As String = ""
        ' RequestXmlTransformation passes an empty code with a custom message, which takes this
        ' branch. The response mappers pass only a code, so their description comes from the
        ' lookup.
        If strCustomErrorMsg.Length > 2 Then
            strErrorDesc = strCustomErrorMsg
        Else
            strErrorDesc = GetErrorDescByRespCode(ErrorRespCode)
            ' The code is compared case-insensitively; only the communication-failure code gets
            ' the connector's name put before the looked-up description.
            If ErrorRespCode.ToUpper = "COMMUNICATIONFAILED" Then
                strErrorDesc = "FENSANOR " & strErrorDesc
            End If
        End If



        AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "Status", "F")
        AddXMLNode(xmlDocFENSANORRespToIntegraRes, xmlReqBody, "ErrorDesc", strErrorDesc)
        Return xmlDocFENSANORRespToIntegraRes
    End Function

#Region "Sub methods"

    ''' <summary>
    ''' Runs the parameter stored procedure for the mode and loads its single scalar result as XML.
    ''' A null or non-XML result makes LoadXml throw, and RequestXmlTransformation logs and rethrows
    ''' that exception.
    ''' </summary>
    Private Function GetDefaultParametersXML(ByVal iInterface_Mode As Integer) As XmlDocument
        Dim strXmlParam As String = ""
        Dim xmlFENSANORParam As New XmlDocument
        ' The mode is concatenated as an integer, so only the enum values map to parameter sets;
        ' the integration type is fixed for every call.
        sql = "UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 13"
        objDal = New CommonLib.NewDal
        strXmlParam = objDal.ExecScalerQuiery(sql)
        xmlFENSANORParam.LoadXml(strXmlParam)
        Return xmlFENSANORParam
    End Function

    ''' <summary>
    ''' Only AccountBalance has a name here; every other mode returns an empty string.
    ''' </summary>
    Private Function GetInterfaceNameByInterface_Mode(ByVal iInterface_Mode As Integer) As String
        Dim strInterfaceName As String = ""
        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance
                strInterfaceName = "GetAccountBalance"
        End Select
        Return strInterfaceName
    End Function

    ''' <summary>
    ''' Only AccountBalance maps to "ENQR"; every other mode returns an empty string.
    ''' </summary>
    Private Function GetServiceIdByInterface_Mode(ByVal iInterface_Mode As Integer) As String
        Dim strServiceId As String = ""
        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance
                strServiceId = "ENQR"

        End Select
        Return strServiceId
    End Function

    ''' <summary>
    ''' Maps the three known service ids to module ids and returns an empty string for any other
    ''' value, including the empty id returned by GetServiceIdByInterface_Mode for modes without a
    ''' service id.
    ''' </summary>
    Private Function GetModuleIdByServiceId(ByVal strServiceId As String) As String
        Dim strModuleId As String = ""
        If strServiceId = "ENQR" Then       ''for Finacle 10.X Account Balance Request 
            strModuleId = "CUIN"
        ElseIf strServiceId = "NFIN" Then
            strModuleId = "CUFU"
        ElseIf strServiceId = "FINP" Then   'for Finacle 10.X Account Balance Transfer
            strModuleId = "XFR"
        End If
        Return strModuleId
    End Function

    ''' <summary>
    ''' Resolves a path beneath the document's root element and returns that node's InnerXml, so
    ''' entities stay escaped; for example, an ampersand comes back as "&amp;amp;".
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As XmlDocument, ByVal strNodePath As String) As String
        ' The root's name is prepended to build a path relative to the document node. For example,
        ' root "Request" and "/Data/AccountNo" give "Request/Data/AccountNo". If the first child
        ' is an XML declaration or comment, its name is used instead, the path matches nothing,
        ' and InnerXml throws on Nothing.
        strNodePath = xmlDocfromIntegra.FirstChild.LocalName & strNodePath
        Dim xmlSelectNode As XmlNode
        xmlSelectNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)
        Return xmlSelectNode.InnerXml
    End Function

    ''' <summary>
    ''' Appends a new element holding one text node to the given parent and returns the element, so
    ''' callers can nest further nodes under it, as with Header and Data. An empty string still adds
    ''' an empty text node.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        Dim xmlElement As XmlElement = xmlDoc.CreateElement(strNode)
        Dim xmltext As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.AppendChild(xmlElement)
        xmlElement.AppendChild(xmltext)
        Return xmlElement
    End Function
    Private Function AddXMLSiblingsNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        Dim xmlElement As XmlElement = xmlDoc.CreateElement(strNode)
        Dim xmltext As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.InsertAfter(xmlElement, parentNode)
        Return xmlElement
    End Function
    ''' <summary>
    ''' Returns "INT_Response_" followed by the contract name for the mode; for example,
    ''' AccountBalance gives "INT_Response_GetAccountBalance". It only computes the name and leaves
    ''' the passed document untouched; callers create and append the root themselves.
    ''' </summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocFENSANORRespToIntegraRes As XmlDocument, ByVal iInterface_Mode As Integer) As String
        Dim strGetContractType As String = ""
        Select Case iInterface_Mode
            Case Interface_Name.L3Creatation
                strGetContractType = "L3Creatation"
            Case Interface_Name.AccountBalance
                strGetContractType = "GetAccountBalance"
            Case Interface_Name.AccountBalanceTransfer
                strGetContractType = "GetAccountBalanceTransfer"
        End Select
        ' An unrecognised mode leaves the contract name empty, so the root becomes just
        ' "INT_Response_".
        Dim strIntegraResponse As String = "INT_Response_" & strGetContractType
        Return strIntegraResponse
    End Function
    ''' <summary>
    ''' Maps a trimmed status letter to "S" or "F". "S", "W" and an empty string count as success,
    ''' and "R", "E" and any other value count as failure.
    ''' </summary>
    Private Function GetStatusFENSANORResponse(ByVal strResponseStatus As String) As Char
        Dim strStatus As Char = "F"
        Dim strTrimStatus As String = strResponseStatus.Trim()
        If strTrimStatus = "S" Then
            strStatus = "S"
        ElseIf strTrimStatus = "W" Then
            strStatus = "S"
        ElseIf strTrimStatus = "R" Then
            strStatus = "F"
        ElseIf strTrimStatus = "E" Then
            strStatus = "F"
        ElseIf strTrimStatus = "" Then
            strStatus = "S"
        End If
        Return strStatus
    End Function
    ''' <summary>
    ''' Looks up a description for a response code through a stored procedure, doubling single
    ''' quotes in the code first, and returns the scalar result as text.
    ''' </summary>
    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        Dim strErrorDesc As String = ""
        sql = "UspGetErrorDesc @RespCode = '" & Replace(strRespCode, "'", "''") & "'"
        objDal = New CommonLib.NewDal
        strErrorDesc = objDal.ExecScalerQuiery(sql)
        Return strErrorDesc
    End Function

    ''' <summary>
    ''' Runs the stored procedure that creates an L3 bank request and returns the scalar it yields
    ''' as the new request id. A null or non-numeric result fails the conversion, and that error is
    ''' logged and rethrown.
    ''' </summary>
    Private Function CreateBankRequestForL3Creation() As Integer
        Dim iReq_Id As Integer = 0
        Try
            objDal = New CommonLib.NewDal
            sql = "UspCreateBankRequestL3Creation"
            iReq_Id = Convert.ToInt32(objDal.ExecScalerQuiery(sql))
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - Bank XML by System for L3Createion : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            Throw ex
        End Try

        Return iReq_Id
    End Function

    ''' <summary>
    ''' Left-pads with zeros to 20 characters, so "12550" becomes fifteen zeros followed by "12550";
    ''' strings that are already 20 characters or longer are returned unchanged.
    ''' </summary>
    Private Function ChangeAmount20Digit(ByVal strAmount As String) As String
        Return strAmount.PadLeft(20, "0")
    End Function
#End Region
End Class
