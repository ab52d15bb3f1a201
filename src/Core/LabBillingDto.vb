Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>One test of a new lab request.</summary>
    Public Class LabBillingDto
        ''' <summary>
        ''' SaveBillingDetail takes the patient, doctors, clinic, hospital, module, priority and
        ''' user from the first test of the list only, to fill the new request's head row.
        ''' </summary>
        Public Property PT_NO As String
        Public Property PD_CODE As String
        Public Property PK_CODE As String
        Public Property PRN_ITEMSLNO As String
        ''' <summary>
        ''' PRN_QTY goes through CInt when stored, so it must hold a whole number; PD_CODE, PRN_QTY
        ''' and REMARKS are stored for each test.
        ''' </summary>
        Public Property PRN_QTY As String
        Public Property DO_CODE As String
        Public Property PRC_RFDOCODE As String
        Public Property PRC_RHCODE As String
        Public Property PRC_MHCODE As String
        Public Property PRC_MODULE As String
        Public Property PRC_PRIORITY As String
        Public Property REMARKS As String
        Public Property US_CODE As String
    End Class
End Namespace
