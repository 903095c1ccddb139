Imports BPM00200Back
Imports BPM00200Common
Imports R_BackEnd
Imports R_Common
Imports Xunit

''' <summary>
''' xUnit creates a new instance for each test, so every test gets its own BPM00200CLS and a new
''' BPM_PROPERTY row. This keeps the rows of different tests apart.
''' </summary>
Public Class BPM00200Tests
    Private ReadOnly moCls As New BPM00200CLS
    Private ReadOnly mcPropertyId As String = NewProperty("C1")

    ''' <summary>
    ''' Units are added in argument order, and the tests expect CSEQ_NO to number them 1, 2, ... in
    ''' that same order.
    ''' </summary>
    Private Function Tenant(pcTenantId As String, ParamArray pcUnitIds As String()) As BPM00200DTO
        Dim loTenant As New BPM00200DTO With {.CPROPERTY_ID = mcPropertyId, .CTENANT_ID = pcTenantId, .CTENANT_NAME = "Tenant " & pcTenantId, .CUSER_ID = "U1"}
        For Each lcUnitId In pcUnitIds
            loTenant.OTENANT_PROPERTY_LIST.Add(New BPM00200StreamDTO With {.CPROPERTY_ID = mcPropertyId, .CTENANT_ID = pcTenantId, .CUNIT_ID = lcUnitId})
        Next
        Return loTenant
    End Function

    ''' <summary>
    ''' Each unit row becomes "seq:unit", for example "1:U-101; TOP 1".
    ''' </summary>
    Private Function Units(pcTenantId As String) As IEnumerable(Of String)
        Return moCls.GetTenantPropertyList(mcPropertyId, pcTenantId).Select(Function(x) x.CSEQ_NO & ":" & x.CUNIT_ID)
    End Function

    Private Function Upload(pcDocumentType As String, poFile As Byte(), pcKeyGuid As String) As R_AttachFilePar
        Dim loPar As New R_AttachFilePar
        loPar.Key.COMPANY_ID = "C1"
        loPar.Key.USER_ID = "U1"
        loPar.Key.KEY_GUID = pcKeyGuid
        loPar.File.FileExtension = ".pdf"
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("CPROPERTY_ID", mcPropertyId))
        ' The tenant key is given in lower case, so these tests pass only if the upload reads it
        ' without regard to case.
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("ctenant_id", "T1"))
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("CDOCUMENT_TYPE", pcDocumentType))
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("AttachFile", poFile))
        Return loPar
    End Function

    <Fact>
    Sub AddSavesTenantWithUnitsAndRefusesTheSamePairAgain()
        ' The unit id and the name contain a quote and the SQL Server forms that R_Db.ToPostgres
        ' rewrites outside string literals. The asserts require both to come back unchanged.
        Dim loTenant = Tenant("T1", "U-101; TOP 1", "U-102")
        loTenant.CTENANT_NAME = "O'Brien (NOLOCK)"
        loTenant.LDISCOUNT = True

        Dim loSaved = moCls.R_SaveRecord(loTenant, eCRUDMode.AddMode)

        Assert.Equal("O'Brien (NOLOCK)", loSaved.CTENANT_NAME)
        ' The property name comes from the row NewProperty wrote, "Property " followed by the id.
        Assert.Equal("Property " & mcPropertyId, loSaved.CPROPERTY_NAME)
        Assert.True(loSaved.LDISCOUNT)
        Assert.Equal({"1:U-101; TOP 1", "2:U-102"}, Units("T1"))
        ' Adding the same property and tenant pair again is refused with the single error key
        ' PSADD. The first tenant's units must be left as they were.
        AssertRefused("PSADD", Sub() moCls.R_SaveRecord(Tenant("T1"), eCRUDMode.AddMode))
        Assert.Equal({"1:U-101; TOP 1", "2:U-102"}, Units("T1"))
    End Sub

    <Fact>
    Sub EditChangesTenantAndReplacesItsUnits()
        moCls.R_SaveRecord(Tenant("T1", "U-1", "U-2"), eCRUDMode.AddMode)
        Dim loTenant = Tenant("T1", "U-9")
        loTenant.CTENANT_NAME = "Renamed"

        Assert.Equal("Renamed", moCls.R_SaveRecord(loTenant, eCRUDMode.EditMode).CTENANT_NAME)
        ' An edit replaces the unit list, so the one new unit is numbered again from 1.
        Assert.Equal({"1:U-9"}, Units("T1"))
    End Sub

    <Fact>
    Sub DeleteIsRefusedWhileATransactionIsOpenAtStatus08OrLower()
        Dim loTenant = Tenant("T1", "U-1")
        moCls.R_SaveRecord(loTenant, eCRUDMode.AddMode)
        ' A document is uploaded here so the later delete has to remove documents too.
        moCls.R_AttachFile(Upload("KTP", {1}, NewId()))
        ' The values are, in column order, a new id, this property, tenant T1 and status '08'.
        ' This open transaction blocks the delete.
        Sql("INSERT INTO BPT_TRANSACTION_HD VALUES ($1, $2, 'T1', '08')", NewId(), mcPropertyId)

        AssertRefused("PSDEL", Sub() moCls.R_DeleteRecord(loTenant))
        Assert.NotNull(moCls.R_GetRecord(loTenant))

        ' At status '09' the refusal is lifted. The delete must then remove the tenant, its units
        ' and its documents.
        Sql("UPDATE BPT_TRANSACTION_HD SET CTRANSACTION_STATUS = '09' WHERE CPROPERTY_ID = $1", mcPropertyId)
        moCls.R_DeleteRecord(loTenant)
        Assert.Null(moCls.R_GetRecord(loTenant))
        Assert.Empty(Units("T1"))
        Assert.Empty(moCls.GetTenantDocList(mcPropertyId, "T1"))
    End Sub

    <Fact>
    Sub PropertyListHoldsOnlyTheCompanysProperties()
        Dim lcCompanyId = NewId()
        ' Two properties belong to a new company and one belongs to another company. The list must
        ' hold exactly the first two, ordered by code in ordinal order.
        Dim lcPropertyIds = {NewProperty(lcCompanyId), NewProperty(lcCompanyId)}
        NewProperty(NewId())

        Dim loList = moCls.GetCmbProperty(New BPM00200DTO With {.CCOMPANY_ID = lcCompanyId, .CUSER_ID = "U1"})

        Assert.Equal(lcPropertyIds.OrderBy(Function(x) x, StringComparer.Ordinal), loList.Select(Function(x) x.CCODE))
        Assert.Equal("Property " & lcPropertyIds(0), loList.Single(Function(x) x.CCODE = lcPropertyIds(0)).CNAME)
    End Sub

    <Fact>
    Sub TenantListIsInTenantIdOrder()
        ' T2 is saved before T1, so the expected order cannot come from insertion order.
        moCls.R_SaveRecord(Tenant("T2"), eCRUDMode.AddMode)
        moCls.R_SaveRecord(Tenant("T1"), eCRUDMode.AddMode)

        Assert.Equal({"T1", "T2"}, moCls.GetTenantList(mcPropertyId).Select(Function(x) x.CTENANT_ID))
    End Sub

    <Fact>
    Sub UploadStoresOneDocumentOfEachTypeAndWritesItsStatus()
        moCls.R_SaveRecord(Tenant("T1"), eCRUDMode.AddMode)
        Dim lcKeyGuid = NewId()

        moCls.R_AttachFile(Upload("KTP", {1, 2, 3}, " " & lcKeyGuid & " "))
        ' A second KTP is refused with PSADDDOC, while a different type (NPWP) is accepted.
        AssertRefused("PSADDDOC", Sub() moCls.R_AttachFile(Upload("KTP", {9}, NewId())))
        moCls.R_AttachFile(Upload("NPWP", {4}, NewId()))

        Dim loDocs = moCls.GetTenantDocList(mcPropertyId, "T1").OrderBy(Function(x) x.CDOCUMENT_TYPE).ToList()
        Assert.Equal({"KTP", "NPWP"}, loDocs.Select(Function(x) x.CDOCUMENT_TYPE))
        ' OFILE_NAME holds the file's bytes. The refused upload of {9} must not have replaced
        ' them.
        Assert.Equal(New Byte() {1, 2, 3}, loDocs(0).OFILE_NAME)
        Assert.Equal("Save Complete", CStr(Sql("SELECT CMESSAGE FROM RST_UPLOAD_PROCESS_STATUS WHERE CKEY_GUID = $1", lcKeyGuid)))
    End Sub
End Class
