' Stand-in for Aspose.Words: Document reads a .docx through DocumentFormat.OpenXml and Save writes
' its body's paragraphs, runs and tables as HTML, each picture as a file beside the HTML.
' License.SetLicense refuses: no licence can be had here.
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words
  Public Enum SaveFormat
    Html = 50
  End Enum

  Public Class License
    Public Sub SetLicense(licenseName As String)
      ' In this stub SetLicense always throws, whatever the name. Aspose.Words applies the licence
      ' file when it is found, so here AsposeLicense's catch is reached on every call.
      Throw New InvalidOperationException("No licence for Aspose.Words can be had: " & licenseName)
    End Sub
  End Class

  Public Class Document
    Private ReadOnly _package As WordprocessingDocument

    Public Sub New(stream As IO.Stream)
      Dim copy As New IO.MemoryStream
      stream.CopyTo(copy)
      copy.Position = 0
      ' Only a .docx package opens here, read-only from an in-memory copy, whereas Aspose.Words
      ' also loads DOC, RTF and other formats.
      _package = WordprocessingDocument.Open(copy, False)
    End Sub

    ''' <summary>
    ''' In this stub the format argument is ignored and Save always writes HTML, unlike
    ''' Aspose.Words, which writes whatever format it is asked for.
    ''' </summary>
    Public Sub Save(fileName As String, format As SaveFormat)
      fileName = fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
      Dim folder As String = IO.Path.GetDirectoryName(fileName)
      Dim baseName As String = IO.Path.GetFileNameWithoutExtension(fileName)
      Dim pictures As Integer = 0
      Dim html As New Text.StringBuilder("<html><head><meta charset=""utf-8"" /></head><body>")
      For Each block As DocumentFormat.OpenXml.OpenXmlElement In _package.MainDocumentPart.Document.Body.ChildElements
        WriteBlock(html, block, folder, baseName, pictures)
      Next
      html.Append("</body></html>")
      IO.File.WriteAllText(fileName, html.ToString)
    End Sub

    Private Sub WriteBlock(html As Text.StringBuilder, block As DocumentFormat.OpenXml.OpenXmlElement, folder As String, baseName As String, ByRef pictures As Integer)
      If TypeOf block Is W.Paragraph Then
        html.Append("<p>")
        For Each run As W.Run In block.Descendants(Of W.Run)()
          Dim props As W.RunProperties = run.RunProperties
          Dim bold As Boolean = props IsNot Nothing AndAlso props.Bold IsNot Nothing
          Dim italic As Boolean = props IsNot Nothing AndAlso props.Italic IsNot Nothing
          html.Append("<span>" & If(bold, "<b>", "") & If(italic, "<i>", ""))
          For Each part As DocumentFormat.OpenXml.OpenXmlElement In run.ChildElements
            If TypeOf part Is W.Text Then html.Append(HttpUtility.HtmlEncode(part.InnerText))
            If TypeOf part Is W.Break Then html.Append("<br />")
            For Each blip As DocumentFormat.OpenXml.Drawing.Blip In part.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)()
              Dim image As ImagePart = CType(_package.MainDocumentPart.GetPartById(blip.Embed.Value), ImagePart)
              pictures += 1
              Dim name As String = baseName & "." & pictures.ToString("000") & IO.Path.GetExtension(image.Uri.OriginalString)
              Using source As IO.Stream = image.GetStream(), target As IO.Stream = IO.File.Create(IO.Path.Combine(folder, name))
                source.CopyTo(target)
              End Using
              html.Append("<img src=""" & name & """ />")
            Next
          Next
          html.Append(If(italic, "</i>", "") & If(bold, "</b>", "") & "</span>")
        Next
        html.Append("</p>")
      ElseIf TypeOf block Is W.Table Then
        html.Append("<table border=""1"">")
        For Each row As W.TableRow In block.Elements(Of W.TableRow)()
          html.Append("<tr>")
          For Each cell As W.TableCell In row.Elements(Of W.TableCell)()
            html.Append("<td>")
            For Each child As DocumentFormat.OpenXml.OpenXmlElement In cell.ChildElements
              WriteBlock(html, child, folder, baseName, pictures)
            Next
            html.Append("</td>")
          Next
          html.Append("</tr>")
        Next
        html.Append("</table>")
      End If
    End Sub
  End Class
End Namespace
