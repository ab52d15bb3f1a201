Imports System.Configuration
Imports System.Text.RegularExpressions

Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL

        ''' <summary>Turns a typed patient ID into the stored form: letters in capitals, the number padded with zeros to the digits set in web.config.</summary>
        Public Function PatientNumberConvert(ByVal PatientNo As String) As String
            Dim Parts As Match = Regex.Match(PatientNo.Trim(), "^([A-Za-z]*)(\d+)$")
            If Not Parts.Success Then Return PatientNo.Trim().ToUpper()
            Return Parts.Groups(1).Value.ToUpper() & Parts.Groups(2).Value.PadLeft(CInt(ConfigurationManager.AppSettings("PatientNumberDigits")), "0"c)
        End Function

        ''' <summary>The patient's row; the page passes four empty filters, which are not used.</summary>
        Public Function GetPatientById(ByVal PtNo As String, ByVal ParamArray Unused() As String) As DataTable
            Return FillTable("SELECT pt_no AS ""PT_NO"", ptc_name AS ""PTC_NAME"", do_code AS ""DO_CODE"" FROM patient WHERE pt_no = @p0", PtNo)
        End Function
    End Class
End Namespace
