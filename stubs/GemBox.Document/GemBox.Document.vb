' Stand-in for the GemBox.Document library, which no registry here serves: only the types and
' members that apiWord (jalveRia, drarotixModWord) calls, doing the work with DocumentFormat.OpenXml
' (.docx) and PDFsharp (.pdf). Print is a stand-in for the printer. It does no licensing of its own.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public NotInheritable Class ComponentInfo
    Public Shared Sub SetLicense(serialKey As String)
    End Sub
End Class

''' <summary>
''' A .docx package held in memory until Save.
''' </summary>
Public Class DocumentModel
    Private ReadOnly package As WordprocessingDocument

    Public ReadOnly Property Sections As New SectionCollection()

    Public Sub New()
        package = WordprocessingDocument.Create(New MemoryStream(), WordprocessingDocumentType.Document)
        package.AddMainDocumentPart().Document = New W.Document(New W.Body())
    End Sub

    Private Sub New(package As WordprocessingDocument)
        Me.package = package
        Dim count As Integer = System.Math.Max(1, Body.Descendants(Of W.SectionProperties)().Count())
        For i = 1 To count
            Sections.Add(New Section(Me))
        Next
    End Sub

    Public Shared Function Load(fileName As String) As DocumentModel
        Dim content As New MemoryStream()
        Dim bytes As Byte() = File.ReadAllBytes(fileName)
        content.Write(bytes, 0, bytes.Length)
        Return New DocumentModel(WordprocessingDocument.Open(content, True))
    End Function

    Friend ReadOnly Property Body As W.Body
        Get
            Return package.MainDocumentPart.Document.Body
        End Get
    End Property

    ''' <summary>
    ''' The whole document: its body, headers and footers.
    ''' </summary>
    Public ReadOnly Property Content As ContentRange
        Get
            Dim part = package.MainDocumentPart
            Dim roots As New List(Of OpenXmlElement) From {Body}
            roots.AddRange(part.HeaderParts.Select(Function(h) CType(h.Header, OpenXmlElement)))
            roots.AddRange(part.FooterParts.Select(Function(f) CType(f.Footer, OpenXmlElement)))
            Return New ContentRange(roots)
        End Get
    End Property

    ''' <summary>
    ''' The format follows the extension: .pdf writes the paragraphs as text, anything else .docx.
    ''' </summary>
    Public Sub Save(fileName As String)
        If Path.GetExtension(fileName).ToLower = ".pdf" Then
            PdfText.Write(fileName, ParagraphText())
        Else
            Using output As New MemoryStream()
                package.Clone(output).Dispose()
                File.WriteAllBytes(fileName, output.ToArray())
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Printer stand-in: the job is written as a PDF into the printed-jobs folder of the printer.
    ''' </summary>
    Public Sub Print(Optional printerName As String = "")
        PdfText.Write(PdfText.PrintJob(printerName), ParagraphText())
    End Sub

    Private Function ParagraphText() As IList(Of String())
        Return Body.Descendants(Of W.Paragraph)().Select(Function(p) {p.InnerText}).ToList()
    End Function
End Class

Public Class SectionCollection
    Private ReadOnly items As New List(Of Section)

    Public Sub Add(section As Section)
        items.Add(section)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return items.Count
        End Get
    End Property
End Class

Public Class Section
    Public ReadOnly Property Blocks As BlockCollection

    Public Sub New(document As DocumentModel)
        Blocks = New BlockCollection(document)
    End Sub
End Class

''' <summary>
''' Blocks go at the end of the document body.
''' </summary>
Public Class BlockCollection
    Private ReadOnly document As DocumentModel

    Friend Sub New(document As DocumentModel)
        Me.document = document
    End Sub

    Public Sub Add(paragraph As Paragraph)
        document.Body.Append(paragraph.Element)
    End Sub
End Class

Public Class Paragraph
    Friend ReadOnly Element As New W.Paragraph()

    Public ReadOnly Property Inlines As InlineCollection

    Public Sub New(document As DocumentModel)
        Inlines = New InlineCollection(Element)
    End Sub
End Class

Public Class InlineCollection
    Private ReadOnly paragraph As W.Paragraph

    Friend Sub New(paragraph As W.Paragraph)
        Me.paragraph = paragraph
    End Sub

    Public Sub Add(run As Run)
        paragraph.Append(run.Element)
    End Sub
End Class

Public Class Run
    Friend ReadOnly Element As W.Run

    Public Sub New(document As DocumentModel, text As String)
        Element = New W.Run(New W.Text(text) With {.Space = SpaceProcessingModeValues.Preserve})
    End Sub
End Class

''' <summary>
''' Either whole parts of a document, to search, or one found stretch of a paragraph's text, which
''' may run across several runs, to replace.
''' </summary>
Public Class ContentRange
    Private ReadOnly roots As IList(Of OpenXmlElement)
    Private ReadOnly texts As IList(Of W.Text)
    Private ReadOnly start As Integer
    Private ReadOnly length As Integer

    Friend Sub New(roots As IList(Of OpenXmlElement))
        Me.roots = roots
    End Sub

    Private Sub New(texts As IList(Of W.Text), start As Integer, length As Integer)
        Me.texts = texts
        Me.start = start
        Me.length = length
    End Sub

    ''' <summary>
    ''' Each occurrence of text, within a paragraph; the later ones of a paragraph come first, so
    ''' that replacing one leaves the places of the others as found.
    ''' </summary>
    Public Function Find(text As String) As IEnumerable(Of ContentRange)
        Dim found As New List(Of ContentRange)
        For Each paragraph In roots.SelectMany(Function(r) r.Descendants(Of W.Paragraph)())
            Dim paragraphTexts As IList(Of W.Text) = paragraph.Descendants(Of W.Text)().ToList()
            Dim whole As String = String.Concat(paragraphTexts.Select(Function(t) t.Text))
            Dim matches As New List(Of ContentRange)
            Dim at As Integer = whole.IndexOf(text, StringComparison.Ordinal)
            While text <> "" AndAlso at >= 0
                matches.Insert(0, New ContentRange(paragraphTexts, at, text.Length))
                at = whole.IndexOf(text, at + text.Length, StringComparison.Ordinal)
            End While
            found.AddRange(matches)
        Next
        Return found
    End Function

    ''' <summary>
    ''' Replaces the found text: the first run it touches takes the new text, the others lose their
    ''' part of it.
    ''' </summary>
    Public Sub LoadText(text As String)
        Dim offset As Integer = 0
        Dim placed As Boolean = False
        For Each node In texts
            Dim nodeStart As Integer = offset
            Dim nodeText As String = node.Text
            offset += nodeText.Length
            Dim from As Integer = System.Math.Max(start, nodeStart) - nodeStart
            Dim upTo As Integer = System.Math.Min(start + length, offset) - nodeStart
            If upTo <= from Then Continue For
            node.Text = nodeText.Substring(0, from) & If(placed, "", text) & nodeText.Substring(upTo)
            node.Space = SpaceProcessingModeValues.Preserve
            placed = True
        Next
    End Sub
End Class
