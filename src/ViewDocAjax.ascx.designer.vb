Option Strict On
Option Explicit On

Partial Public Class ViewDocAjax

    '''<summary>
    '''DetailsCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DetailsCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''CommandCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CommandCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''dlgFeedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlgFeedback As Global.ComponentArt.Web.UI.Dialog

    '''<summary>
    '''CommandWithFeedbackCallback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CommandWithFeedbackCallback As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''Image1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
End Class
