' Maintains tenant master records per property in SQL Server through R_Db. The framework base
' class drives display, save and delete through the overridden R_Display, R_Saving and R_Deleting,
' while the public list functions feed combos and grids. R_AttachFile stores an uploaded document
' for a tenant. Each data method opens its own connection and builds SQL text with every text
' value passed through EscapeSql. It collects failures in an R_Exception and throws them only
' after the Finally block has closed and disposed the connection. Add, edit and delete all end in
' the stored procedure RSP_BP_MAINTAIN_TENANT, chosen by a mode string.
Imports R_Common
Imports R_BackEnd
Imports System.Transactions
Imports BPM00200Common
Imports BPM00200BackResources

''' <summary>
''' Typed to BPM00200DTO by the base class, and exposes upload handling through R_IAttachFile; it
''' keeps no fields, so calls share no state.
''' </summary>
Public Class BPM00200CLS
    Inherits R_BusinessObject(Of BPM00200DTO)
    Implements R_IAttachFile

#Region " Validate "

    ''' <summary>
    ''' Blocks deletion while the tenant still appears in BPT_TRANSACTION_HD with a status of '08'
    ''' or lower; otherwise it runs the maintenance procedure in 'DELETE' mode.
    ''' </summary>
    Protected Overrides Sub R_Deleting(ByVal poEntity As BPM00200DTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim liResult As Integer

        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")

            With poEntity

                ' The status test compares text, not numbers. For example, '05' <= '08' blocks the
                ' delete, while '10' sorts after '08' and does not.
                lcQuery = String.Format(" SELECT TOP 1 1 " & _
                                            " FROM BPT_TRANSACTION_HD (NOLOCK) " & _
                                            "  WHERE CPROPERTY_ID = '{0}' AND CTENANT_ID = '{1}' " & _
                                            " AND CTRANSACTION_STATUS <= '08'", EscapeSql(.CPROPERTY_ID), EscapeSql(.CTENANT_ID))

                ' TOP 1 1 yields the single value 1 when any row matches, and FirstOrDefault gives
                ' 0 on no rows, so 1 means the tenant is in use.
                liResult = loDb.SqlExecObjectQuery(Of Integer)(lcQuery, loConn, False).FirstOrDefault
                If (liResult = 1) Then
                    'Error Property dipakai di transasksi, tidak bisa didelete
                    loEx.Add(R_Utility.R_GetError(GetType(Resources_Dummy_Class), "PSDEL", Nothing, ""))
                Else

                    ' Passes the full set of tenant columns by position, with the mode last.
                    ' Unlike the add and edit calls, it sends no property list and no discount
                    ' arguments.
                    lcQuery = "EXEC RSP_BP_MAINTAIN_TENANT '" + EscapeSql(.CPROPERTY_ID) + "', " +
                                                          " '" + EscapeSql(.CTENANT_ID) + "', " +
                                                          " '" + EscapeSql(.CTENANT_NAME) + "', " +
                                                          " '" + EscapeSql(.CID_NO) + "', " +
                                                          " '" + EscapeSql(.CNPWP_NO) + "', " +
                                                          " '" + EscapeSql(.CTENANT_ADDRESS) + "', " +
                                                          " '" + EscapeSql(.CPHONE_NO1) + "', " +
                                                          " '" + EscapeSql(.CPHONE_NO2) + "', " +
                                                          " '" + EscapeSql(.CEMAIL_ADDRESS) + "', " +
                                                          " '" + EscapeSql(.CUSER_ID) + "', " +
                                                          "'DELETE' "

                    loDb.SqlExecNonQuery(lcQuery, loConn, True, 0)
                End If

            End With


        Catch ex As Exception
            ' Errors are collected instead of rethrown so the Finally block can close the
            ' connection before anything propagates.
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

        ' Raises both caught exceptions and the PSDEL business error added above.
        loEx.ThrowExceptionIfErrors()
    End Sub

#End Region

#Region "Display"


    ''' <summary>
    ''' Loads one tenant by property and tenant ID together with its property name. ISNULL turns a
    ''' missing discount flag into 0 and missing notes into an empty string.
    ''' </summary>
    Protected Overrides Function R_Display(ByVal poEntity As BPM00200DTO) As BPM00200DTO

        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As New BPM00200DTO
        Dim loConn As Common.DbConnection

        Try

            loConn = loDb.GetConnection("")
            ' The inner join means a tenant whose property row is absent returns no row at all.
            lcQuery = "SELECT A.CPROPERTY_ID, B.CPROPERTY_NAME, " &
                            "A.CTENANT_ID, A.CTENANT_NAME, A.CID_NO, A.CNPWP_NO, " &
                            "A.CTENANT_ADDRESS, A.CPHONE_NO1, A.CPHONE_NO2, A.CEMAIL_ADDRESS " &
                            ",ISNULL(A.LDISCOUNT,0) as LDISCOUNT, ISNULL(A.CDISCOUNT_NOTES,'') as CDISCOUNT_NOTES " &
                            "FROM BPM_TENANT A (NOLOCK) " &
                            "INNER JOIN BPM_PROPERTY B (NOLOCK) ON A.CPROPERTY_ID = B.CPROPERTY_ID" &
                            " WHERE A.CPROPERTY_ID = '" + EscapeSql(poEntity.CPROPERTY_ID) + "' AND A.CTENANT_ID = '" + EscapeSql(poEntity.CTENANT_ID) + "' "

            ' When no row matches, FirstOrDefault replaces the pre-built DTO with Nothing, and
            ' that is what gets returned.
            loResult = loDb.SqlExecObjectQuery(Of BPM00200DTO)(lcQuery, loConn, False).FirstOrDefault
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

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function


#End Region

#Region "Save"
    ''' <summary>
    ''' Handles add and edit by building one SQL batch. The batch declares a table variable of type
    ''' RDT_TENANT_PROPERTY_LIST, fills it from OTENANT_PROPERTY_LIST, then executes the maintenance
    ''' procedure with that table and mode 'ADD' or 'EDIT'. Any other mode executes nothing.
    ''' </summary>
    Protected Overrides Sub R_Saving(ByVal poNewEntity As BPM00200DTO, ByVal poCRUDMode As R_Common.eCRUDMode)

        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim liResult As Integer
        Dim liSequence As Integer
        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")

            lcQuery = String.Format(" SELECT TOP 1 1 " & _
                                        " FROM BPM_TENANT (NOLOCK) " & _
                                        "  WHERE CPROPERTY_ID = '{0}' AND CTENANT_ID = '{1}' ", EscapeSql(poNewEntity.CPROPERTY_ID), EscapeSql(poNewEntity.CTENANT_ID))


            ' The existence check runs before the mode is known but is only acted on in add mode;
            ' edit mode ignores it.
            liResult = loDb.SqlExecObjectQuery(Of Integer)(lcQuery, loConn, False).FirstOrDefault

            With poNewEntity
                If poCRUDMode = eCRUDMode.AddMode Then
                    ' Sequence numbers start at 1 and are written into each table-variable row in
                    ' list order.
                    liSequence = 1
                    If (liResult = 1) Then
                        ' A duplicate property/tenant key rejects the add with PSADD, and no SQL
                        ' is executed.
                        loEx.Add(R_Utility.R_GetError(GetType(Resources_Dummy_Class), "PSADD", Nothing, ""))
                    Else

                        If .OTENANT_PROPERTY_LIST.Count > 0 Then

                            lcQuery = " DECLARE @CTENANT_PROPERTY_LIST AS RDT_TENANT_PROPERTY_LIST " & _
                                             " INSERT INTO @CTENANT_PROPERTY_LIST " & _
                                             " VALUES "

                            ' A Nothing entry ends the loop, so later entries are dropped and the
                            ' sequence numbers stay unbroken. For three items, rows 1, 2 and 3 are
                            ' appended, each ending in a comma.
                            For Each loData In .OTENANT_PROPERTY_LIST
                                If loData IsNot Nothing Then
                                    ' Row column order is property, tenant, sequence, building,
                                    ' floor, unit, unit type, agreement number, agreement status.
                                    ' The sequence is spliced in as a bare integer, and the
                                    ' descriptive text uses N'' literals.
                                    lcQuery = lcQuery + String.Format(" ('{0}','{1}'," & liSequence & ",N'{2}',N'{3}',N'{4}',N'{5}',N'{6}',N'{7}'),", EscapeSql(loData.CPROPERTY_ID), EscapeSql(loData.CTENANT_ID), EscapeSql(loData.CBUILDING_NAME), EscapeSql(loData.CFLOOR_NAME), EscapeSql(loData.CUNIT_ID), EscapeSql(loData.CUNIT_TYPE_NAME), EscapeSql(loData.CAGGREEMENT_NO), EscapeSql(loData.CAGGREEMENT_STATUS))
                                Else
                                    Exit For
                                End If
                                liSequence = liSequence + 1
                            Next

                            ' Drops the trailing comma after the last row, and the semicolon ends
                            ' the INSERT before the EXEC is appended.
                            lcQuery = Left(lcQuery, lcQuery.Length - 1)
                            lcQuery = lcQuery + ";"
                        Else
                            ' With an empty list, only the declaration is emitted, so the
                            ' procedure receives an empty table variable.
                            lcQuery = " DECLARE @CTENANT_PROPERTY_LIST AS RDT_TENANT_PROPERTY_LIST "
                        End If

                        ' Argument order is the ten tenant fields, the mode, the table variable,
                        ' the discount flag and the discount notes. The discount flag is formatted
                        ' as is, without EscapeSql.
                        lcQuery = lcQuery + String.Format("EXEC RSP_BP_MAINTAIN_TENANT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}', '{9}', 'ADD', @CTENANT_PROPERTY_LIST, '{10}', '{11}'", EscapeSql(.CPROPERTY_ID), EscapeSql(.CTENANT_ID), EscapeSql(.CTENANT_NAME), EscapeSql(.CID_NO), EscapeSql(.CNPWP_NO), EscapeSql(.CTENANT_ADDRESS), EscapeSql(.CPHONE_NO1), EscapeSql(.CPHONE_NO2), EscapeSql(.CEMAIL_ADDRESS), EscapeSql(.CUSER_ID), .LDISCOUNT, EscapeSql(.CDISCOUNT_NOTES))

                        ' The declaration, insert and EXEC run as one batch, which keeps the table
                        ' variable in scope for the procedure call.
                        loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

                    End If
                ElseIf poCRUDMode = eCRUDMode.EditMode Then
                    ' Edit mode builds the same batch as add mode, differing only in the 'EDIT'
                    ' mode string and in skipping the duplicate check.
                    liSequence = 1

                    If .OTENANT_PROPERTY_LIST.Count > 0 Then

                        lcQuery = " DECLARE @CTENANT_PROPERTY_LIST AS RDT_TENANT_PROPERTY_LIST " & _
                                         " INSERT INTO @CTENANT_PROPERTY_LIST " & _
                                         " VALUES "

                        For Each loData In .OTENANT_PROPERTY_LIST
                            If loData IsNot Nothing Then
                                lcQuery = lcQuery + String.Format(" ('{0}','{1}'," & liSequence & ",N'{2}',N'{3}',N'{4}',N'{5}',N'{6}',N'{7}'),", EscapeSql(loData.CPROPERTY_ID), EscapeSql(loData.CTENANT_ID), EscapeSql(loData.CBUILDING_NAME), EscapeSql(loData.CFLOOR_NAME), EscapeSql(loData.CUNIT_ID), EscapeSql(loData.CUNIT_TYPE_NAME), EscapeSql(loData.CAGGREEMENT_NO), EscapeSql(loData.CAGGREEMENT_STATUS))
                            Else
                                Exit For
                            End If
                            liSequence = liSequence + 1
                        Next

                        lcQuery = Left(lcQuery, lcQuery.Length - 1)
                        lcQuery = lcQuery + ";"
                    Else
                        lcQuery = " DECLARE @CTENANT_PROPERTY_LIST AS RDT_TENANT_PROPERTY_LIST "
                    End If

                    lcQuery = lcQuery + String.Format("EXEC RSP_BP_MAINTAIN_TENANT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}', '{9}', 'EDIT', @CTENANT_PROPERTY_LIST, '{10}', '{11}'", EscapeSql(.CPROPERTY_ID), EscapeSql(.CTENANT_ID), EscapeSql(.CTENANT_NAME), EscapeSql(.CID_NO), EscapeSql(.CNPWP_NO), EscapeSql(.CTENANT_ADDRESS), EscapeSql(.CPHONE_NO1), EscapeSql(.CPHONE_NO2), EscapeSql(.CEMAIL_ADDRESS), EscapeSql(.CUSER_ID), .LDISCOUNT, EscapeSql(.CDISCOUNT_NOTES))

                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

                End If
            End With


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

        ' Throws only when something was collected, whether a PSADD error or a caught exception.
        If loEx.Haserror Then
            loEx.ThrowExceptionIfErrors()
        End If
    End Sub
#End Region

#Region "Combo Get Property"

    ''' <summary>
    ''' Lists properties for a combo from RFT_GET_PROPERTY_LIST, filtered by company and user with
    ''' fixed trailing arguments 0, 1, 0. Columns are aliased to CCODE and CNAME to fit the stream
    ''' DTO.
    ''' </summary>
    Public Function GetCmbProperty(ByVal poParam As BPM00200DTO) As List(Of BPM00200StreamDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As New List(Of BPM00200StreamDTO)
        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")
            ' Only the company and user values come from the caller; the numeric arguments never
            ' vary.
            lcQuery = String.Format("SELECT CPROPERTY_ID as CCODE, CPROPERTY_NAME as CNAME FROM RFT_GET_PROPERTY_LIST ('{0}', '{1}', 0,1,0)", EscapeSql(poParam.CCOMPANY_ID), EscapeSql(poParam.CUSER_ID))


            loResult = loDb.SqlExecObjectQuery(Of BPM00200StreamDTO)(lcQuery, loConn, False)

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

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

#End Region

#Region "Get Tenant List"

    ''' <summary>
    ''' Returns every tenant of one property, ordered by tenant ID, with the summary columns a grid
    ''' needs.
    ''' </summary>
    Public Function GetTenantList(ByVal pcPropertyId As String) As List(Of BPM00200StreamDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As New List(Of BPM00200StreamDTO)
        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")
            ' When the property has no tenants, the query yields an empty list rather than
            ' Nothing.
            lcQuery = "SELECT A.CTENANT_ID, A.CTENANT_NAME, A.CTENANT_ADDRESS, A.CPHONE_NO1, A.CEMAIL_ADDRESS " & _
                                    "FROM BPM_TENANT A (NOLOCK) " & _
                                    "WHERE A.CPROPERTY_ID = '" & EscapeSql(pcPropertyId) & "' " & _
                                    "ORDER BY A.CTENANT_ID ASC "


            loResult = loDb.SqlExecObjectQuery(Of BPM00200StreamDTO)(lcQuery, loConn, False)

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

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

#End Region

#Region "Get Tenant Property List"

    ''' <summary>
    ''' Reads the stored unit rows for one tenant from BPM_TENANT_PROPERTY, including the sequence
    ''' number assigned on save.
    ''' </summary>
    Public Function GetTenantPropertyList(ByVal pcPropertyId As String, ByVal pcTenantId As String) As List(Of BPM00200StreamDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As New List(Of BPM00200StreamDTO)
        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")

            lcQuery = "SELECT CPROPERTY_ID, CTENANT_ID, CSEQ_NO, CBUILDING_NAME, CFLOOR_NAME, CUNIT_ID," &
                       "CUNIT_TYPE_NAME, CAGGREEMENT_NO, CSTRATA_STATUS, CLEASE_STATUS " &
                       "FROM BPM_TENANT_PROPERTY (NOLOCK) WHERE CPROPERTY_ID = '" & EscapeSql(pcPropertyId) & "' AND CTENANT_ID = '" & EscapeSql(pcTenantId) & "' "

            loResult = loDb.SqlExecObjectQuery(Of BPM00200StreamDTO)(lcQuery, loConn, False)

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

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

#End Region

#Region "Get Tenant Doc List"

    ''' <summary>
    ''' Lists a tenant's attached documents. OFILE_NAME is the column R_AttachFile fills with the
    ''' uploaded file's bytes.
    ''' </summary>
    Public Function GetTenantDocList(ByVal pcPropertyId As String, ByVal pcTenantId As String) As List(Of BPM00200StreamDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As New List(Of BPM00200StreamDTO)
        Dim loConn As Common.DbConnection

        Try
            loConn = loDb.GetConnection("")
            lcQuery = "SELECT CPROPERTY_ID, CTENANT_ID, CDOCUMENT_TYPE, OFILE_NAME " &
                      "FROM BPM_TENANT_DOCUMENT (NOLOCK) WHERE CPROPERTY_ID = '" & EscapeSql(pcPropertyId) & "' AND CTENANT_ID = '" & EscapeSql(pcTenantId) & "' "

            loResult = loDb.SqlExecObjectQuery(Of BPM00200StreamDTO)(lcQuery, loConn, False)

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

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

#End Region

#Region "Upload"
    ''' <summary>
    ''' Stores one document per property, tenant and document type. A duplicate type is rejected
    ''' with PSADDDOC; otherwise the bytes are inserted inside a transaction scope. The upload
    ''' status record is written only when the Try body runs to its end.
    ''' </summary>
    Public Sub R_AttachFile(poAttachFile As R_AttachFilePar) Implements R_IAttachFile.R_AttachFile
        Dim lcQuery As String
        Dim loException As New R_Exception
        Dim loDb As R_Db
        Dim loConn As Common.DbConnection
        Dim loCommand As Common.DbCommand

        ' The connection and command are created outside the Try, so a failure here propagates at
        ' once, with no status record and no cleanup from the Finally block.
        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCommand = loDb.GetCommand("", 0)

        Dim loParam As Common.DbParameter

        Dim liResult As Integer

        Try
            ' With no user parameters, nothing is inserted, yet the status is still written as
            ' "Save Complete".
            If poAttachFile.UserParameters.Count > 0 Then
                ' Keys are matched ignoring case, so "cproperty_id" finds the CPROPERTY_ID entry.
                Dim lcCPROPERTY_ID As Object = poAttachFile.UserParameters.Where(Function(x) x.Key.Equals("CPROPERTY_ID", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Value
                Dim lcCTENANT_ID As Object = poAttachFile.UserParameters.Where(Function(x) x.Key.Equals("CTENANT_ID", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Value
                Dim lcCDOCUMENT_TYPE As Object = poAttachFile.UserParameters.Where(Function(x) x.Key.Equals("CDOCUMENT_TYPE", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Value
                Dim loFile As Object = poAttachFile.UserParameters.Where(Function(x) x.Key.Equals("AttachFile", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Value
                Dim lcFileName As Object = poAttachFile.UserParameters.Where(Function(x) x.Key.Equals("AttachFileName", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault.Value
                Dim lcExt As String = poAttachFile.File.FileExtension

                Dim transScope As TransactionScope

                ' Prepares procedure-level error capture on this connection; the errors are read
                ' back after the work.
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' Required joins an ambient transaction if one exists. The insert commits only
                ' after Complete; leaving the Using without it rolls the insert back.
                transScope = New TransactionScope(TransactionScopeOption.Required)
                Using transScope
                    lcQuery = String.Format(" SELECT TOP 1 1 " & _
                                        " FROM BPM_TENANT_DOCUMENT (NOLOCK) " & _
                                        "  WHERE CPROPERTY_ID = '{0}' AND CTENANT_ID = '{1}' AND CDOCUMENT_TYPE = '{2}'", EscapeSql(lcCPROPERTY_ID), EscapeSql(lcCTENANT_ID), EscapeSql(lcCDOCUMENT_TYPE))

                    liResult = loDb.SqlExecObjectQuery(Of Integer)(lcQuery, loConn, False).FirstOrDefault

                    If (liResult = 1) Then
                        loException.Add(R_Utility.R_GetError(GetType(Resources_Dummy_Class), "PSADDDOC", Nothing, ""))
                        ' Exit Try jumps to Finally, skipping the status write. The scope is
                        ' disposed without Complete, so nothing is committed.
                        Exit Try
                    Else
                        ' The insert date comes from RFN_GET_DB_TODAY for the company, and the
                        ' same user and date fill both the create and the update columns.
                        lcQuery = "DECLARE @DATENOW DATETIME =dbo.RFN_GET_DB_TODAY ('" + _
                                        EscapeSql(poAttachFile.Key.COMPANY_ID) + _
                                        "') INSERT INTO BPM_TENANT_DOCUMENT (CPROPERTY_ID,CTENANT_ID,CDOCUMENT_TYPE,OFILE_NAME, " & _
                                        "CCREATE_BY,DCREATE_DATE, " & _
                                        "CUPDATE_BY, DUPDATE_DATE) " & _
                                        " VALUES ('{0}','{1}','{2}',@oPhoto," & _
                                        "         '{3}',@DATENOW,'{3}',@DATENOW)"

                        ' {3} appears twice in the template, so one user value fills both
                        ' CCREATE_BY and CUPDATE_BY.
                        lcQuery = String.Format(lcQuery, EscapeSql(lcCPROPERTY_ID), EscapeSql(lcCTENANT_ID), EscapeSql(lcCDOCUMENT_TYPE), EscapeSql(poAttachFile.Key.USER_ID))

                        loCommand.CommandText = lcQuery


                        ' The file content is bound as a binary parameter rather than spliced into
                        ' the text, and it lands in OFILE_NAME.
                        loParam = loDb.GetParameter("")
                        With loParam
                            .ParameterName = "@oPhoto"
                            .DbType = DbType.Binary
                            .Value = loFile
                        End With
                        loCommand.Parameters.Add(loParam)

                        ' Runs the prepared command on the same connection used for the duplicate
                        ' check.
                        loDb.SqlExecNonQuery(loConn, loCommand, False)

                        transScope.Complete()
                    End If
                End Using

            End If

            ' Adds any errors the stored procedures recorded since the initialisation call above.
            loException.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            lcQuery = "exec RSP_WriteUploadProcessStatus '{0}', '{1}', '{2}', '{3}', '{4}', '{5}'"

            ' Writes the status for this upload's trimmed GUID, with fixed values 1, "Save
            ' Complete" and 1.
            lcQuery = String.Format(lcQuery, EscapeSql(poAttachFile.Key.COMPANY_ID), EscapeSql(poAttachFile.Key.USER_ID), EscapeSql(poAttachFile.Key.KEY_GUID.Trim), 1, "Save Complete", 1)
            loDb.SqlExecNonQuery(lcQuery, loConn, True, 0)

        Catch ex As Exception
            loException.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws PSADDDOC, procedure errors or caught exceptions only after the connection has
        ' been released.
        loException.ThrowExceptionIfErrors()
    End Sub
#End Region

    ''' <summary>
    ''' Converts any value to text and doubles single quotes so it can sit inside a quoted SQL
    ''' literal; for example, it's becomes it''s. Convert.ToString turns Nothing into an empty
    ''' string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal poValue As Object) As String
        Return Convert.ToString(poValue).Replace("'", "''")
    End Function
End Class
