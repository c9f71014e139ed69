Option Strict On
Option Explicit On

Partial Public Class File_Text

    '''<summary>
    '''plhContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhContents As Global.System.Web.UI.WebControls.PlaceHolder
End Class
