' Does the service host's part, which can't be had here, and no more: builds the DTO from the JSON,
' creates the business object, runs the job and prints what comes back as JSON.
Imports System.IO
Imports System.Text.Json
Imports BPM00200Back
Imports R_BackEnd
Imports R_Common

Module Program
    ''' <summary>
    ''' Main checks the first argument against this list before Run is called, so a job missing here
    ''' never reaches Run's Select Case.
    ''' </summary>
    Private ReadOnly JOBS As String() = {"display", "add", "edit", "delete", "property-list", "tenant-list", "unit-list",
        "doc-list", "upload", "unit-display", "unit-add", "unit-edit", "unit-delete"}
    Private ReadOnly OPTIONS As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True, .WriteIndented = True,
        .DefaultIgnoreCondition = Serialization.JsonIgnoreCondition.WhenWritingNull, .Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Function Main(args As String()) As Integer
        ' The exit code is 2 for a bad or missing job, 0 for success, and 1 for an R_Exception.
        ' Any other exception is not caught here.
        If args.Length < 1 OrElse Not JOBS.Contains(args(0)) Then
            Console.Error.WriteLine("usage: JOB 'JSON', where JOB is one of: " & String.Join(", ", JOBS))
            Return 2
        End If
        Try
            ' With no JSON argument, "{}" is used, so both DTOs are created with every property
            ' unset.
            Console.WriteLine(JsonSerializer.Serialize(Run(args(0), If(args.Length > 1, args(1), "{}")), OPTIONS))
            Return 0
        Catch ex As R_Exception
            ' Each collected error goes to standard error as "ErrNo: ErrDescp". Standard output
            ' then gets nothing.
            For Each loError In ex.ErrorList
                Console.Error.WriteLine(loError.ErrNo & ": " & loError.ErrDescp)
            Next
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' The same JSON is read into both DTO types. Each one takes only the property names it has and
    ''' ignores the rest, so one argument can serve any job.
    ''' </summary>
    Private Function Run(pcJob As String, pcJson As String) As Object
        Dim loTenants As New BPM00200CLS
        Dim loUnits As New BPM00201CLS
        Dim loTenant = JsonSerializer.Deserialize(Of BPM00200DTO)(pcJson, OPTIONS)
        Dim loUnit = JsonSerializer.Deserialize(Of BPM00201DTO)(pcJson, OPTIONS)
        Select Case pcJob
            Case "display" : Return loTenants.R_GetRecord(loTenant)
            ' R_SaveRecord saves and then calls R_Display, so add and edit print the record as it
            ' was stored.
            Case "add" : Return loTenants.R_SaveRecord(loTenant, eCRUDMode.AddMode)
            Case "edit" : Return loTenants.R_SaveRecord(loTenant, eCRUDMode.EditMode)
            Case "delete" : loTenants.R_DeleteRecord(loTenant)
            Case "property-list" : Return loTenants.GetCmbProperty(loTenant)
            Case "tenant-list" : Return loTenants.GetTenantList(loTenant.CPROPERTY_ID)
            Case "unit-list" : Return loTenants.GetTenantPropertyList(loTenant.CPROPERTY_ID, loTenant.CTENANT_ID)
            Case "doc-list" : Return loTenants.GetTenantDocList(loTenant.CPROPERTY_ID, loTenant.CTENANT_ID)
            Case "upload"
                ' The raw JSON is read again as a string-to-string dictionary, so every value in
                ' an upload request must be a JSON string. The document list returned after the
                ' upload is keyed by the property and tenant ids from that same JSON.
                loTenants.R_AttachFile(AttachFile(JsonSerializer.Deserialize(Of Dictionary(Of String, String))(pcJson)))
                Return loTenants.GetTenantDocList(loTenant.CPROPERTY_ID, loTenant.CTENANT_ID)
            Case "unit-display" : Return loUnits.R_GetRecord(loUnit)
            Case "unit-add" : Return loUnits.R_SaveRecord(loUnit, eCRUDMode.AddMode)
            Case "unit-edit" : Return loUnits.R_SaveRecord(loUnit, eCRUDMode.EditMode)
            Case "unit-delete" : loUnits.R_DeleteRecord(loUnit)
        End Select
        ' Only the two delete jobs get here, because every other case returns.
        Return "deleted"
    End Function

    ''' <summary>The upload request as the front end sends it, with the named file's bytes.</summary>
    Private Function AttachFile(poValues As Dictionary(Of String, String)) As R_AttachFilePar
        ' The dictionary indexer throws KeyNotFoundException for a missing key. So COMPANY_ID,
        ' USER_ID, KEY_GUID, FILE, CPROPERTY_ID, CTENANT_ID and CDOCUMENT_TYPE are all required.
        Dim loPar As New R_AttachFilePar
        loPar.Key.COMPANY_ID = poValues("COMPANY_ID")
        loPar.Key.USER_ID = poValues("USER_ID")
        loPar.Key.KEY_GUID = poValues("KEY_GUID")
        ' FILE is a path. For "scans/id.pdf", FileExtension becomes ".pdf" and AttachFileName
        ' becomes "id.pdf".
        loPar.File.FileExtension = Path.GetExtension(poValues("FILE"))
        For Each lcName In {"CPROPERTY_ID", "CTENANT_ID", "CDOCUMENT_TYPE"}
            loPar.UserParameters.Add(New KeyValuePair(Of String, Object)(lcName, poValues(lcName)))
        Next
        ' The whole file is read into memory and passed as the byte array under "AttachFile".
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("AttachFile", File.ReadAllBytes(poValues("FILE"))))
        loPar.UserParameters.Add(New KeyValuePair(Of String, Object)("AttachFileName", Path.GetFileName(poValues("FILE"))))
        Return loPar
    End Function
End Module
