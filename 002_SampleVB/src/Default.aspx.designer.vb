Option Explicit On
Option Strict On

Partial Public Class _Default

    '''<summary>
    '''Control file_name.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents file_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control file_size.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents file_size As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control avg_speed.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents avg_speed As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control total_time.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents total_time As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control result.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents result As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control vysledek.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents vysledek As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''Control submit_btn.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents submit_btn As Global.Zalsaria.Upload.Button
End Class
