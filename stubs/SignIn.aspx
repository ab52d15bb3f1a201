<%@ Page Language="vb" %>
<%-- Stand-in for the lab portal's sign-in, which is not part of this page: it puts the user, the hospital, the referring
     clinic and, when given, the lab outlet into Session and sends the user on to the sample collection page. --%>
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request("UserCode") <> "" Then
            Session("UserCode") = Request("UserCode")
            Session("HoCode") = Request("HoCode")
            Session("LPRHCode") = Request("LPRHCode")
            Session.Remove("LbCode")
            If Request("LbCode") <> "" Then Session("LbCode") = Request("LbCode")
            Response.Redirect("~/src/LP_LPLabSampleCollection.aspx")
        End If
    End Sub
</script>
<!DOCTYPE html>
<html><body><form method="get">
    User <input name="UserCode" /> Hospital <input name="HoCode" value="MH01" /> Referring clinic <input name="LPRHCode" />
    Lab outlet <input name="LbCode" /> <input type="submit" value="Sign in" />
</form></body></html>
