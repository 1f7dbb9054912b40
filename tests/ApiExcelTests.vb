Imports ClosedXML.Excel

''' <summary>
''' Each test drives dorsaNex as a separate process, either through a script file passed as its
''' argument or through keys and clicks on its windows, and then reads what it saved with ClosedXML;
''' the last two tests call the program's form and module routines inside this process instead.
''' </summary>
Public Class ApiExcelTests
    ''' <summary>
    ''' Opens the saved workbook afresh and returns its first sheet, so the assertions check what is
    ''' on disk and not anything the program still holds.
    ''' </summary>
    Private Shared Function Book(file As String) As IXLWorksheet
        Return New XLWorkbook(file).Worksheet(1)
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for a file that a stand-in writes.
    ''' </summary>
    Friend Shared Function WaitText(file As String) As String
        ' 100 tries with 100 ms between them give the ten seconds; the file is read as soon as it
        ' exists.
        For i = 1 To 100
            If IO.File.Exists(file) Then Return IO.File.ReadAllText(file)
            Threading.Thread.Sleep(100)
        Next
        ' Assert.Fail throws, so the Return after it is never reached.
        Assert.Fail("no " & file)
        Return Nothing
    End Function

    <Fact>
    Public Sub RunsAScriptIntoAWorkbook()
        Dim run As New Run()
        ' A script starts with the miniexcel-script line, and the HarmlessMistakes test shows that
        ' a file without it is refused. The *new in open makes a new book named book in Temp. The
        ' datatype codes go one per column, so column A has none, B gets d and C gets A. moverowh
        ' writes the header row and moverow writes semicolon-separated values from the given row
        ' and column.
        Dim script = run.Write("book.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},book",
            "datatype,;d;A",
            "moverowh,1,1,codigo;importe;nombre",
            "moverow,2,1,1;12.5;Ana",
            "moverow,3,1,2;7.25;Luis",
            "close")

        ' Start waits for the program to end by itself; 0 is its exit code after a clean run, and
        ' the script path is handed over with backslashes.
        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "book.xlsx"))
        Assert.Equal("codigo", sheet.Cell("A1").GetString())
        Assert.Equal("nombre", sheet.Cell("C1").GetString())
        ' Column A has no datatype, yet "1" is stored as a number.
        Assert.Equal(1.0, sheet.Cell("A2").GetDouble())
        Assert.Equal(12.5, sheet.Cell("B2").GetDouble())
        ' The d code gives two decimals with negatives in red.
        Assert.Equal("0.00;[Red]-0.00", sheet.Cell("B2").Style.NumberFormat.Format)
        Assert.Equal("Luis", sheet.Cell("C3").GetString())
        Dim saved As String = Run.Win(Path.Combine(run.Temp, "book.xlsx"))
        ' The saved path, in backslash form, is recorded as xlsFile in coprPDF.ini under
        ' appdata/drarotix.
        Assert.Contains("xlsFile=" & saved, IO.File.ReadAllText(Path.Combine(run.AppData, "drarotix", "coprPDF.ini")))
        ' The year log takes its name from the two-digit year. "7lin" matches the seven lines
        ' written to the script.
        Assert.Contains("script: (miniexcel) book.txt (7lin) - file: " & saved, IO.File.ReadAllText(Path.Combine(run.Temp, $"dorsaNex-{Now:yy}.log")))
        ' The end log carries counts and the saved path. Cells:9 is the three rows of three values
        ' that were written.
        Assert.Contains("Rows:2  Cols:2  Cells:9 f:" & saved, IO.File.ReadAllText(Path.Combine(run.Temp, "dorsaNex-end.log")))

        ' Without *new the book is loaded and kept; an untyped value may have a decimal comma.
        Assert.Equal(0, run.Start("dorsaNex", Run.Win(run.Write("more.txt",
            "miniexcel-script", $"open,,,{Run.Win(run.Temp)},book", "moverow,4,1,3;12,5", "close"))))
        sheet = Book(Path.Combine(run.Temp, "book.xlsx"))
        Assert.Equal("Luis", sheet.Cell("C3").GetString())
        ' Row 4 gets 3 in A4 and "12,5" in B4. Column B has no datatype in this second script, so
        ' the comma is read as a decimal point and gives 12.5.
        Assert.Equal(12.5, sheet.Cell("B4").GetDouble())
    End Sub

    <Fact>
    Public Sub StartsWithATestButtonThatWritesTheSampleBook()
        Dim run As New Run()
        ' Without a script, the main window opens and waits for the user.
        Using p = run.Launch("dorsaNex")
            ' Title patterns are regular expressions. The click lands at 225, 88 inside the main
            ' window, where the test expects its test button.
            Run.Click("^drarotix AlmeTo$", 225, 88)
            Run.Keys("^dorsaNex$", "Return")
            ' Mono cannot open a document with the shell, and says so.
            Run.Keys("^ERROR - ", "Escape")
            ' The program does not end by itself after these boxes, so the test ends it once the
            ' sample book has been written.
            p.Kill()
        End Using

        ' The sample book goes to the HOME folder, not to Temp.
        Dim sheet = Book(Path.Combine(run.Home, "drarotixExcelMiniGen.xlsx"))
        Assert.StartsWith("Generado por drarotixExcelMiniGen", sheet.Cell("A1").GetString())
        Assert.Equal("codigo", sheet.Cell("B4").GetString())
        Assert.Equal(1234.56, sheet.Cell("D5").GetDouble())
    End Sub

    <Fact>
    Public Sub AboutBoxYesShowsTheDetailsInNotepad()
        Dim run As New Run()
        Using p = run.Launch("dorsaNex")
            ' A click at 400, 40 opens the About box.
            Run.Click("^drarotix AlmeTo$", 400, 40)
            ' shift+Tab moves the focus from the default button to Yes before Return presses it.
            Run.Keys("^About", "shift+Tab", "Return")
            ' notepad.log in Temp holds the path that the program asked notepad to show.
            Dim shown As String = WaitText(Path.Combine(run.Temp, "notepad.log")).Trim()
            p.Kill()
            Assert.EndsWith("dorsaNex.exe_about_drarotix.txt", shown)
            ' That path comes in backslash form and is turned back into slashes to be read here;
            ' the details file holds a tab-separated pName line.
            Assert.Contains("pName:" & vbTab & "dorsaNex", IO.File.ReadAllText(shown.Replace("\", "/")))
        End Using
    End Sub

    <Fact>
    Public Sub RunsAnXtScriptWithQuotedAndSeveralValues()
        Dim run As New Run()
        ' An .@xt script may start with +STARTM in place of the miniexcel-script line. A plain
        ' move spreads comma-separated values over the next columns, while move1 keeps them in one
        ' cell. crttx names the cell of the last move (B4), so the later move with *NAMETX writes
        ' aqui back there, after A5 was written, and replaces y. "close, * pdf" also writes a PDF.
        Dim script = run.Write("book.@xt",
            "+STARTM,,,,NOAUTO",
            "spltrim,3",
            $"open,,*new,{Run.Win(run.Temp)},xt",
            "move,1,1,'Nombre, Apellido'",
            "move,2,1,uno,dos,tres",
            "move1,3,1,a,b,c",
            "move,4,2,y",
            "crttx,marca",
            "move,5,1,lejos",
            "move,*NAMETX,marca,aqui",
            "close, * pdf")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "xt.xlsx"))
        ' The comma inside quotes stays as its placeholder.
        Assert.Equal("Nombre" & Chr(130) & " Apellido", sheet.Cell("A1").GetString())
        ' "uno,dos,tres" from row 2, column 1 fills A2, B2 and C2.
        Assert.Equal({"uno", "dos", "tres"}, {"A2", "B2", "C2"}.Select(Function(a) sheet.Cell(a).GetString()))
        Assert.Equal("a,b,c", sheet.Cell("A3").GetString())
        Assert.Equal("aqui", sheet.Cell("B4").GetString())
        Assert.Equal("lejos", sheet.Cell("A5").GetString())
        ' After spltrim,3, the sheet view is expected to be split at row 4.
        Assert.Equal(4, sheet.SheetView.SplitRow)
        Assert.StartsWith("%PDF", IO.File.ReadAllText(Path.Combine(run.Temp, "xt.pdf")))
    End Sub

    <Fact>
    Public Sub XwNoFindsTheScriptByName()
        Dim run As New Run()
        ' Builds a four-line script that writes its own name into A1 and saves a book of that name
        ' in Temp.
        Dim lines = Function(name As String) {"miniexcel-script", $"open,,*new,{Run.Win(run.Temp)},{name}", "move,1,1," & name, "close"}
        run.Write("appdata/drarotix/plain.@xt", lines("plain"))
        run.Write("temp/tmp.@xt", lines("tmp"))
        ' With *XW=NO the argument is a script name rather than a path; plain is found in
        ' appdata/drarotix.
        Assert.Equal(0, run.Start("dorsaNex", "plain", "*XW=NO"))
        ' *TMP makes the search look in Temp, where tmp.@xt was written.
        Assert.Equal(0, run.Start("dorsaNex", "tmp", "*XW=NO", "*TMP"))
        run.Write("xt/dirxt.@xt", lines("dirxt"))
        ' DirXT under [Connection] names a script folder, and dirxt is then found there even
        ' though *TMP is still given.
        run.Write("appdata/drarotix/apiExcel.ini", "[Connection]", "DirXT=" & Run.Win(Path.Combine(run.Folder, "xt")))
        Assert.Equal(0, run.Start("dorsaNex", "dirxt", "*XW=NO", "*TMP"))

        For Each name In {"plain", "tmp", "dirxt"}
            Assert.Equal(name, Book(Path.Combine(run.Temp, name & ".xlsx")).Cell("A1").GetString())
        Next
    End Sub

    <Fact>
    Public Sub QuestionMarkAsksForTheScript()
        Dim run As New Run()
        run.Write("pick.txt", "miniexcel-script", $"open,,*new,{Run.Win(run.Temp)},pick", "move,1,1,picked", "close")
        ' "?" makes the program ask for the script with a file dialog.
        Using p = run.Launch("dorsaNex", "?")
            ' Mono's dialog gives the path as typed; a backslash keeps it from My Documents.
            Run.Type("^Select apiExcel script file$", run.Folder & "\pick.txt")
            Run.Keys("^Select apiExcel script file$", "Return")
            ' After the dialog the script runs as if it had been given, and the program ends by
            ' itself.
            Assert.Equal(0, Run.Ends(p))
        End Using
        Assert.Equal("picked", Book(Path.Combine(run.Temp, "pick.xlsx")).Cell("A1").GetString())

        Using p = run.Launch("dorsaNex", "?")
            ' Escape cancels the dialog, and the program then shows a box and stays open, so it is
            ' ended by hand.
            Run.Keys("^Select apiExcel script file$", "Escape")
            Run.Keys("^dorsaNex$", "Return")
            p.Kill()
        End Using
        ' Only pick.xlsx exists, so the cancelled run wrote no book.
        Assert.Single(Directory.GetFiles(run.Temp, "*.xlsx"))
    End Sub

    <Fact>
    Public Sub PrintsCopiesAndClosesWithAPdf()
        Dim run As New Run()
        ' The name print.xls keeps its extension, and the test expects that file in Temp.
        Dim script = run.Write("print.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},print.xls",
            "moverow,1,1,impreso;42",
            "print,yes,0,2,laser",
            "close, * pdf")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        ' "print,yes,0,2,laser" is expected to leave two jobs in printed/default, one per copy.
        Dim jobs = Directory.GetFiles(Path.Combine(run.Temp, "printed", "default"))
        Assert.Equal(2, jobs.Length)
        Assert.StartsWith("%PDF", IO.File.ReadAllText(Path.Combine(run.Temp, "print.pdf")))
        Assert.True(IO.File.Exists(Path.Combine(run.Temp, "print.xls")))
    End Sub

    <Fact>
    Public Sub HarmlessMistakesAreReportedAndTheRunEnds()
        Dim run As New Run()
        ' A missing script file gives a box titled dorsaNex - v...; once it is answered, the
        ' program ends with 0.
        Using p = run.Launch("dorsaNex", Run.Win(Path.Combine(run.Folder, "missing.txt")))
            Run.Keys("^dorsaNex - v", "Return")
            Assert.Equal(0, Run.Ends(p))
        End Using

        ' The file's first line is not miniexcel-script, so it is reported as an error.
        Using p = run.Launch("dorsaNex", Run.Win(run.Write("notscript.txt", "hola,1,2", $"open,,*new,{Run.Win(run.Temp)},no")))
            Run.Keys("^ERROR - ", "Escape")
            Assert.Equal(0, Run.Ends(p))
        End Using

        ' A (spool) line after the header also stops the run before open.
        Using p = run.Launch("dorsaNex", Run.Win(run.Write("data.txt", "miniexcel-script", "(spool)", $"open,,*new,{Run.Win(run.Temp)},no")))
            Run.Keys("^dorsaNex - v", "Return")
            Assert.Equal(0, Run.Ends(p))
        End Using
        ' None of the three runs got as far as writing a book.
        Assert.Empty(Directory.GetFiles(run.Temp, "*.xlsx"))

        ' xlDebug=Y is set before the run that has the unknown commands bogus and nada; the test
        ' then expects two boxes and answers each one.
        run.Write("appdata/drarotix/apiExcel.ini", "[General]", "xlDebug=Y")
        Using p = run.Launch("dorsaNex", Run.Win(run.Write("unknown.txt", "miniexcel-script", $"open,,*new,{Run.Win(run.Temp)},unknown", "bogus,1", "nada", "close")))
            Run.Keys("^dorsaNex - v", "Return")
            Run.Keys("^dorsaNex$", "Return")
            Assert.Equal(0, Run.Ends(p))
        End Using
        ' The error log, named by the two-digit year, records nada as a pending order, and it is
        ' then handed to notepad.
        Assert.Contains("error ordenPEND: nada", IO.File.ReadAllText(Path.Combine(run.Temp, $"dorsaNex-{Now:yy}-error.log")))
        Assert.Contains($"dorsaNex-{Now:yy}-error.log", WaitText(Path.Combine(run.Temp, "notepad.log")))
    End Sub

    <Fact>
    Public Sub ChgVarExpandsUserSystemAndDateTokens()
        Dim run As New Run()
        ' usrvar 1 and 7 are read back as *&usr01 and *&usr07. The four words of sysvar, separated
        ' by runs of spaces, fill *&pgmn, *&tmpl, *&coprint and *&fl in that order. *&date8y
        ' expands to yyyyMMdd and *&date6y to yyMMdd, as the assertions below show.
        Dim script = run.Write("vars.txt",
            "miniexcel-script",
            "usrvar,1,Uno",
            "usrvar,7,Siete",
            "sysvar,PROGRAMA  PLANTILLA COPRINT   FICHERO",
            $"open,,*new,{Run.Win(run.Temp)},vars-*&date8y",
            "movel,1,1,*&usr01 y *&usr07",
            "movel,2,1,*&pgmn|*&tmpl|*&coprint|*&fl",
            "movel,3,1,x*&date6y",
            "close")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        ' The date token in open's name also expands, which gives the saved file its name.
        Dim sheet = Book(Path.Combine(run.Temp, $"vars-{Now:yyyyMMdd}.xlsx"))
        Assert.Equal("Uno y Siete", sheet.Cell("A1").GetString())
        Assert.Equal("PROGRAMA|PLANTILLA|COPRINT|FICHERO", sheet.Cell("A2").GetString())
        Assert.Equal($"x{Now:yyMMdd}", sheet.Cell("A3").GetString())
    End Sub

    <Fact>
    Public Sub DatatypeCodesSetNumberFormats()
        Dim run As New Run()
        ' [Format] in apiExcel.ini defines what the datatype code g means.
        run.Write("appdata/drarotix/apiExcel.ini", "[Format]", "g=0.0%")
        Dim script = run.Write("types.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},types",
            "datatype,d;mN;3;A;F;g;0d;dZ;N<",
            "moverow,1,1,1.5;1234;2.25;007;3;0.5;5;0;7",
            "close")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "types.xlsx"))
        Dim formats = Enumerable.Range(1, 9).Select(Function(c) sheet.Cell(1, c).Style.NumberFormat.Format).ToArray()
        Assert.Equal({"0.00;[Red]-0.00", "#,##0;[Red]-#,##0", "0.000;[Red]-0.000", "@", "d-m-aa;@", "0.0%",
                      "#.##;[Red]-#.##", "0.00;[Red]-0.00;#", "0;[Red]-0"}, formats)
        Assert.Equal(1.5, sheet.Cell("A1").GetDouble())
        ' The A (text) column keeps the leading zeros of 007.
        Assert.Equal("007", sheet.Cell("D1").GetString())
        ' The < in N< scales the font to 8.8; the comparison uses one decimal of precision.
        Assert.Equal(8.8, sheet.Cell("I1").Style.Font.FontSize, 1)
    End Sub

    <Fact>
    Public Sub ColourNamesAndCodes()
        ' The colour routines are called on a Form1 made in this process, without going through a
        ' script.
        Dim form As New dorsaNex.Form1()
        ' Names become RRGGBB codes. A leading + gives the darker shade (verde → 006400) and a
        ' leading - the lighter one (gris → D3D3D3).
        Assert.Equal("&H0000FF", form.ColorConNombre("azul"))
        Assert.Equal("&HFFFFFF", form.ColorConNombre("blanco"))
        Assert.Equal("&H006400", form.ColorConNombre("+verde"))
        Assert.Equal("&HD3D3D3", form.ColorConNombre("-gris"))
        ' Codes that are already in &H form, and bare numbers, come back unchanged.
        Assert.Equal("&H123456", form.ColorConNombre("&H123456"))
        Assert.Equal("12", form.ColorConNombre("12"))
        ' A bare number picks a colour from a palette, where 12 is red and 1 is dark blue.
        Assert.Equal(Drawing.Color.Red, form.xlColor("12"))
        Assert.Equal(Drawing.Color.DarkBlue, form.xlColor("1"))
        ' ToArgb of 255 means alpha 0, red 0, green 0 and blue 255, so "&H0000FF" is read as
        ' RRGGBB with no alpha byte.
        Assert.Equal(255, form.xlColor("&H0000FF").ToArgb())
        ' An empty code gives Color.Empty rather than an exception.
        Assert.True(form.xlColor("").IsEmpty)
    End Sub

    <Fact>
    Public Sub BorderCodesChooseColourStyleAndRange()
        Dim run As New Run()
        ' By the assertions, the first border outlines A3:C5 in medium dashes and dark blue, and
        ' leaves inner edges such as the top of B4 without a border. bordera applies to B2, the
        ' cell of the last move, with a thin red right edge. The last border gives D2:E2 a double
        ' top edge and dark green.
        Dim script = run.Write("borders.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},borders",
            "border,BLU32,01030203",
            "move,2,2,x",
            "bordera,-1213",
            "border,VER4,0405",
            "close")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "borders.xlsx"))
        Assert.Equal(XLBorderStyleValues.MediumDashed, sheet.Cell("A3").Style.Border.TopBorder)
        Assert.Equal(XLBorderStyleValues.MediumDashed, sheet.Cell("C5").Style.Border.BottomBorder)
        Assert.Equal(XLBorderStyleValues.None, sheet.Cell("B4").Style.Border.TopBorder)
        Assert.Equal(XLColor.FromArgb(255, 0, 0, 139), sheet.Cell("A3").Style.Border.LeftBorderColor)
        Assert.Equal(XLBorderStyleValues.Thin, sheet.Cell("B2").Style.Border.RightBorder)
        Assert.Equal(XLColor.FromArgb(255, 255, 0, 0), sheet.Cell("B2").Style.Border.RightBorderColor)
        Assert.Equal(XLBorderStyleValues.Double, sheet.Cell("D2").Style.Border.TopBorder)
        Assert.Equal(XLColor.FromArgb(255, 0, 100, 0), sheet.Cell("E2").Style.Border.RightBorderColor)
    End Sub

    <Fact>
    Public Sub TotalsRowsWriteSubtotalsAndGrandTotals()
        Dim run As New Run()
        ' style sets a red font with the < size, and colfun marks columns B and C for totals.
        ' moverowt writes the subtotals B3 = 1234.5 + 765.25 = 1999.75 and C3 = 10 + 20 = 30.
        ' moverowg writes the grand totals B5 = 1999.75 + 100.125 = 2099.875 and C5 = 30 + 40 =
        ' 70, ignoring the 0s written in those cells.
        Dim script = run.Write("totals.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},totals",
            "style,rojo,,,,<",
            "colfun,*total,*total",
            "datatype,A;d;d",
            "moverow,1,1,a;1234.5;10",
            "moverow,2,1,b;765.25;20",
            "moverowt,3,1,Sub;0;0",
            "moverow,4,1,c;100.125;40",
            "moverowg,5,1,Total;0;0",
            "close")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "totals.xlsx"))
        Assert.Equal({1999.75, 30.0}, {sheet.Cell("B3").GetDouble(), sheet.Cell("C3").GetDouble()})
        Assert.Equal({2099.875, 70.0}, {sheet.Cell("B5").GetDouble(), sheet.Cell("C5").GetDouble()})
        ' The label given in the totals row is not written.
        Assert.True(sheet.Cell("A3").IsEmpty())
        ' Totals cells are blue regardless of the red style in force.
        Assert.Equal(XLColor.FromArgb(255, 0, 0, 255), sheet.Cell("B3").Style.Font.FontColor)
        ' The style in force comes back after a totals row, its size scaled once.
        Assert.Equal(XLColor.FromArgb(255, 255, 0, 0), sheet.Cell("B4").Style.Font.FontColor)
        Assert.Equal(8.8, sheet.Cell("B4").Style.Font.FontSize, 1)
    End Sub

    <Fact>
    Public Sub ModuleRoutinesSplitFieldsTellTimesPlayNotesAndMakeTheIniFolder()
        Dim run As New Run()
        ' Only this process's TEMP changes, so the module's logs are written in Temp.
        Environment.SetEnvironmentVariable("TEMP", run.Temp)
        ' The split logs what it does: in this process both programs' logs are one file, held by
        ' the one that wrote last.
        jalveRia.My.MyProject.Application.Log.DefaultFileLogWriter.Close()
        ' The result 3 counts the fields found. The comma inside quotes becomes Chr(130), and the
        ' quotes themselves stay in the field.
        Assert.Equal(3, dorsaNex.drarotixModGen.drarotixSplit("a,'b,c',d"))
        dorsaNex.My.MyProject.Application.Log.DefaultFileLogWriter.Close()
        Assert.Equal({"a", "'b" & Chr(130) & "c'", "d"}, dorsaNex.drarotixModGen.drarotixArray)
        ' drarotixVsAwk splits on the given separator into vsAwk1_F, which is indexed from 1, and
        ' stores the count in vsAwk1_n.
        dorsaNex.drarotixModGen.drarotixVsAwk("a;b;c", ";")
        Assert.Equal(3, dorsaNex.drarotixModGen.vsAwk1_n)
        Assert.Equal("c", dorsaNex.drarotixModGen.vsAwk1_F(3))
        ' 10 × 86400 + 3720 seconds is 10 days and 3720 s, which is 1 h 2 m. The False form spells
        ' the units out, with a singular for 1.
        Assert.Equal("10 d 1 h 2 m", dorsaNex.drarotixModGen.formatSegundos(10 * 86400 + 3720))
        Assert.Equal("11 dias, 1 hora, 2 minutos", dorsaNex.drarotixModGen.formatSegundos(11 * 86400 + 3720, False))
        ' Only checks that playing the note does not throw.
        dorsaNex.drarotixModGen.drarotixBeep("si/10")

        ' appdata points at a folder that does not exist yet, so GetIniFile must create the
        ' drarotix folder and an ini file stamped with CrtDate.
        Environment.SetEnvironmentVariable("appdata", Path.Combine(run.Folder, "nuevo"))
        dorsaNex.drarotixModGen.GetIniFile("apiExcel")
        Assert.Contains("CrtDate=", IO.File.ReadAllText(Path.Combine(run.Folder, "nuevo", "drarotix", "apiExcel.ini")))
    End Sub
End Class
