' Sign-in stand-in: not the hospital system's sign-in. It takes UserCode, HoCode and OutletCode from its query,
' with no password and no user table, stores them in the session as the real sign-in does, and opens today's board.
Imports System.Web
Imports System.Web.SessionState

Public Class SignInHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each sKey As String In {"UserCode", "HoCode", "OutletCode"}
            context.Session(sKey) = context.Request.QueryString(sKey)
        Next
        context.Response.Redirect("Theatre/TheatreBookingAppointmnets.aspx?dSchedule=" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) &
                                  "&Alloutlet=N&UserCode=" & HttpUtility.UrlEncode(context.Request.QueryString("UserCode")))
    End Sub

End Class
