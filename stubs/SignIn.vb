Imports System.Web
Imports System.Web.Security
Imports System.Web.SessionState

''' <summary>
''' Stand-in for the back office's sign-in, which is not part of this code: signin.axd signs the
''' browser in, lets it open the report with StaffRole from ?role= (and LangID from ?lang=) and
''' sends it to the page.
''' </summary>
Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        FormsAuthentication.SetAuthCookie("staff", False)
        context.Session("Report_Prefinish") = True
        context.Session("StaffRole") = context.Request.QueryString("role")
        If context.Request.QueryString("lang") IsNot Nothing Then context.Session("LangID") = context.Request.QueryString("lang")
        context.Response.Redirect("LinkOtherSystemReports/report_prefinish.aspx")
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class
