' Serializable transfer object for one tenant: identity, contact and tax numbers, a document type
' with a byte payload, discount settings, and a list of the tenant's property rows.
Imports R_Common
Imports R_BackEnd
Imports BPM00200Common

<Serializable()>
Public Class BPM00200DTO
    Inherits R_DTOBase
    Public Property CLANG_ID As String
    Public Property CUSER_ID As String
    Public Property CCOMPANY_ID As String
    Public Property CBUILDING_NAME As String
    Public Property CPROPERTY_ID As String
    Public Property CPROPERTY_NAME As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_NAME As String
    Public Property CID_NO As String
    Public Property CNPWP_NO As String
    Public Property CTENANT_ADDRESS As String
    Public Property CPHONE_NO1 As String
    Public Property CPHONE_NO2 As String
    Public Property CEMAIL_ADDRESS As String
    Public Property CDOCUMENT_TYPE As String
    Public Property OFILE_NAME As Byte()

    ''' <summary>
    ''' Starts as an empty list, so a new instance can take property rows at once without a null
    ''' check.
    ''' </summary>
    Public Property OTENANT_PROPERTY_LIST As List(Of BPM00200StreamDTO) = New List(Of BPM00200StreamDTO)
    Public Property LDISCOUNT As Boolean
    Public Property CDISCOUNT_NOTES As String
End Class
