Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Configuration

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Helpers the lab portal pages share: session checks, client scripts, dates and the error log.</summary>
    Public Class GenFunction

        ''' <summary>Sends a user without a lab portal session (referring clinic and user) to the sign-in page.</summary>
        Public Sub CheckLPSession()
            If HttpContext.Current.Session("LPRHCode") Is Nothing OrElse HttpContext.Current.Session("UserCode") Is Nothing Then
                HttpContext.Current.Response.Redirect(ConfigurationManager.AppSettings("LoginPage"))
            End If
        End Sub

        ''' <summary>Sends a user without a user session to the sign-in page.</summary>
        Public Sub CheckSession()
            If HttpContext.Current.Session("UserCode") Is Nothing Then
                HttpContext.Current.Response.Redirect(ConfigurationManager.AppSettings("LoginPage"))
            End If
        End Sub

        ''' <summary>Runs the script in the browser after a full or an UpdatePanel postback; OnReady waits for the document.</summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, ByVal OnReady As Boolean)
            If OnReady Then Script = "$(function () { " & Script & " });"
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), Guid.NewGuid().ToString(), Script, True)
        End Sub

        Public Function ConvertToDate(ByVal Value As String, ByRef Result As DateTime, ByVal Format As String) As Boolean
            Return DateTime.TryParseExact(Value, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

        ''' <summary>Formats a date, or text that reads as a date; anything else gives "".</summary>
        Public Function GetDateString(ByVal Value As Object, ByVal Format As String) As String
            Dim Parsed As DateTime
            If TypeOf Value Is DateTime Then Return CType(Value, DateTime).ToString(Format, CultureInfo.InvariantCulture)
            If DateTime.TryParse(Convert.ToString(Value), Parsed) Then Return Parsed.ToString(Format, CultureInfo.InvariantCulture)
            Return ""
        End Function

        ''' <summary>Appends the message, the exception and the two notes to the log file named in web.config.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal Ex As Exception, ByVal FormName As String, ByVal UserCode As String)
            Dim LogPath As String = HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(LogPath))
            File.AppendAllText(LogPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & " " & FormName & " " & UserCode & Environment.NewLine & If(Ex Is Nothing, "", Ex.ToString() & Environment.NewLine))
        End Sub

        Public Function GetClientIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function
    End Class
End Namespace
