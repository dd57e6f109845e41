Option Strict On
Option Explicit On


Partial Public Class Desktop

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''InfoID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents InfoID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''litRandomShard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litRandomShard As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divWelcome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divWelcome As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litWelcome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWelcome As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litLastLogin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litLastLogin As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divCalendar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divCalendar As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''MyCalendar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyCalendar As Global.PeterBlum.PetersDatePackage.CS_Calendar

    '''<summary>
    '''SDRush control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SDRush As Global.PeterBlum.PetersDatePackage.SpecialDates

    '''<summary>
    '''divEvent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divEvent As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rlbtnEvents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbtnEvents As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litEvents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litEvents As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divTask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divTask As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rlbtnTask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbtnTask As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTasks As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''DesktopMain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DesktopMain As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divShortcut control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divShortcut As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litShortcuts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litShortcuts As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divSales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSales As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rlbtnSales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbtnSales As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litSales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSales As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divProjects control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProjects As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rlbtnProjs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbtnProjs As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litPrj control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litPrj As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divContacts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divContacts As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rlbtnContacts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbtnContacts As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''iFRMContacts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents iFRMContacts As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''DesktopLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DesktopLeft As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
