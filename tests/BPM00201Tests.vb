Imports BPM00200Back
Imports R_Common
Imports Xunit

''' <summary>
''' Each test instance has its own BPM00201CLS and a new property id. No BPM_PROPERTY row is written
''' for that id.
''' </summary>
Public Class BPM00201Tests
    Private ReadOnly moCls As New BPM00201CLS
    Private ReadOnly mcPropertyId As String = NewId()

    Private Function Unit(pcSeqNo As String) As BPM00201DTO
        ' The apostrophe in CUNIT_NAME has to survive both the save and the read back.
        Return New BPM00201DTO With {.CPROPERTY_ID = mcPropertyId, .CTENANT_ID = "T1", .CSEQ_NO = pcSeqNo,
            .CUNIT_NAME = "D'Souza", .CUNIT_TYPE = "Office", .CUSER_ID = "U1"}
    End Function

    <Fact>
    Sub AddedRowIsDisplayedAndEdited()
        Assert.Equal("D'Souza", moCls.R_SaveRecord(Unit("1"), eCRUDMode.AddMode).CUNIT_NAME)

        Dim loEdit = Unit("1")
        loEdit.CUNIT_NAME = "Kiosk"
        loEdit.CAGGREEMENT_STATUS = "02"
        ' Only the name and the agreement status change. The unit type must still read "Office" in
        ' the stored record that is returned.
        Dim loShown = moCls.R_SaveRecord(loEdit, eCRUDMode.EditMode)

        Assert.Equal({"Kiosk", "Office", "02"}, {loShown.CUNIT_NAME, loShown.CUNIT_TYPE, loShown.CAGGREEMENT_STATUS})
    End Sub

    <Fact>
    Sub DeleteRemovesOnlyThatRow()
        moCls.R_SaveRecord(Unit("1"), eCRUDMode.AddMode)
        moCls.R_SaveRecord(Unit("2"), eCRUDMode.AddMode)

        ' The row is keyed by property, tenant and sequence number, so row 2 must remain.
        moCls.R_DeleteRecord(Unit("1"))

        Assert.Null(moCls.R_GetRecord(Unit("1")))
        Assert.NotNull(moCls.R_GetRecord(Unit("2")))
    End Sub
End Class
