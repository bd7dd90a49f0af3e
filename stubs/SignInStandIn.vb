' Stand-in for the larger program's sign-in, which is not part of this page. It answers at ~/logout.aspx:
' it signs the user out and asks for a staff; whoever submits a staff id and role is signed in and sent
' to the prefinish document page with LangID, StaffID, StaffRoleID and InvenID.
Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.Security

Public Class SignInStandIn
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim form As NameValueCollection = context.Request.Form
        If form("StaffID") <> "" AndAlso form("StaffRoleID") <> "" Then
            FormsAuthentication.SetAuthCookie(form("StaffID"), False)
            context.Response.Redirect(VirtualPathUtility.ToAbsolute("~/Inventory/PrefinishDocument.aspx") &
                                      "?LangID=" & HttpUtility.UrlEncode(form("LangID")) & "&StaffID=" & HttpUtility.UrlEncode(form("StaffID")) &
                                      "&StaffRoleID=" & HttpUtility.UrlEncode(form("StaffRoleID")) & "&InvenID=" & HttpUtility.UrlEncode(form("InvenID")))
            Return
        End If
        FormsAuthentication.SignOut()
        context.Response.ContentType = "text/html"
        context.Response.Write("<!DOCTYPE html><html><head><title>Sign in</title></head><body><form method=""post"">" &
                               "<p>Staff ID <input name=""StaffID""> Staff role ID <input name=""StaffRoleID""></p>" &
                               "<p>Language <select name=""LangID""><option value=""1"">English</option><option value=""2"">Thai</option></select>" &
                               " Inventory ID <input name=""InvenID"" value=""1""></p><p><button type=""submit"">Sign in</button></p></form></body></html>")
    End Sub

End Class
