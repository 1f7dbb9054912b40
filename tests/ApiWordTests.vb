Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class ApiWordTests
    ''' <summary>
    ''' A .docx with one paragraph a line; each line's parts become runs of their own.
    ''' </summary>
    Friend Shared Function Template(run As Run, name As String, ParamArray lines As String()()) As String
        Dim file As String = Path.Combine(run.Folder, name)
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(lines.Select(
                Function(parts) New W.Paragraph(parts.Select(Function(t) New W.Run(New W.Text(t) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve}))))))
        End Using
        Return file
    End Function

    Friend Shared Function Paragraphs(file As String) As String()
        Using doc = WordprocessingDocument.Open(file, False)
            Return doc.MainDocumentPart.Document.Body.Elements(Of W.Paragraph)().Select(Function(p) p.InnerText).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub RunsAWordScriptIntoADocument()
        Dim run As New Run()
        Dim template = ApiWordTests.Template(run, "carta.docx", {"Estimado/a &nombre&:"}, {"Pedido &ped", "ido& del &fecha&."})
        Dim script = run.Write("carta.txt",
            $"open,visible,{Run.Win(template)}",
            "new",
            "move,nombre,Ana Ejemplo",
            "move,pedido,1107",
            "move,fecha,15-12-2026",
            $"saveas,{Run.Win(run.Folder)},carta-ana.docx",
            "endapi")

        Assert.Equal(0, run.Start("jalveRia", "*FP=" & Run.Win(script)))

        Assert.Equal({"Estimado/a Ana Ejemplo:", "Pedido 1107 del 15-12-2026."}, Paragraphs(Path.Combine(run.Folder, "carta-ana.docx")))
    End Sub
End Class
