Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>What a browser does with the page: signs in through the stand-in, posts the form back and calls page methods.</summary>
Public Class Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public Const PageUrl As String = BaseUrl & "src/LP_LPLabSampleCollection.aspx"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Html As String

    Public Sub SignIn(ByVal Clinic As String)
        Html = Client.GetStringAsync(BaseUrl & "stubs/SignIn.aspx?UserCode=TESTER&HoCode=MH01&LPRHCode=" & Clinic).Result
    End Sub

    ''' <summary>Opens the page without following a redirect; returns where it sends the user, or "".</summary>
    Public Shared Function RedirectOf(ByVal Url As String) As String
        Using Anonymous As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            Dim Answer = Anonymous.GetAsync(Url).Result
            Return If(Answer.Headers.Location Is Nothing, "", Answer.Headers.Location.ToString())
        End Using
    End Function

    ''' <summary>The inputs of the page as name => (type, value, checked, disabled).</summary>
    Public Function Inputs() As List(Of (Name As String, Type As String, Value As String, Checked As Boolean, Disabled As Boolean))
        Return Regex.Matches(Html, "<input\b[^>]*>").Select(Function(m) (Attr(m.Value, "name"), Attr(m.Value, "type"), Attr(m.Value, "value"),
            m.Value.Contains(" checked"), m.Value.Contains(" disabled"))).Where(Function(i) i.Item1 <> "").ToList()
    End Function

    Private Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        Dim Found = Regex.Match(Tag, "\s" & Name & "=""([^""]*)""")
        Return If(Found.Success, WebUtility.HtmlDecode(Found.Groups(1).Value), "")
    End Function

    ''' <summary>The full name of the input whose name ends with $Suffix.</summary>
    Public Function FullName(ByVal Suffix As String) As String
        Return Inputs().First(Function(i) i.Name.EndsWith("$" & Suffix)).Name
    End Function

    ''' <summary>The value of the hidden or text input whose name ends with $Suffix.</summary>
    Public Function Value(ByVal Suffix As String) As String
        Return Inputs().First(Function(i) i.Name.EndsWith("$" & Suffix)).Value
    End Function

    ''' <summary>The repeater's tick for the request.</summary>
    Public Function RequestTick(ByVal PrSlno As Integer) As String
        Return Inputs().First(Function(i) i.Name.EndsWith("$hidPrSlno") AndAlso i.Value = CStr(PrSlno)).Name.Replace("$hidPrSlno", "$chkItems")
    End Function

    ''' <summary>The request numbers the list shows, in order.</summary>
    Public Function ListedRequests() As List(Of Integer)
        Return Inputs().Where(Function(i) i.Name.EndsWith("$hidPrSlno")).Select(Function(i) CInt(i.Value)).OrderBy(Function(n) n).ToList()
    End Function

    ''' <summary>The delete list's rows (RptSample), each as its hidden inputs' class => value.</summary>
    Public Function DeleteRows() As List(Of Dictionary(Of String, String))
        Return Regex.Matches(Html, "<tr class=""delrow"">.*?</tr>", RegexOptions.Singleline).Select(Function(Row) Regex.Matches(Row.Value, "<input type=""hidden"" class=""(\w+)"" value=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))).ToList()
    End Function

    ''' <summary>The barcode list's rows (tbdybarcode), each with the keys the page's script sends to BarCodePrint.</summary>
    Public Function BarcodeRows() As List(Of Dictionary(Of String, String))
        Return Regex.Matches(Html, "id='txtsampleNo_(\d+)' value='([^']*)'").Select(Function(m) New Dictionary(Of String, String) From {
            {"BmcSl", Value("hidbmcslno")}, {"SampleNo", m.Groups(2).Value}, {"PrintQty", "1"},
            {"BmcSlno", Regex.Match(Html, "id='hidbmcslno_" & m.Groups(1).Value & "'[^>]*value='([^']*)'").Groups(1).Value},
            {"sampletype", Regex.Match(Html, "id='hidSampleType_" & m.Groups(1).Value & "'[^>]*value='([^']*)'").Groups(1).Value}}).ToList()
    End Function

    ''' <summary>Posts the form back as the browser does when Control is pressed: checked boxes that are not disabled, text and
    ''' hidden fields, with the changes (full name or $suffix => value; Nothing unticks).</summary>
    Public Sub PostBack(ByVal Control As String, ParamArray Changes() As (String, String))
        Dim Form As New Dictionary(Of String, String)
        For Each Field In Inputs()
            If (Field.Type = "checkbox" AndAlso Field.Checked AndAlso Not Field.Disabled) OrElse Field.Type = "text" OrElse Field.Type = "hidden" Then Form(Field.Name) = If(Field.Type = "checkbox", "on", Field.Value)
        Next
        For Each Change In Changes
            Dim Name As String = If(Change.Item1.Contains("$"), Change.Item1, FullName(Change.Item1))
            If Change.Item2 Is Nothing Then Form.Remove(Name) Else Form(Name) = Change.Item2
        Next
        Dim Target As String = FullName(Control)
        If Inputs().First(Function(i) i.Name = Target).Type = "submit" Then Form(Target) = "x" Else Form("__EVENTTARGET") = Target
        Html = Client.PostAsync(PageUrl, New FormUrlEncodedContent(Form)).Result.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>Calls the page method with the rows as its one list argument; returns its answer.</summary>
    Public Function CallMethod(ByVal Method As String, ByVal Argument As String, ByVal Rows As IEnumerable(Of Dictionary(Of String, String))) As String
        Dim Body As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {{Argument, Rows}})
        Dim Answer = Client.PostAsync(PageUrl & "/" & Method, New StringContent(Body, Encoding.UTF8, "application/json")).Result
        Dim Text As String = Answer.Content.ReadAsStringAsync().Result
        Assert.True(Answer.IsSuccessStatusCode, Text)
        Return JsonDocument.Parse(Text).RootElement.GetProperty("d").GetString()
    End Function

    ''' <summary>Sets an appSetting in the site's web.config (the site restarts, and Session with it).</summary>
    Public Shared Sub SetAppSetting(ByVal Key As String, ByVal NewValue As String)
        Dim ConfigPath As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "web.config")
        File.WriteAllText(ConfigPath, Regex.Replace(File.ReadAllText(ConfigPath), "(key=""" & Key & """ value="")[^""]*", "${1}" & NewValue))
        Threading.Thread.Sleep(5000)
    End Sub
End Class
