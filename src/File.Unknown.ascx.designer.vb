Option Strict On
Option Explicit On

Partial Public Class File_Unknown

    '''<summary>
    '''lblDownload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDownload As Global.System.Web.UI.WebControls.Label
End Class
