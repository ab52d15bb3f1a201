Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Sample collection rules of the lab; the portal page only creates it.</summary>
    Public Class SampleCollectionBLL
    End Class
End Namespace
