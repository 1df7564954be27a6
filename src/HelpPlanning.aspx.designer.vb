Option Strict On
Option Explicit On


Partial Public Class HelpPlanning

    '''<summary>
    '''aDownload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents aDownload As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''imgHelp1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgHelp1 As Global.System.Web.UI.WebControls.Image
End Class
