Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>One test of a request whose sample number is generated or deleted.</summary>
    Public Class SampleCollectionDto
        ''' <summary>
        ''' BillSlno and BillCnt hold the request number and item number as text; both go through
        ''' CInt before binding, so they must hold whole numbers.
        ''' </summary>
        Public Property BillSlno As String
        ''' <summary>
        ''' MainPdCode chooses the sample type that groups tests under one number; SubPdCode names
        ''' the sub test row a sample belongs to, and deletions must match it.
        ''' </summary>
        Public Property MainPdCode As String
        Public Property SubPdCode As String
        Public Property UserCode As String
        Public Property MultiHospitalCode As String
        Public Property OriginalOuCode As String
        Public Property BillCnt As String
        Public Property Marked As String
        Public Property OutsideTest As String
        Public Property OutsideTestRemarks As String
        Public Property DestinationOutlet As String
        ''' <summary>
        ''' These, with Remarks, PatientName, PatientID, Sampledate and SampleName, go into the row
        ''' DeleteSampleNumber writes to sample_delete_log.
        ''' </summary>
        Public Property UserDomainName As String
        Public Property UserName As String
        Public Property MachineName As String
        Public Property AppName As String
        Public Property SampleNo As String
        Public Property Remarks As String
        Public Property PatientName As String
        Public Property PatientID As String
        Public Property Sampledate As DateTime
        Public Property SampleName As String
    End Class
End Namespace
