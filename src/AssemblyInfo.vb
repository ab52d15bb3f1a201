' In the application's own namespace: System.Web.Configuration, which the page imports, has an AssemblyInfo too.
Public Class AssemblyInfo
    Public Shared Function GetVersionNumber() As String
        Return GetType(AssemblyInfo).Assembly.GetName().Version.ToString()
    End Function
End Class
