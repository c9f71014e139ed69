Option Strict On
Option Explicit On


Partial Public Class ViewCollection

    '''<summary>
    '''Splitter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Splitter1 As Global.ComponentArt.Web.UI.Splitter

    '''<summary>
    '''Regular control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Regular As Global.ComponentArt.Web.UI.SplitterLayout

    '''<summary>
    '''TreeViewContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeViewContent As Global.ComponentArt.Web.UI.SplitterPaneContent

    '''<summary>
    '''TreeviewCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeviewCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''TreeView1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeView1 As Global.ComponentArt.Web.UI.TreeView

    '''<summary>
    '''DetailsContent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DetailsContent As Global.ComponentArt.Web.UI.SplitterPaneContent

    '''<summary>
    '''DetailsCallBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DetailsCallBack As Global.ComponentArt.Web.UI.CallBack

    '''<summary>
    '''plhDetailsContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plhDetailsContents As Global.System.Web.UI.WebControls.PlaceHolder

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

    '''<summary>
    '''hidStuff control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidStuff As Global.System.Web.UI.WebControls.TextBox
End Class
