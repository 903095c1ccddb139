' Stand-in for the framework's R_BackEnd (R_Db is in R_Db.vb): only the members that this module
' calls, and the public methods through which a host runs a business object.
Imports System.Data.Common
Imports R_Common

Namespace R_BackEnd

    Public MustInherit Class R_BusinessObject(Of T As R_DTOBase)
        Protected MustOverride Function R_Display(poEntity As T) As T
        Protected MustOverride Sub R_Saving(poNewEntity As T, poCRUDMode As eCRUDMode)
        Protected MustOverride Sub R_Deleting(poEntity As T)

        Public Function R_GetRecord(poEntity As T) As T
            Return R_Display(poEntity)
        End Function

        ''' <summary>Saves the entity in the given mode, then reads it back as stored.</summary>
        Public Function R_SaveRecord(poNewEntity As T, poCRUDMode As eCRUDMode) As T
            R_Saving(poNewEntity, poCRUDMode)
            Return R_Display(poNewEntity)
        End Function

        Public Sub R_DeleteRecord(poEntity As T)
            R_Deleting(poEntity)
        End Sub
    End Class

    Public Interface R_IAttachFile
        Sub R_AttachFile(poAttachFile As R_AttachFilePar)
    End Interface

    Public Class R_AttachFileKey
        Public Property COMPANY_ID As String
        Public Property USER_ID As String
        Public Property KEY_GUID As String
    End Class

    Public Class R_AttachFileInfo
        Public Property FileExtension As String
    End Class

    Public Class R_AttachFilePar
        Public Property Key As New R_AttachFileKey
        Public Property File As New R_AttachFileInfo
        Public Property UserParameters As New List(Of KeyValuePair(Of String, Object))
    End Class

    ''' <summary>
    ''' Stored procedures leave their errors in the temporary table R_SP_ERROR of the connection.
    ''' </summary>
    Public Class R_ExternalException
        Private Const CREATE_ERROR_TABLE As String = "CREATE TEMP TABLE IF NOT EXISTS R_SP_ERROR (CERROR_CODE VARCHAR, CERROR_DESC VARCHAR)"

        Public Shared Sub R_SP_Init_Exception(poConn As DbConnection)
            Dim loDb As New R_Db()
            loDb.SqlExecNonQuery(CREATE_ERROR_TABLE, poConn, False, 0)
            loDb.SqlExecNonQuery("DELETE FROM R_SP_ERROR", poConn, False, 0)
        End Sub

        ''' <summary>Reads the errors left on the connection; empty when none were left.</summary>
        Public Shared Function R_SP_Get_Exception(poConn As DbConnection) As R_Exception
            Dim loEx As New R_Exception
            Call New R_Db().SqlExecNonQuery(CREATE_ERROR_TABLE, poConn, False, 0)
            Using loCommand = poConn.CreateCommand()
                loCommand.CommandText = "SELECT CERROR_CODE, CERROR_DESC FROM R_SP_ERROR"
                Using loReader = loCommand.ExecuteReader()
                    While loReader.Read()
                        loEx.Add(New R_Error(loReader.GetString(0), loReader.GetString(1)))
                    End While
                End Using
            End Using
            Return loEx
        End Function
    End Class

End Namespace
