' Records a request's progress in the database: its status and time stamps in Request, and each XML
' text that passes through in RequestResponseXML.
Public Class clsDBUpdate

    ''' <summary>
    ''' Sets the status (2 processing, 3 complete) and stamps the named time column
    ''' (Request_ProcessTime, Request_CompleteTime) with the current time.
    ''' </summary>
    Public Sub UpdateRequestStatusByReqId(ByVal iRequest_Id As Integer, ByVal iStatus As Integer, ByVal strTimeColumn As String)
        Execute("UPDATE Request SET Request_Status = @Value, " & strTimeColumn & " = now() WHERE Request_Id = @Request_Id", iRequest_Id, iStatus)
    End Sub

    ''' <summary>
    ''' Stores one XML text with its type: 1 the response handed back, 2 the request sent to the
    ''' bank, 3 the bank's reply.
    ''' </summary>
    Public Sub SaveRequestResponseXML(ByVal iRequest_Id As Integer, ByVal iXmlType As Integer, ByVal strXml As String)
        Execute("INSERT INTO RequestResponseXML (Request_Id, Xml_Type, Xml) VALUES (@Request_Id, @Value, @Xml)", iRequest_Id, iXmlType, strXml)
    End Sub

    ''' <summary>
    ''' The name of the stub reply file registered with the request; "" when there is none.
    ''' </summary>
    Public Function getBankingResponseFileNameByRequestID(ByVal iRequest_Id As Integer) As String
        Return Convert.ToString(Execute("SELECT BankingResponseFileName FROM Request WHERE Request_Id = @Request_Id", iRequest_Id))
    End Function

    Private Function Execute(ByVal sql As String, ByVal iRequest_Id As Integer, Optional ByVal objValue As Object = Nothing, Optional ByVal strXml As String = Nothing) As Object
        Using con As New NpgsqlConnection(clsStaticParameter.ConnectionString), cmd As New NpgsqlCommand(sql, con)
            cmd.Parameters.AddWithValue("Request_Id", iRequest_Id)
            cmd.Parameters.AddWithValue("Value", If(objValue, DBNull.Value))
            cmd.Parameters.AddWithValue("Xml", If(CObj(strXml), DBNull.Value))
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Class
