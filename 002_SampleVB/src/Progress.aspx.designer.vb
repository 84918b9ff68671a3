Option Explicit On
Option Strict On

Partial Public Class Progress

    '''<summary>
    '''Control downloaded.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents downloaded As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control speed.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents speed As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control time.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents time As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control file.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents file As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control bar.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bar As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
