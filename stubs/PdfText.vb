' Part of the GemBox stand-ins (stubs/): lays rows of text out on PDF pages with PDFsharp, for their
' .pdf output and for the printer stand-in, which writes each print job as a PDF into
' <TEMP>/printed/<printer or "default">.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Friend Module PdfText
    Private Const Margin As Double = 36
    Private Const FontSize As Double = 9
    Private Const MaxColumnChars As Integer = 40

    ''' <summary>
    ''' Writes each row as one line, its cells in columns as wide as their longest text.
    ''' </summary>
    Friend Sub Write(fileName As String, rows As IList(Of String()))
        If GlobalFontSettings.FontResolver Is Nothing Then
            GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        End If
        Dim widths As New List(Of Integer)
        For Each row In rows
            For i = 0 To row.Length - 1
                If widths.Count <= i Then widths.Add(1)
                widths(i) = Math.Max(widths(i), Math.Min(row(i).Length, MaxColumnChars) + 2)
            Next
        Next
        Using doc As New PdfDocument()
            Dim font As New XFont("Courier New", FontSize)
            Dim charWidth As Double = FontSize * 0.6
            Dim page As PdfPage = Nothing
            Dim gfx As XGraphics = Nothing
            Dim y As Double = 0
            For Each row In rows
                If page Is Nothing OrElse y > page.Height.Point - Margin Then
                    If gfx IsNot Nothing Then gfx.Dispose()
                    page = doc.AddPage()
                    gfx = XGraphics.FromPdfPage(page)
                    y = Margin
                End If
                Dim x As Double = Margin
                For i = 0 To row.Length - 1
                    Dim text As String = row(i)
                    If text.Length > MaxColumnChars Then text = text.Substring(0, MaxColumnChars)
                    If text <> "" Then gfx.DrawString(text, font, XBrushes.Black, x, y)
                    x += widths(i) * charWidth
                Next
                y += FontSize * 1.4
            Next
            If gfx IsNot Nothing Then gfx.Dispose()
            If doc.PageCount = 0 Then doc.AddPage()
            Using output As Stream = File.Create(fileName)
                doc.Save(output)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new file name for a print job in the printed-jobs folder of the printer.
    ''' </summary>
    Friend Function PrintJob(printer As String) As String
        Dim temp As String = Environment.GetEnvironmentVariable("TEMP")
        If String.IsNullOrEmpty(temp) Then temp = Path.GetTempPath()
        If String.IsNullOrWhiteSpace(printer) Then printer = "default"
        For Each c In Path.GetInvalidFileNameChars().Concat({"\"c})
            printer = printer.Replace(c, "_"c)
        Next
        Dim folder As String = Path.Combine(temp, "printed", printer)
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, DateTime.Now.ToString("yyMMdd-HHmmss-fffffff") & ".pdf")
    End Function
End Module
