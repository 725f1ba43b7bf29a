Option Strict On
Option Explicit On

Partial Public Class Theatre_TheatreBookingAppointmnets

    '''<summary>
    '''hidCurDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidCurDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidAlloutlet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidAlloutlet As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidRemarkNeeded control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidRemarkNeeded As Global.System.Web.UI.HtmlControls.HtmlInputHidden

End Class
