' Defines the record for one tenant-property row, and the business object that deletes, reads and
' saves such rows in BPM_TENANT_PROPERTY. Each operation opens its own connection and builds SQL
' text with values passed through EscapeSql. Each operation finds its row by property, tenant and
' sequence number. Errors are collected in an R_Exception, and the connection is closed and
' disposed in Finally. Only then is the collected error thrown.
Imports System.Data.Common
Imports R_Common
Imports R_BackEnd


''' <summary>
''' One row of BPM_TENANT_PROPERTY. CPROPERTY_ID, CTENANT_ID and CSEQ_NO form the key that every
''' method here filters on, and CUSER_ID is written as creator and updater on save.
''' </summary>
<Serializable()>
Public Class BPM00201DTO
    Inherits R_DTOBase
    Public Property CLANG_ID As String
    Public Property CUSER_ID As String
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CSEQ_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CFLOOR_NAME As String
    Public Property CUNIT_NAME As String
    Public Property CUNIT_TYPE As String
    Public Property CAGGREEMENT_NO As String
    Public Property CAGGREEMENT_STATUS As String
End Class

Public Class BPM00201CLS
    Inherits R_BusinessObject(Of BPM00201DTO)

    ''' <summary>
    ''' Doubles each single quote so a value stays inside its quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil. Nothing stays Nothing, which String.Format and string concatenation render
    ''' as an empty literal ''.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return Nothing
        End If
        Return pcValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Removes the row matching the three key fields; if no row matches, the statement affects
    ''' nothing and no error is raised here.
    ''' </summary>
    Protected Overrides Sub R_Deleting(ByVal poEntity As BPM00201DTO)
        'delete logic
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception()
        Dim lcQuery As String
        Dim loConn As DbConnection

        Try
            loConn = loDb.GetConnection("")

            With poEntity
                lcQuery = String.Format(" DELETE FROM BPM_TENANT_PROPERTY " & _
                                        " WHERE CPROPERTY_ID = '{0}' " & _
                                        " AND CTENANT_ID = '{1}' " & _
                                        " AND CSEQ_NO = '{2}' ", EscapeSql(poEntity.CPROPERTY_ID), EscapeSql(poEntity.CTENANT_ID), EscapeSql(poEntity.CSEQ_NO))

                loDb.SqlExecNonQuery(lcQuery, loConn, True, 0)
            End With

        Catch ex As Exception
            ' Collecting rather than throwing lets Finally release the connection before the error
            ' surfaces at ThrowExceptionIfErrors.
            loEx.Add(ex)
        Finally
            ' loConn stays Nothing if GetConnection failed, so this check avoids a
            ' NullReferenceException inside Finally.
            If (loConn IsNot Nothing) Then
                If (loConn.State <> ConnectionState.Closed) Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Reads one row by its key and maps the columns onto a DTO by name. FirstOrDefault returns
    ''' Nothing when no row matches, replacing the empty DTO created up front, so callers must
    ''' handle Nothing.
    ''' </summary>
    Protected Overrides Function R_Display(ByVal poEntity As BPM00201DTO) As BPM00201DTO

        Dim loDb As New R_Db()
        Dim loEx As New R_Exception()
        Dim loRtn As BPM00201DTO = New BPM00201DTO
        Dim lcQuery As String
        Dim loConn As DbConnection

        'Open Connection
        Try
            loConn = loDb.GetConnection("")


            ' NOLOCK reads without waiting for locks held by other transactions, so the row may
            ' reflect uncommitted changes.
            lcQuery = "SELECT CPROPERTY_ID, CTENANT_ID, CSEQ_NO, CBUILDING_NAME, CFLOOR_NAME, CUNIT_NAME, CUNIT_TYPE, CAGGREEMENT_NO, CAGGREEMENT_STATUS " + _
                        "FROM BPM_TENANT_PROPERTY A (NOLOCK) " + _
                        "WHERE A.CPROPERTY_ID = '" + EscapeSql(poEntity.CPROPERTY_ID) + "' AND A.CTENANT_ID = '" + EscapeSql(poEntity.CTENANT_ID) +
                        "'  AND A.CSEQ_NO = '" + EscapeSql(poEntity.CSEQ_NO) + "' "


            loRtn = loDb.SqlExecObjectQuery(Of BPM00201DTO)(lcQuery, loConn, False).FirstOrDefault()

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If (loConn IsNot Nothing) Then
                If (loConn.State <> ConnectionState.Closed) Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        'If there is error from catch throw error
        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' Inserts in AddMode and updates in EditMode; any other mode opens and closes a connection
    ''' without running SQL.
    ''' </summary>
    Protected Overrides Sub R_Saving(ByVal poNewEntity As BPM00201DTO, ByVal poCRUDMode As R_Common.eCRUDMode)
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception()
        Dim lcQuery As String
        Dim loConn As DbConnection
        Try
            loConn = loDb.GetConnection("")

            With poNewEntity
                If poCRUDMode = R_Common.eCRUDMode.AddMode Then

                    ' Both timestamps take the one @DATENOW value, so DCREATE_DATE and
                    ' DUPDATE_DATE are equal on a new row, and CUSER_ID ({9}) fills both
                    ' CCREATE_BY and CUPDATE_BY.
                    lcQuery = " DECLARE @DATENOW DATETIME = dbo.RFN_GET_DB_TODAY (N'{0}') " & _
                               " INSERT INTO BPM_TENANT_PROPERTY " & _
                               " (CPROPERTY_ID, CTENANT_ID, CSEQ_NO, CBUILDING_NAME, CFLOOR_NAME, CUNIT_NAME, CUNIT_TYPE, CAGGREEMENT_NO, CAGGREEMENT_STATUS, CCREATE_BY, DCREATE_DATE, CUPDATE_BY, DUPDATE_DATE ) " & _
                               " VALUES "

                    ' Key columns use plain quotes while descriptive columns use N'' literals, so
                    ' non-ASCII text is stored as Unicode.
                    lcQuery += " ('{0}','{1}','{2}',N'{3}',N'{4}',N'{5}',N'{6}',N'{7}',N'{8}',N'{9}',@DATENOW,N'{9}',@DATENOW) "

                    lcQuery = String.Format(lcQuery, EscapeSql(.CPROPERTY_ID), EscapeSql(.CTENANT_ID), EscapeSql(.CSEQ_NO), EscapeSql(.CBUILDING_NAME), EscapeSql(.CFLOOR_NAME), EscapeSql(.CUNIT_NAME), EscapeSql(.CUNIT_TYPE), EscapeSql(.CAGGREEMENT_NO), EscapeSql(.CAGGREEMENT_STATUS), EscapeSql(.CUSER_ID))

                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

                End If
            End With

            If poCRUDMode = R_Common.eCRUDMode.EditMode Then
                With poNewEntity
                    ' Only the descriptive columns, updater and update date change. The three key
                    ' columns select the row and are never rewritten, so a key cannot be changed
                    ' through this path.
                    lcQuery = " DECLARE @DATENOW DATETIME = dbo.RFN_GET_DB_TODAY (N'{0}') " & _
                              " UPDATE BPM_TENANT_PROPERTY " & _
                              " SET CBUILDING_NAME = N'{3}', " & _
                              "  CFLOOR_NAME = N'{4}', " & _
                              " CUNIT_NAME = N'{5}', " & _
                              " CUNIT_TYPE = N'{6}', " & _
                              " CAGGREEMENT_NO = N'{7}', " & _
                              " CAGGREEMENT_STATUS = N'{8}', " & _
                              " CUPDATE_BY = N'{9}', " & _
                              " DUPDATE_DATE = @DATENOW  " & _
                              " WHERE CPROPERTY_ID = '{0}' AND CTENANT_ID = '{1}' AND CSEQ_NO = '{2}' "

                    lcQuery = String.Format(lcQuery, EscapeSql(.CPROPERTY_ID), EscapeSql(.CTENANT_ID), EscapeSql(.CSEQ_NO), EscapeSql(.CBUILDING_NAME), EscapeSql(.CFLOOR_NAME), EscapeSql(.CUNIT_NAME), EscapeSql(.CUNIT_TYPE), EscapeSql(.CAGGREEMENT_NO), EscapeSql(.CAGGREEMENT_STATUS), EscapeSql(.CUSER_ID))

                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                End With
            End If
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        If loEx.Haserror Then
            loEx.ThrowExceptionIfErrors()
        End If
    End Sub
End Class
