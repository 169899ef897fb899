' Runs the program's stored-procedure calls against PostgreSQL. The callers write them the SQL Server
' way, "Name @Param = value, ..." or "Name 'a','b'"; each is run as a call of the PostgreSQL function
' of that name, with "@Param =" given as "Param =>".
Public Class NewDal

    Private Shared Function ToFunctionCall(ByVal sql As String) As String
        Dim strParts() As String = sql.Trim().Split(New Char() {" "c}, 2)
        Dim strArguments As String = If(strParts.Length > 1, Regex.Replace(strParts(1), "@(\w+)\s*=", "$1 =>"), "")
        Return "SELECT * FROM " & strParts(0) & "(" & strArguments & ")"
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text; an empty result or NULL gives "".
    ''' </summary>
    Public Function ExecScalerQuiery(ByVal sql As String) As String
        Using con As New NpgsqlConnection(clsStaticParameter.ConnectionString), cmd As New NpgsqlCommand(ToFunctionCall(sql), con)
            con.Open()
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Fills the call's rows into a table named tableName and returns the i-th table of the result.
    ''' </summary>
    Public Function GetTableBySqlQuery(ByVal sql As String, ByVal tableName As String, ByVal i As Integer) As DataTable
        Dim dsResult As New DataSet
        Using adapter As New NpgsqlDataAdapter(ToFunctionCall(sql), clsStaticParameter.ConnectionString)
            adapter.Fill(dsResult, tableName)
        End Using
        Return dsResult.Tables(i)
    End Function

End Class
