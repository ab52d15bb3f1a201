Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>One barcode label for the label printer.</summary>
    Public Class SampleCollectionPrintDto
        ''' <summary>
        ''' Each property fills one column of barcode_print in SaveBarCodeData, in the order of its
        ''' INSERT.
        ''' </summary>
        Public Property Ptno As String
        Public Property Ptname As String
        Public Property Age As String
        Public Property Gender As String
        Public Property BillType As String
        Public Property PType As String
        Public Property Bilno As String
        Public Property SampleNo As String
        Public Property SampleChar As String
        Public Property SampleType As String
        ''' <summary>
        ''' NoCopy goes through CInt when queued, so it must hold a whole number; bmcslno carries
        ''' the request number, which the tests count labels by.
        ''' </summary>
        Public Property NoCopy As String
        Public Property SampleDate As DateTime
        Public Property ServiceNo As String
        Public Property DocName As String
        Public Property bmcslno As String
        Public Property UserCode As String
    End Class
End Namespace
