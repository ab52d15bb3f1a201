Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The lab's settings for one hospital and lab outlet.</summary>
    Public Class LabParameterDto
        Public Property GroupwiseView As String
    End Class
End Namespace
