Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain
    Public Class LabResultBLL

        ''' <summary>The lab outlet of the hospital, "" when it has none.</summary>
        Public Function GetLabOutLet(ByVal MhCode As String) As String
            ' When a hospital has several outlets, the lowest code is chosen.
            Return GetScalar("SELECT ou_code FROM lab_outlet WHERE mh_code = @p0 ORDER BY ou_code LIMIT 1", MhCode)
        End Function

        Public Function GetLabParameter(ByVal MhCode As String, ByVal OuCode As String) As LabParameterDto
            ' GroupwiseView holds the column as text, "" when no row matches both hospital and
            ' outlet.
            Return New LabParameterDto With {.GroupwiseView = GetScalar("SELECT lp_groupwiseview FROM lab_parameter WHERE mh_code = @p0 AND ou_code = @p1", MhCode, OuCode)}
        End Function
    End Class
End Namespace
