Imports Npgsql
Imports R_BackEnd
Imports R_Common
Imports Xunit

''' <summary>Rows of other programs' tables, and checks against the stand-in database.</summary>
Friend Module TestDb
    Function NewId() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Runs the query with $1, $2, ... bound to the values; returns the first value.</summary>
    Function Sql(pcQuery As String, ParamArray poValues As Object()) As Object
        Using loConn = CType(New R_Db().GetConnection(""), NpgsqlConnection), loCommand As New NpgsqlCommand(pcQuery, loConn)
            For Each loValue In poValues
                loCommand.Parameters.Add(New NpgsqlParameter With {.Value = loValue})
            Next
            Return loCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Adds a BPM_PROPERTY row named "Property id" and returns its id.</summary>
    Function NewProperty(pcCompanyId As String) As String
        Dim lcId = NewId()
        Sql("INSERT INTO BPM_PROPERTY VALUES ($1, $2, $3)", pcCompanyId, lcId, "Property " & lcId)
        Return lcId
    End Function

    Sub AssertRefused(pcKey As String, poAction As Action)
        Dim loError = Assert.Throws(Of R_Exception)(poAction).ErrorList.Single()
        Assert.Equal(pcKey, loError.ErrNo)
        Assert.False(String.IsNullOrEmpty(loError.ErrDescp))
    End Sub
End Module
