Option Strict On
Option Explicit On


Partial Public Class ViewDoc

    '''<summary>
    '''ctlHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlHeader As Global.Welnovel.DNN.Modules.DMX.DocView.Header

    '''<summary>
    '''ctlBreadCrumbs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlBreadCrumbs As Global.Welnovel.DNN.Modules.DMX.DocView.BreadCrumbs

    '''<summary>
    '''plhContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhContents As Global.System.Web.UI.WebControls.PlaceHolder
End Class
