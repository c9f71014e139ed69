' Stand-in for ComponentArt Web.UI: a CallBack posts the page's form with its parameters and shows
' only what its Callback event writes; a TreeView renders nested lists and loads the children of
' a node with a ContentCallbackUrl on expand; Dialog and Splitter are plain containers.
Imports System.Web.UI
Imports System.Xml

Namespace ComponentArt.Web.UI
  Public Class ClientTemplate
    Public Property ID As String = ""
    Public Property Text As String = ""
  End Class

  ''' <summary>Registers the client script once; each control gets a global JS object named after its ID.</summary>
  Friend Module ClientScript
    Public Sub Register(page As Page, id As String, clientId As String, kind As String)
      If Not page.ClientScript.IsClientScriptBlockRegistered(GetType(ClientTemplate), "client") Then
        Using reader As New IO.StreamReader(GetType(ClientTemplate).Assembly.GetManifestResourceStream("client.js"))
          page.ClientScript.RegisterClientScriptBlock(GetType(ClientTemplate), "client", reader.ReadToEnd, True)
        End Using
      End If
      page.ClientScript.RegisterStartupScript(GetType(ClientTemplate), clientId, "window['" & id & "'] = new ComponentArt." & kind & "('" & clientId & "');", True)
    End Sub
  End Module

  Public Class CallBackEventArgs
    Inherits EventArgs

    Public Property Parameters As String()
    Public Property Output As HtmlTextWriter

    Public ReadOnly Property Parameter As String
      Get
        Return Parameters(0)
      End Get
    End Property
  End Class

  Public Delegate Sub CallBackEventHandler(sender As Object, e As CallBackEventArgs)

  ''' <summary>
  ''' A callback is a POST of the page's form with Cart_CallBack = this control's ClientID and
  ''' one Cart_Param field per parameter. The Callback event is raised after the containing
  ''' control's Load, and only its output is sent back.
  ''' </summary>
  <ParseChildren(False)>
  Public Class CallBack
    Inherits Control

    Public Event Callback As CallBackEventHandler
    Public Property LoadingPanelClientTemplate As ClientTemplate

    Public ReadOnly Property IsCallback As Boolean
      Get
        Return Page IsNot Nothing AndAlso Page.Request.Form("Cart_CallBack") = ClientID
      End Get
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
      MyBase.OnLoad(e)
      If Not IsCallback Then Return
      Dim writer As New IO.StringWriter
      Dim args As New CallBackEventArgs With {.Parameters = If(Page.Request.Form.GetValues("Cart_Param"), New String() {""}), .Output = New HtmlTextWriter(writer)}
      RaiseEvent Callback(Me, args)
      args.Output.Flush()
      Dim response As HttpResponse = Page.Response
      response.Clear()
      response.ContentType = "text/html"
      response.Write(writer.ToString)
      response.End()
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
      MyBase.OnPreRender(e)
      ClientScript.Register(Page, ID, ClientID, "CallBack")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
      writer.Write("<div id=""" & ClientID & """ class=""CallBack"">")
      If LoadingPanelClientTemplate IsNot Nothing Then writer.Write("<div class=""LoadingPanel"" style=""display:none"">" & LoadingPanelClientTemplate.Text & "</div>")
      writer.Write("<div class=""CallBackContent"">")
      MyBase.Render(writer)
      writer.Write("</div></div>")
    End Sub
  End Class

  <ParseChildren(False)>
  Public Class Dialog
    Inherits Control

    Protected Overrides Sub OnPreRender(e As EventArgs)
      MyBase.OnPreRender(e)
      ClientScript.Register(Page, ID, ClientID, "Dialog")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
      writer.Write("<div id=""" & ClientID & """ class=""Dialog"" style=""display:none"">")
      MyBase.Render(writer)
      writer.Write("<button type=""button"" onclick=""window['" & ID & "'].Close()"">OK</button></div>")
    End Sub
  End Class

  <ParseChildren(False)>
  Public Class Splitter
    Inherits Control

    ''' <summary>
    ''' In this stub the Splitter only lays out its children in a flex row, with no splitter bars or
    ''' pane sizes, unlike ComponentArt's Splitter, whose panes can be resized.
    ''' </summary>
    Protected Overrides Sub Render(writer As HtmlTextWriter)
      writer.Write("<div id=""" & ClientID & """ class=""Splitter"" style=""display:flex"">")
      MyBase.Render(writer)
      writer.Write("</div>")
    End Sub
  End Class

  Public Class SplitterLayout
    Inherits Control
  End Class

  <ParseChildren(False)>
  Public Class SplitterPaneContent
    Inherits Control

    Protected Overrides Sub Render(writer As HtmlTextWriter)
      writer.Write("<div id=""" & ClientID & """ class=""SplitterPane"">")
      MyBase.Render(writer)
      writer.Write("</div>")
    End Sub
  End Class

  Public Class TreeViewNodeCollection
    Inherits List(Of TreeViewNode)

    Private ReadOnly _owner As TreeViewNode

    Public Sub New(owner As TreeViewNode)
      _owner = owner
    End Sub

    Public Overloads Sub Add(node As TreeViewNode)
      node.ParentNode = _owner
      MyBase.Add(node)
    End Sub
  End Class

  Public Class TreeViewNode
    Public Sub New()
      Nodes = New TreeViewNodeCollection(Me)
    End Sub

    Public Property ID As String = ""
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property CssClass As String = ""
    Public Property NavigateUrl As String = ""
    Public Property ContentCallbackUrl As String = ""
    Public Property ShowCheckBox As Boolean
    Public Property Checked As Boolean
    Public Property Expanded As Boolean
    Public Property ParentNode As TreeViewNode
    Public ReadOnly Property Nodes As TreeViewNodeCollection
  End Class

  ''' <summary>Nodes as nested lists; check boxes are posted as checker_p_ + node ID.</summary>
  Public Class TreeView
    Inherits Control

    Public ReadOnly Property Nodes As New TreeViewNodeCollection(Nothing)
    Public Property SelectedNode As TreeViewNode

    Public Function FindNodeById(id As String) As TreeViewNode
      Dim pending As New Stack(Of TreeViewNode)(Nodes)
      While pending.Count > 0
        Dim node As TreeViewNode = pending.Pop()
        If node.ID = id Then Return node
        For Each child As TreeViewNode In node.Nodes
          pending.Push(child)
        Next
      End While
      Return Nothing
    End Function

    ''' <summary>The nodes as &lt;TreeView&gt;&lt;Node ID Text Value NavigateUrl ContentCallbackUrl&gt;...</summary>
    Public Function GetXml() As String
      Dim doc As New XmlDocument
      doc.AppendChild(doc.CreateElement("TreeView"))
      AppendXml(doc.DocumentElement, Nodes)
      Return doc.OuterXml
    End Function

    Private Shared Sub AppendXml(parent As XmlElement, nodes As TreeViewNodeCollection)
      For Each node As TreeViewNode In nodes
        Dim element As XmlElement = parent.OwnerDocument.CreateElement("Node")
        For Each attr As String() In New String()() {({"ID", node.ID}), ({"Text", node.Text}), ({"Value", node.Value}), ({"NavigateUrl", node.NavigateUrl}), ({"ContentCallbackUrl", node.ContentCallbackUrl}), ({"CssClass", node.CssClass}), ({"ShowCheckBox", If(node.ShowCheckBox, "true", "")})}
          If attr(1) <> "" Then element.SetAttribute(attr(0), attr(1))
        Next
        parent.AppendChild(element)
        AppendXml(element, node.Nodes)
      Next
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
      MyBase.OnPreRender(e)
      ClientScript.Register(Page, ID, ClientID, "TreeView")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
      writer.Write("<div id=""" & ClientID & """ class=""TreeView"">")
      RenderNodes(writer, Nodes, True)
      writer.Write("</div>")
    End Sub

    Private Sub RenderNodes(writer As HtmlTextWriter, nodes As TreeViewNodeCollection, visible As Boolean)
      writer.Write("<ul" & If(visible, "", " style=""display:none""") & ">")
      For Each node As TreeViewNode In nodes
        Dim expandable As Boolean = node.Nodes.Count > 0 OrElse node.ContentCallbackUrl <> ""
        writer.Write("<li data-id=""" & HttpUtility.HtmlAttributeEncode(node.ID) & """ class=""" & HttpUtility.HtmlAttributeEncode(node.CssClass & If(node Is SelectedNode, " selected", "")) & """")
        If node.Nodes.Count = 0 AndAlso node.ContentCallbackUrl <> "" Then writer.Write(" data-src=""" & HttpUtility.HtmlAttributeEncode(node.ContentCallbackUrl) & """")
        writer.Write(">")
        If expandable Then writer.Write("<a class=""expander"" href=""#"">" & If(node.Expanded, "-", "+") & "</a> ")
        If node.ShowCheckBox Then writer.Write("<input type=""checkbox"" name=""checker_p_" & HttpUtility.HtmlAttributeEncode(node.ID) & """" & If(node.Checked, " checked=""checked""", "") & " /> ")
        writer.Write("<a class=""node"" href=""" & HttpUtility.HtmlAttributeEncode(If(node.NavigateUrl = "", "#", node.NavigateUrl)) & """>" & HttpUtility.HtmlEncode(node.Text) & "</a>")
        If node.Nodes.Count > 0 Then RenderNodes(writer, node.Nodes, node.Expanded)
        writer.Write("</li>")
      Next
      writer.Write("</ul>")
    End Sub
  End Class
End Namespace
