Imports System.Threading.Tasks
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Each test runs jalveRia on a script given after *FP=, or calls its routines in this process. The
''' documents it fills are built with OpenXml from lines of runs and compared by the text of their
''' paragraphs.
''' </summary>
Public Class ApiWordTests
    ''' <summary>
    ''' A .docx with one paragraph a line; each line's parts become runs of their own.
    ''' </summary>
    Friend Shared Function Template(run As Run, name As String, ParamArray lines As String()()) As String
        ' Space Preserve keeps the leading and trailing spaces of each run, so text that is split
        ' over runs joins back exactly.
        Dim file As String = Path.Combine(run.Folder, name)
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(lines.Select(
                Function(parts) New W.Paragraph(parts.Select(Function(t) New W.Run(New W.Text(t) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve}))))))
        End Using
        Return file
    End Function

    ''' <summary>
    ''' InnerText joins a paragraph's runs, so a placeholder split over two runs still compares as
    ''' one string.
    ''' </summary>
    Friend Shared Function Paragraphs(file As String) As String()
        Using doc = WordprocessingDocument.Open(file, False)
            Return doc.MainDocumentPart.Document.Body.Elements(Of W.Paragraph)().Select(Function(p) p.InnerText).ToArray()
        End Using
    End Function

    Private Shared Function Carta(run As Run) As String
        ' &pedido& is split over two runs, so a fill must match a placeholder across run
        ' boundaries.
        Return Template(run, "carta.docx", {"Estimado/a &nombre&:"}, {"Pedido &ped", "ido& del &fecha&."})
    End Function

    ''' <summary>
    ''' The module's own routines run in this process with the folders of run.
    ''' </summary>
    Private Shared Sub UseFolders(run As Run)
        ' Both spellings of the variable are set, since environment names are case-sensitive here.
        ' The current folder is set so that relative paths resolve within the run.
        Environment.SetEnvironmentVariable("TEMP", run.Temp)
        Environment.SetEnvironmentVariable("temp", run.Temp)
        Environment.SetEnvironmentVariable("appdata", run.AppData)
        Environment.CurrentDirectory = run.Folder
    End Sub

    <Fact>
    Public Sub RunsAWordScriptIntoADocument()
        Dim run As New Run()
        ' open loads the template and new starts a document from it. Each move replaces &name&
        ' with its value, saveas writes to the folder and file given, and endapi ends the script.
        Dim script = run.Write("carta.txt",
            $"open,visible,{Run.Win(Carta(run))}",
            "new",
            "move,nombre,Ana Ejemplo",
            "move,pedido,1107",
            "move,fecha,15-12-2026",
            $"saveas,{Run.Win(run.Folder)},carta-ana.docx",
            "endapi")

        Assert.Equal(0, run.Start("jalveRia", "*FP=" & Run.Win(script)))

        ' The split &pedido& was filled like the whole placeholders.
        Assert.Equal({"Estimado/a Ana Ejemplo:", "Pedido 1107 del 15-12-2026."}, Paragraphs(Path.Combine(run.Folder, "carta-ana.docx")))
    End Sub

    <Fact>
    Public Sub StartReadsItsIniCopiesTheOldOneAndLogsTheEnd()
        Dim run As New Run()
        ' An old cpisplw.ini is written with an [ApiWord] section; the start moves it to
        ' jalveRia.ini and removes it.
        run.Write("appdata/drarotix/cpisplw.ini", "[ApiWord]", "Options=*OpenCopy")
        Dim template = Carta(run)
        Dim script = run.Write("copia.txt",
            $"open,visible,{Run.Win(template)}",
            "new",
            "move,nombre,Copia",
            $"saveas,{Run.Win(run.Folder)},copia.docx",
            "endapi")

        Assert.Equal(0, run.Start("jalveRia", "*FP=" & Run.Win(script)))

        Assert.False(IO.File.Exists(Path.Combine(run.AppData, "drarotix", "cpisplw.ini")))
        Assert.Contains("Options=*OpenCopy", IO.File.ReadAllText(Path.Combine(run.AppData, "drarotix", "jalveRia.ini")))
        Dim log = IO.File.ReadAllText(Path.Combine(run.Temp, $"jalveRia-{Now:yy}.log"))
        Assert.Contains("old ini copy to", log)
        ' The end line gives the elapsed seconds, the working copy named apiWord_w_...docx in Temp
        ' that *OpenCopy makes, and the script name.
        Assert.Matches("end [0-9.,]+s  d:apiWord_w_[0-9_]+\.docx  scr:copia\.txt", log)
        ' The copy is filled and removed; the template stays as it was.
        Assert.Equal("Estimado/a Copia:", Paragraphs(Path.Combine(run.Folder, "copia.docx"))(0))
        Assert.Equal("Estimado/a &nombre&:", Paragraphs(template)(0))
        Assert.Empty(Directory.GetFiles(run.Temp, "apiWord_w_*"))
    End Sub

    <Fact>
    Public Sub FormatsVariablesAndSeveralDocuments()
        Dim run As New Run()
        ' move+ writes its value and keeps the placeholder, so the next move is added after it
        ' with a space ("Ana Ejemplo"). movefmn with *nd2 takes the last two digits as decimals:
        ' 110750 becomes 1107.5, shown as #,##0.00 in the current culture. *ucase capitals the
        ' text after &&D8&& becomes yyyyMMdd. A name without an extension, or with .doc, is saved
        ' as .docx. *user saves in HOME. sello* gets the date and ends in _4, the fourth new
        ' document.
        Dim script = run.Write("formatos.txt",
            $"open,visible,{Run.Win(Carta(run))}",
            "movemode,1",
            "new",
            "move+,nombre,Ana",
            "move,nombre,Ejemplo",
            "movefmn,pedido,*nd2,110750",
            "movefmt,fecha,*ucase,hoy &&D8&&",
            "pause,un momento",
            "wait,1",
            $"saveas,{Run.Win(run.Folder)},ana",
            "new",
            "movefmt,nombre,*alfa,luis muestra",
            $"saveas,{Run.Win(run.Folder)}\luis.doc",
            "new",
            "saveas,*user,mio",
            "new",
            $"saveas,{Run.Win(run.Folder)},sello*",
            "+endm",
            "endapi")

        Using p = run.Launch("jalveRia", "*FP=" & Run.Win(script))
            ' This answers the box shown by pause.
            Run.Keys("^jalveRia$", "Return")
            Assert.Equal(0, Run.Ends(p))
        End Using

        ' *alfa capitalises each word, as luis.docx shows.
        Assert.Equal({"Estimado/a Ana Ejemplo:", $"Pedido {1107.5:#,##0.00} del HOY {Now:yyyyMMdd}."}, Paragraphs(Path.Combine(run.Folder, "ana.docx")))
        Assert.Equal("Estimado/a Luis Muestra:", Paragraphs(Path.Combine(run.Folder, "luis.docx"))(0))
        Assert.True(IO.File.Exists(Path.Combine(run.Home, "mio.docx")))
        Assert.Single(Directory.GetFiles(run.Folder, $"sello{Now:yyMMdd}_*_4.docx"))
    End Sub

    <Fact>
    Public Sub PrintsMailsAndDeletes()
        Dim run As New Run()
        ' The first document is printed to laser and sent as a .docx attachment. The second is
        ' saved as a PDF in directpdf mode, printed that way and mailed as the PDF. The third is
        ' mailed with no attachment, saved and then deleted by delete,yes.
        Dim script = run.Write("envio.txt",
            $"open,visible,{Run.Win(Carta(run))}",
            "new",
            "move,nombre,Luis",
            "print,yes,1,1,laser,duplexv,default,duplex3",
            "emailword,luis@example.com,Su carta",
            $"saveas,{Run.Win(run.Folder)},luis.docx",
            "new",
            "move,nombre,Ana",
            $"savepdf,{Run.Win(run.Folder)},carta.pdf,directpdf",
            "print,yes,1,1,directpdf",
            "emailpdf,ana@example.com,Su carta,,Adjunta",
            $"saveas,{Run.Win(run.Folder)},carta.docx",
            "new",
            "email,eva@example.com,Sin adjunto",
            $"saveas,{Run.Win(run.Folder)},eva.docx",
            "delete,yes",
            "endapi")

        ' The child process takes the environment at launch, so PRINTERS can be cleared in this
        ' process right after.
        Environment.SetEnvironmentVariable("PRINTERS", "laser oficina")
        Using p = run.Launch("jalveRia", "*FP=" & Run.Win(script))
            Environment.SetEnvironmentVariable("PRINTERS", Nothing)
            ' A new document after a printer was named is still marked pending.
            Run.Keys("^jalveRia$", "Return")
            Run.Keys("^jalveRia$", "Return")
            Assert.Equal(0, Run.Ends(p))
        End Using

        ' Only the laser print leaves a job; the directpdf print adds none there.
        Assert.Single(Directory.GetFiles(Path.Combine(run.Temp, "printed", "laser")))
        Assert.Contains("/n laser", IO.File.ReadAllText(Path.Combine(run.Temp, "rundll32.log")))
        ' The duplex3 setting with the printer is logged twice.
        Assert.Equal({"3,laser", "3,laser"}, IO.File.ReadAllLines(Path.Combine(run.Temp, "duplex.log")))
        Assert.StartsWith("%PDF", IO.File.ReadAllText(Path.Combine(run.Folder, "carta.pdf")))
        Assert.True(IO.File.Exists(Path.Combine(run.Folder, "carta.docx")))
        Assert.False(IO.File.Exists(Path.Combine(run.Folder, "eva.docx")))
        ' Each mail gets its own outbox folder; sorted by name, they are in the script's order.
        Dim messages = Directory.GetDirectories(Path.Combine(run.Temp, "outbox")).OrderBy(Function(d) d).ToArray()
        Assert.Equal(3, messages.Length)
        Assert.Contains("D1=luis@example.com", IO.File.ReadAllText(Path.Combine(messages(0), "message.txt")))
        Assert.Equal("Estimado/a Luis:", Paragraphs(Path.Combine(messages(0), "luis.docx"))(0))
        Assert.True(IO.File.Exists(Path.Combine(messages(1), "carta.pdf")))
        ' A plain email leaves only message.txt, with no attachment.
        Assert.Equal({"message.txt"}, Directory.GetFiles(messages(2)).Select(Function(f) Path.GetFileName(f)))

        ' A savepdf without a mode writes its PDF at the print, in place of a printed copy.
        Assert.Equal(0, run.Start("jalveRia", "*FP=" & Run.Win(run.Write("pdf.txt",
            $"open,visible,{Run.Win(Carta(run))}", "new", $"savepdf,{Run.Win(run.Folder)},auto.pdf", "print,yes",
            $"saveas,{Run.Win(run.Folder)},auto.docx", "endapi"))))
        Assert.StartsWith("%PDF", IO.File.ReadAllText(Path.Combine(run.Folder, "auto.pdf")))
        ' No printed/default folder means no job was printed.
        Assert.False(Directory.Exists(Path.Combine(run.Temp, "printed", "default")))
    End Sub

    <Fact>
    Public Sub HarmlessMistakesAreReported()
        Dim run As New Run()
        ' A template that does not exist gives an error box and an "ERROR OPEN" line in the year
        ' log.
        Dim script = run.Write("falta.txt", $"open,visible,{Run.Win(run.Folder)}\falta.docx", "new", "endapi")
        Using p = run.Launch("jalveRia", "*FP=" & Run.Win(script))
            Run.Keys("^ERROR - ", "Escape")
            Assert.Equal(0, Run.Ends(p))
        End Using
        Assert.Contains("ERROR OPEN", IO.File.ReadAllText(Path.Combine(run.Temp, $"jalveRia-{Now:yy}.log")))

        UseFolders(run)
        Dim template = Carta(run)
        Dim locked = run.Write("bloqueo.txt", $"open,visible,{Run.Win(template)}", "new", "move,nombre,X", $"saveas,{Run.Win(run.Folder)},x.docx", "endapi")
        ' The template is held with FileShare.None so that the program cannot open it. UpdateWord
        ' runs on this thread and waits on its box, so the key is sent from another task.
        Using holder As New FileStream(template, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim answer = Task.Run(Sub() Run.Keys("^jalveRia$", "Return"))
            jalveRia.jalveRia.UpdateWord(Run.Win(locked))
            answer.Wait()
        End Using
        ' With the template locked, nothing gets saved.
        Assert.False(IO.File.Exists(Path.Combine(run.Folder, "x.docx")))

        Dim refused = Task.Run(Sub() Run.Keys("^ERROR - ", "Escape"))
        ' Mailing a file that does not exist shows an error box, writes to the error log and
        ' creates no outbox.
        jalveRia.jalveRia.SendMail(Run.Win(Path.Combine(run.Folder, "falta.pdf")))
        refused.Wait()
        Assert.Contains("ERROR: E-Mail File", IO.File.ReadAllText(Path.Combine(run.Temp, $"jalveRia-{Now:yy}-error.log")))
        Assert.False(Directory.Exists(Path.Combine(run.Temp, "outbox")))
    End Sub

    <Fact>
    Public Sub PruebaWritesAHelloWorldDocument()
        Dim run As New Run()
        UseFolders(run)
        jalveRia.jalveRia.Prueba()
        ' Single also checks that exactly one such document was written.
        Dim written = Directory.GetFiles(run.Temp, "jalveRia-HelloWorld-*.docx").Single()
        Assert.StartsWith("Hello World! ", Paragraphs(written)(0))
    End Sub

    <Fact>
    Public Sub WordOpenSaveAndCloseCheckTheirArguments()
        Dim run As New Run()
        UseFolders(run)
        Dim template = Run.Win(Carta(run))
        ' vsWord is shared module state, so it is closed first in case an earlier test left it
        ' open. Save before Open then fails with the "not instantiated" message.
        jalveRia.drarotixModWord.drarotixWordClose()
        Assert.Equal("Word No instanciado drarotixWordOpen()",
                     Assert.Throws(Of ArgumentException)(Sub() jalveRia.drarotixModWord.drarotixWordSave(template)).Message)
        Assert.Equal("falta path fichero",
                     Assert.Throws(Of ArgumentException)(Sub() jalveRia.drarotixModWord.drarotixWordOpen("carta.docx")).Message)
        Assert.Throws(Of ArgumentException)(Sub() jalveRia.drarotixModWord.drarotixWordOpen(template & "x"))

        jalveRia.drarotixModWord.drarotixWordOpen(template)
        jalveRia.drarotixModWord.drarotixWordSave(Run.Win(Path.Combine(run.Folder, "copia.docx")))
        jalveRia.drarotixModWord.drarotixWordClose()

        Assert.Equal(Paragraphs(Carta(run)), Paragraphs(Path.Combine(run.Folder, "copia.docx")))
        ' Close clears vsWord.
        Assert.Null(jalveRia.drarotixModWord.vsWord)
    End Sub

    <Fact>
    Public Sub SpoolLinesBecomeAScriptThatFillsTheDocument()
        Dim run As New Run()
        UseFolders(run)
        ' Sets the shared fields by hand. For each field, fldLin1 to fldLin2 are the lines read,
        ' fldPos is the starting column and fldOff the length. Field 1 takes 10 characters from
        ' column 1 of "Ana       resto", which gives Ana once trimmed. Field 2 takes 4 from column
        ' 5 of "Ped:1107", which gives 1107.
        jalveRia.jalveRia.appDir = Run.Win(Path.Combine(run.AppData, "drarotix"))
        jalveRia.jalveRia.numFld = 3
        jalveRia.jalveRia.AutoSize = 3
        jalveRia.jalveRia.fldName(1) = "nombre" : jalveRia.jalveRia.fldLin1(1) = 1 : jalveRia.jalveRia.fldLin2(1) = 1
        jalveRia.jalveRia.fldPos(1) = 1 : jalveRia.jalveRia.fldOff(1) = 10
        jalveRia.jalveRia.fldName(2) = "pedido" : jalveRia.jalveRia.fldLin1(2) = 2 : jalveRia.jalveRia.fldLin2(2) = 2
        jalveRia.jalveRia.fldPos(2) = 5 : jalveRia.jalveRia.fldOff(2) = 4
        jalveRia.jalveRia.fldName(3) = "fax0" : jalveRia.jalveRia.fldLin1(3) = 3 : jalveRia.jalveRia.fldLin2(3) = 3
        ' fax0 takes up to 20 characters from column 5, "91-555.12 34", which LimpiaFax turns into
        ' 91-555-1234.
        jalveRia.jalveRia.fldPos(3) = 5 : jalveRia.jalveRia.fldOff(3) = 20
        ' CreaScript writes SplToAPI.@xt in appDir, starting with +STARTM; each TrataLinea then
        ' adds a Move for the field its line holds.
        jalveRia.jalveRia.CreaScript()
        jalveRia.jalveRia.TrataLinea(1, 1, "Ana       resto", "1")
        jalveRia.jalveRia.TrataLinea(1, 2, "Ped:1107", "1")
        ' LimpiaFax shows the number in a box of its own before it cleans it.
        Dim answer = Task.Run(Sub() Run.Keys("^jalveRia$", "Return"))
        jalveRia.jalveRia.TrataLinea(1, 3, "Fax:91-555.12 34", "1")
        answer.Wait()

        ' Nothing in this part closes the script, so it is read as it stands, and run from a copy.
        Dim lines As String()
        Using cat = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("cat", Path.Combine(run.AppData, "drarotix", "SplToAPI.@xt")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            lines = cat.StandardOutput.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
        End Using
        Assert.Contains("+STARTM,,,,NOAUTO", lines)
        ' The empty last item comes from the final line break.
        Assert.Equal({"New", "Move,nombre,Ana", "Move,pedido,1107", "Move,fax0,91-555-1234", ""}, lines.SkipWhile(Function(l) l <> "New"))
        Dim linea As String = "total &!pedido"
        ' CambiaVar changes linea in place, putting the value of field pedido in place of
        ' &!pedido.
        jalveRia.jalveRia.CambiaVar(linea)
        Assert.Equal("total 1107", linea)

        ' The spool script gets a saveas and an endapi added, since it has neither.
        Dim script = run.Write("spool.@xt", lines.Concat({$"saveas,{Run.Win(run.Folder)},spool.docx", "endapi"}).ToArray())
        jalveRia.jalveRia.docbase = Run.Win(Carta(run))
        jalveRia.jalveRia.UpdateWord(Run.Win(script))
        ' &fecha& stays, since no field fills it.
        Assert.Equal({"Estimado/a Ana:", "Pedido 1107 del &fecha&."}, Paragraphs(Path.Combine(run.Folder, "spool.docx")))
    End Sub

    <Fact>
    Public Sub NoAddLogAppendsOneLine()
        Dim run As New Run()
        Dim file = Path.Combine(run.Temp, "nolog.txt")
        ' The line feed is joined as " - ", so each call adds exactly one line, after a four-digit
        ' stamp and the time.
        jalveRia.jalveRia.noAddLog("uno" & vbLf & "dos", file)
        jalveRia.jalveRia.noAddLog("tres", file)
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal(2, lines.Length)
        Assert.Matches("^\d{4} \d\d:\d\d:\d\d uno - dos$", lines(0))
        Assert.Matches("^\d{4} \d\d:\d\d:\d\d tres$", lines(1))
    End Sub

    <Fact>
    Public Sub ModuleRoutinesSplitFieldsTellTimesPlayNotesAndMakeTheIniFolder()
        Dim run As New Run()
        UseFolders(run)
        ' The copy of the module in jalveRia gives the same results as the one in dorsaNex.
        Assert.Equal(3, jalveRia.drarotixModGen.drarotixSplit("a,'b,c',d"))
        Assert.Equal({"a", "'b" & Chr(130) & "c'", "d"}, jalveRia.drarotixModGen.drarotixArray)
        jalveRia.drarotixModGen.drarotixVsAwk("a;b;c", ";")
        Assert.Equal(3, jalveRia.drarotixModGen.vsAwk1_n)
        Assert.Equal("c", jalveRia.drarotixModGen.vsAwk1_F(3))
        Assert.Equal("10 d 1 h 2 m", jalveRia.drarotixModGen.formatSegundos(10 * 86400 + 3720))
        Assert.Equal("11 dias, 1 hora, 2 minutos", jalveRia.drarotixModGen.formatSegundos(11 * 86400 + 3720, False))
        jalveRia.drarotixModGen.drarotixBeep("si/10")

        ' A fresh appdata folder makes GetIniFile create both the folder and jalveRia.ini.
        Environment.SetEnvironmentVariable("appdata", Path.Combine(run.Folder, "nuevo"))
        jalveRia.drarotixModGen.GetIniFile("jalveRia")
        Assert.Contains("CrtDate=", IO.File.ReadAllText(Path.Combine(run.Folder, "nuevo", "drarotix", "jalveRia.ini")))
    End Sub
End Class
