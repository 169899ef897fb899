' Fetches account balance, balance transfer and account enquiry responses as XmlDocuments, picking
' the source from the shared deployment mode setting. In Production each method sends the request
' through the matching service connector call, saves the raw reply through clsDBUpdate, strips the
' XML declaration and parses the rest. In Stub it loads a caller-named file from the stub folder
' and saves that file's markup instead. The second class serves header values and queue settings
' from appSettings, cutting some header values to fixed lengths.
Imports CommonLib
Imports System.Xml

''' <summary>
''' All three public methods follow one pattern and differ only in which connector call they make in
''' Production.
''' </summary>
Public Class clsFENSANORConnector
    Dim objclsDBUpdate As New clsDBUpdate
    ''' <summary>
    ''' Compared against clsStaticParameter.DeploymentMode; only Production and Stub fill the
    ''' returned document, while Testing falls through to an empty one.
    ''' </summary>
    Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum
    ''' <summary>
    ''' Interface id stored next to each saved response by SaveRequestResponseXML.
    ''' </summary>
    Enum Interface_Name
        AccountBalance = 3
    End Enum
#Region "AccountBalance"
    ''' <summary>
    ''' Returns the parsed host reply in Production, the stub file in Stub, and a document with no
    ''' root element in Testing or any other mode.
    ''' </summary>
    Public Function getAccountBalanceResponse(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String) As XmlDocument
        Dim xmlDocFENSANORResponse As New XmlDocument
        ' With no resolver, loading does not fetch external DTDs or entities that the host reply
        ' or stub file might reference.
        xmlDocFENSANORResponse.XmlResolver = Nothing
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            Dim objclsFENSANORServiceConnector As New FENSANORConnector.clsFENSANORServiceConnector
            Dim objclsDBUpdate As New clsDBUpdate
            Try
                Dim strResponse As String = objclsFENSANORServiceConnector.getAccountBalance(xmlDocFENSANORRequest)
                Dim strSearch As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
                Dim strSearchHost As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
                ' Saved before stripping and parsing, so the database keeps the exact host text,
                ' declaration included, even if LoadXml below throws.
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, strResponse)
                ' String.Replace is exact and case-sensitive, hence one literal per encoding
                ' spelling; a declaration with other quoting or attributes is left in place and
                ' parsed normally.
                strResponse = strResponse.Replace(strSearch, "")
                strResponse = strResponse.Replace(strSearchHost, "")

                ' A malformed reply raises XmlException, which the catch below does not handle, so
                ' it reaches the caller without a log entry.
                xmlDocFENSANORResponse.LoadXml(strResponse)
                Return xmlDocFENSANORResponse
            Catch objFENSANORConExe As FENSANORConnector.FENSANORConnectorException
                ' Only connector failures are logged, with stack trace, message and source, before
                ' being rethrown so the caller still sees the failure.
                clsWriteErrorLog.WriteLogFilethrd("Error - FENSANORSendReceive : ", objFENSANORConExe.StackTrace, Err.Number, objFENSANORConExe.Message + " Source : " + objFENSANORConExe.Source, "", "", "")
                Throw objFENSANORConExe
            End Try
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then

        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            ' The stub path is plain concatenation, so PathReqRespFolder_Stub must end with a path
            ' separator or XmlName must start with one; a missing file makes Load throw before
            ' anything is saved.
            Dim objclsDBUpdate As New clsDBUpdate
            'For testing purpose
            xmlDocFENSANORResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & XmlName)
            ' InnerXml of the loaded file is stored, so the saved text matches the stub file's
            ' content rather than a host reply.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, xmlDocFENSANORResponse.InnerXml)
            Return xmlDocFENSANORResponse
        End If
        ' Reached only when no branch above returned, giving callers an empty XmlDocument whose
        ' DocumentElement is Nothing.
        Return xmlDocFENSANORResponse
    End Function
#End Region

#Region "AccountBalanceTransfer"
    ''' <summary>
    ''' Same flow as the balance method, but Production sends the request through the connector's
    ''' balance transfer call.
    ''' </summary>
    Public Function getAccountBalanceTransferResponse(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String) As XmlDocument
        Dim xmlDocFENSANORResponse As New XmlDocument
        xmlDocFENSANORResponse.XmlResolver = Nothing
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            Dim objclsFENSANORServiceConnector As New FENSANORConnector.clsFENSANORServiceConnector
            Dim objclsDBUpdate As New clsDBUpdate
            Try
                Dim strResponse As String = objclsFENSANORServiceConnector.getAccountBalanceTransfer(xmlDocFENSANORRequest)
                Dim strSearch As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
                Dim strSearchHost As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, strResponse)
                strResponse = strResponse.Replace(strSearch, "")
                strResponse = strResponse.Replace(strSearchHost, "")

                xmlDocFENSANORResponse.LoadXml(strResponse)
                Return xmlDocFENSANORResponse
            Catch objFENSANORConExe As FENSANORConnector.FENSANORConnectorException
                clsWriteErrorLog.WriteLogFilethrd("Error - FENSANORSendReceive : ", objFENSANORConExe.StackTrace, Err.Number, objFENSANORConExe.Message + " Source : " + objFENSANORConExe.Source, "", "", "")
                Throw objFENSANORConExe
            End Try
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then

        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            Dim objclsDBUpdate As New clsDBUpdate
            'For testing purpose
            xmlDocFENSANORResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & XmlName)
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, xmlDocFENSANORResponse.InnerXml)
            Return xmlDocFENSANORResponse
        End If
        Return xmlDocFENSANORResponse
    End Function
#End Region

#Region "AccountEnquiry"
    ''' <summary>
    ''' Same flow as the balance method, but Production uses the enquiry call and writes log entries
    ''' around it.
    ''' </summary>
    Public Function getAccountEnquiryResponse(ByVal xmlDocFENSANORRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal xmlFENSANORDefaultParam As XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String) As XmlDocument
        Dim xmlDocFENSANORResponse As New XmlDocument
        xmlDocFENSANORResponse.XmlResolver = Nothing
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            Dim objclsFENSANORServiceConnector As New FENSANORConnector.clsFENSANORServiceConnector
            Dim objclsDBUpdate As New clsDBUpdate
            Try
                ' The start and end entries bracket the host call so its duration shows in the
                ' log; if the call throws, no end entry is written.
                clsWriteErrorLog.WriteLogFilethrd("getAccountEnquiry-Start", "", "", "", "", "", "")
                Dim strResponse As String = objclsFENSANORServiceConnector.getAccountEnquiry(xmlDocFENSANORRequest)
                clsWriteErrorLog.WriteLogFilethrd("getAccountEnquiry-End", "", "", "", "", "", "")
                Dim strSearch As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
                Dim strSearchHost As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, strResponse)
                strResponse = strResponse.Replace(strSearch, "")
                strResponse = strResponse.Replace(strSearchHost, "")

                xmlDocFENSANORResponse.LoadXml(strResponse)
                Return xmlDocFENSANORResponse
            Catch objFENSANORConExe As FENSANORConnector.FENSANORConnectorException
                clsWriteErrorLog.WriteLogFilethrd("Error - FENSANORSendReceive : ", objFENSANORConExe.StackTrace, Err.Number, objFENSANORConExe.Message + " Source : " + objFENSANORConExe.Source, "", "", "")
                Throw objFENSANORConExe
            End Try
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then

        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            Dim objclsDBUpdate As New clsDBUpdate
            'For testing purpose
            xmlDocFENSANORResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & XmlName)
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Interface_Name.AccountBalance, xmlDocFENSANORResponse.InnerXml)
            Return xmlDocFENSANORResponse
        End If
        Return xmlDocFENSANORResponse
    End Function
#End Region


End Class

''' <summary>
''' Shared read-only accessors over appSettings; every value is read again on each access, so config
''' changes show up in the next request built.
''' </summary>
Public Class clsStaticParameterFENSANOR

#Region "AccountBalance & AccountBalanceTransfer & AccountEnquiry"

    Public Shared ReadOnly Property Country() As String
        Get
            ' Capped to 2 characters by GetConfigValue, so a longer configured value is cut rather
            ' than rejected.
            Return GetConfigValue("Country", 2)
        End Get
    End Property

    Public Shared ReadOnly Property ChannelType() As String
        Get
            Return GetConfigValue("ChannelType", 2)
        End Get
    End Property

    Public Shared ReadOnly Property BrCode() As String
        Get
            Return GetConfigValue("BrCode", 4)
        End Get
    End Property

    Public Shared ReadOnly Property VersionNum() As String
        Get
            Return GetConfigValue("VersionNum", 4)
        End Get
    End Property

    Public Shared ReadOnly Property ChannelId() As String
        Get
            Return GetConfigValue("ChannelId", 4)
        End Get
    End Property

    Public Shared ReadOnly Property HostUserId() As String
        Get
            ' With a 20-character setting, only the first 15 characters are returned; a shorter
            ' value comes back whole.
            Return GetConfigValue("HostUserId", 15)
        End Get
    End Property

    Public Shared ReadOnly Property ContinueOnError() As String
        Get
            Return GetConfigValue("ContinueOnError", 1)
        End Get
    End Property

    Public Shared ReadOnly Property IsOnline() As String
        Get
            Return GetConfigValue("IsOnline", 1)
        End Get
    End Property

    Public Shared ReadOnly Property HoldDeptCode() As String
        Get
            ' No length cap, so the setting is returned unchanged and is Nothing when the key is
            ' missing.
            Return GetConfigValue("HoldDeptCode")
        End Get
    End Property

    Public Shared ReadOnly Property HoldRsnCode() As String
        Get
            Return GetConfigValue("HoldRsnCode")
        End Get
    End Property

    Public Shared ReadOnly Property AcCategory() As String
        Get
            Return GetConfigValue("AcCategory")
        End Get
    End Property

    Public Shared ReadOnly Property ExpiryDate() As String
        Get
            Dim systeDateTime As DateTime = DateTime.Now
            ' Adds ExpiryAfterMonth months to the current local time and formats the result
            ' day-month-year with no separators; a missing key converts to 0 and yields today,
            ' while a non-numeric value throws here. AddMonths clamps the day, so day 31 plus one
            ' month into a 30-day month gives day 30.
            Return systeDateTime.AddMonths(Convert.ToInt32(GetConfigValue("ExpiryAfterMonth"))).ToString("ddMMyyyy")
        End Get
    End Property

    Public Shared ReadOnly Property AcType() As String
        Get
            Return GetConfigValue("AcType")
        End Get
    End Property

    '20140826
    Public Shared ReadOnly Property mqManager() As String
        Get
            ' Queue settings bypass GetConfigValue, so they are neither truncated nor logged on
            ' error.
            Return System.Configuration.ConfigurationManager.AppSettings("mqManager")
        End Get
    End Property

    Public Shared ReadOnly Property channel() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("channel")
        End Get
    End Property

    Public Shared ReadOnly Property ipAddress() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("ipAddress")
        End Get
    End Property

    Public Shared ReadOnly Property putQueue() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("putQueue")
        End Get
    End Property

    Public Shared ReadOnly Property getQueue() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("getQueue")
        End Get
    End Property

    Public Shared ReadOnly Property port() As Integer
        Get
            ' The string setting is converted to Integer on return: a missing key gives 0 and a
            ' non-numeric value throws a cast exception to the caller.
            Return (System.Configuration.ConfigurationManager.AppSettings("port"))
        End Get
    End Property

    Public Shared ReadOnly Property timeout() As Integer
        Get
            Return (System.Configuration.ConfigurationManager.AppSettings("timeout"))
        End Get
    End Property

    Public Shared ReadOnly Property charSet() As Integer
        Get
            Return (System.Configuration.ConfigurationManager.AppSettings("charSet"))
        End Get
    End Property
    '20140826

    '20140919
    Public Shared ReadOnly Property DbTxnCode() As String
        Get
            Return GetConfigValue("DbTxnCode")
        End Get
    End Property

    Public Shared ReadOnly Property CrTxnCode() As String
        Get
            Return GetConfigValue("CrTxnCode")
        End Get
    End Property
    '20140919

#End Region

    ''' <summary>
    ''' Reads one appSettings key and, when iValueLenth is not the -1 default, keeps at most that
    ''' many leading characters.
    ''' </summary>
    Public Shared Function GetConfigValue(ByVal strConfigKey As String, Optional ByVal iValueLenth As Integer = -1) As String
        Dim strConfigValue As String = ""

        Try
            strConfigValue = System.Configuration.ConfigurationManager.AppSettings(strConfigKey)
            If iValueLenth <> -1 Then
                ' Left returns an empty string for a missing key, so capped properties never
                ' return Nothing; for example, a setting of "ABCDE" with length 4 gives "ABCD".
                strConfigValue = Left(strConfigValue, iValueLenth)
            Else
                strConfigValue = System.Configuration.ConfigurationManager.AppSettings(strConfigKey)
            End If

        Catch objException As Exception
            ' Errors are logged and swallowed, so callers get whatever was read before the
            ' failure, the empty string if the read itself failed.
            clsWriteErrorLog.WriteLogFilethrd("Error in Config File : ", objException.StackTrace, Err.Number, objException.Message + " Source : " + objException.Source, "", "", "")
        End Try


        Return strConfigValue
    End Function

End Class
