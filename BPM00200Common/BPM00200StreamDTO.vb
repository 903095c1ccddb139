''' <summary>
''' One row of the lists that BPM00200CLS sends and returns: a leased unit, a property for the
''' combo (CCODE, CNAME), a tenant, or a tenant document.
''' </summary>
<Serializable()>
Public Class BPM00200StreamDTO
    Public Property CCODE As String
    Public Property CNAME As String
    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_NAME As String
    Public Property CTENANT_ADDRESS As String
    Public Property CPHONE_NO1 As String
    Public Property CEMAIL_ADDRESS As String
    Public Property CSEQ_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CFLOOR_NAME As String
    Public Property CUNIT_ID As String
    Public Property CUNIT_TYPE_NAME As String
    Public Property CAGGREEMENT_NO As String
    Public Property CAGGREEMENT_STATUS As String
    Public Property CSTRATA_STATUS As String
    Public Property CLEASE_STATUS As String
    Public Property CDOCUMENT_TYPE As String
    Public Property OFILE_NAME As Byte()
End Class
