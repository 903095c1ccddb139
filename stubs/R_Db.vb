' Stand-in for the framework's R_Db: SQL Server can't be had here, so it hands on to PostgreSQL
' through Npgsql and rewrites the few SQL Server forms that this module's statements use.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace R_BackEnd

    Public Class R_Db
        ''' <summary>The connection string, from this setting, else this machine's local server.</summary>
        Public Const CONNECTION_SETTING As String = "BPM00200_CONNECTION"
        Private Const LITERAL As String = "('(?:[^']|'')*')"

        Public Function GetConnection(pcConnectionName As String) As DbConnection
            Dim loConn As New NpgsqlConnection(If(Environment.GetEnvironmentVariable(CONNECTION_SETTING),
                "Host=localhost;Username=postgres;Password=postgres;Database=bpm00200"))
            loConn.Open()
            Return loConn
        End Function

        Public Function GetCommand(pcCommandText As String, piTimeout As Integer) As DbCommand
            Return New NpgsqlCommand(pcCommandText) With {.CommandTimeout = piTimeout}
        End Function

        Public Function GetParameter(pcName As String) As DbParameter
            Return New NpgsqlParameter With {.ParameterName = pcName}
        End Function

        ''' <summary>
        ''' Fills one T a row from the columns named as its properties, case aside; a plain type
        ''' such as Integer takes the first column.
        ''' </summary>
        Public Function SqlExecObjectQuery(Of T)(pcQuery As String, poConn As DbConnection, plClose As Boolean) As List(Of T)
            Dim loResult As New List(Of T)
            Using loCommand = GetCommand(ToPostgres(pcQuery), 0)
                loCommand.Connection = poConn
                Using loReader = loCommand.ExecuteReader()
                    While loReader.Read()
                        If Type.GetTypeCode(GetType(T)) <> TypeCode.Object Then
                            loResult.Add(CType(Convert.ChangeType(loReader.GetValue(0), GetType(T)), T))
                            Continue While
                        End If
                        Dim loRow As T = Activator.CreateInstance(Of T)()
                        For liColumn = 0 To loReader.FieldCount - 1
                            Dim loProperty = GetType(T).GetProperty(loReader.GetName(liColumn), Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                            If loProperty IsNot Nothing AndAlso Not loReader.IsDBNull(liColumn) Then
                                loProperty.SetValue(loRow, Convert.ChangeType(loReader.GetValue(liColumn), loProperty.PropertyType))
                            End If
                        Next
                        loResult.Add(loRow)
                    End While
                End Using
            End Using
            If plClose Then poConn.Close()
            Return loResult
        End Function

        Public Function SqlExecNonQuery(pcQuery As String, poConn As DbConnection, plClose As Boolean, piTimeout As Integer) As Integer
            Using loCommand = GetCommand(pcQuery, piTimeout)
                Return SqlExecNonQuery(poConn, loCommand, plClose)
            End Using
        End Function

        Public Function SqlExecNonQuery(poConn As DbConnection, poCommand As DbCommand, plClose As Boolean) As Integer
            poCommand.Connection = poConn
            poCommand.CommandText = ToPostgres(poCommand.CommandText)
            Dim liRows = poCommand.ExecuteNonQuery()
            If plClose Then poConn.Close()
            Return liRows
        End Function

        ''' <summary>
        ''' Rewrites the SQL Server forms in use, leaving string literals as they are: (NOLOCK), TOP n
        ''' and the N of N'..' dropped; DECLARE @v TYPE = f(...) dropped and f(...) put in place of
        ''' @v; DECLARE @L AS T with its INSERT INTO @L VALUES rows; dropped and ARRAY[rows]::T[] put
        ''' in place of @L; EXEC name args to CALL name(args).
        ''' </summary>
        Public Shared Function ToPostgres(pcQuery As String) As String
            Dim lcQuery = ReplaceOutsideLiterals(pcQuery, "\(NOLOCK\)|\bTOP\s+\d+\b|\bN(?=')", "")
            Dim loMatch = Regex.Match(lcQuery, "^\s*DECLARE\s+@(\w+)\s+\w+\s*=\s*([\w.]+\s*\((?:[^()']|" & LITERAL & ")*\))", RegexOptions.IgnoreCase)
            If loMatch.Success Then
                lcQuery = ReplaceOutsideLiterals(lcQuery.Substring(loMatch.Length), "@" & loMatch.Groups(1).Value & "\b", loMatch.Groups(2).Value)
            End If
            loMatch = Regex.Match(lcQuery, "^\s*DECLARE\s+@(\w+)\s+AS\s+(\w+)(?:\s*INSERT\s+INTO\s+@\1\s+VALUES\s*((?:[^;']|" & LITERAL & ")*);)?", RegexOptions.IgnoreCase)
            If loMatch.Success Then
                lcQuery = ReplaceOutsideLiterals(lcQuery.Substring(loMatch.Length), "@" & loMatch.Groups(1).Value & "\b",
                    "ARRAY[" & loMatch.Groups(3).Value & "]::" & loMatch.Groups(2).Value & "[]")
            End If
            Return Regex.Replace(lcQuery, "^\s*EXEC\s+([\w.]+)\s*(.*?)\s*$", "CALL $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Private Shared Function ReplaceOutsideLiterals(pcQuery As String, pcPattern As String, pcReplacement As String) As String
            Return Regex.Replace(pcQuery, LITERAL & "|" & pcPattern,
                Function(m) If(m.Groups(1).Success, m.Value, pcReplacement), RegexOptions.IgnoreCase)
        End Function
    End Class

End Namespace
