Imports ClosedXML.Excel

Public Class ApiExcelTests
    Private Shared Function Book(file As String) As IXLWorksheet
        Return New XLWorkbook(file).Worksheet(1)
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for a file that a stand-in writes.
    ''' </summary>
    Friend Shared Function WaitText(file As String) As String
        For i = 1 To 100
            If IO.File.Exists(file) Then Return IO.File.ReadAllText(file)
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("no " & file)
        Return Nothing
    End Function

    <Fact>
    Public Sub RunsAScriptIntoAWorkbook()
        Dim run As New Run()
        Dim script = run.Write("book.txt",
            "miniexcel-script",
            $"open,,*new,{Run.Win(run.Temp)},book",
            "datatype,;d;A",
            "moverowh,1,1,codigo;importe;nombre",
            "moverow,2,1,1;12.5;Ana",
            "moverow,3,1,2;7.25;Luis",
            "close")

        Assert.Equal(0, run.Start("dorsaNex", Run.Win(script)))

        Dim sheet = Book(Path.Combine(run.Temp, "book.xlsx"))
        Assert.Equal("codigo", sheet.Cell("A1").GetString())
        Assert.Equal("nombre", sheet.Cell("C1").GetString())
        Assert.Equal(1.0, sheet.Cell("A2").GetDouble())
        Assert.Equal(12.5, sheet.Cell("B2").GetDouble())
        Assert.Equal("0.00;[Red]-0.00", sheet.Cell("B2").Style.NumberFormat.Format)
        Assert.Equal("Luis", sheet.Cell("C3").GetString())
        Dim saved As String = Run.Win(Path.Combine(run.Temp, "book.xlsx"))
        Assert.Contains("xlsFile=" & saved, IO.File.ReadAllText(Path.Combine(run.AppData, "drarotix", "coprPDF.ini")))
        Assert.Contains("script: (miniexcel) book.txt (7lin) - file: " & saved, IO.File.ReadAllText(Path.Combine(run.Temp, $"dorsaNex-{Now:yy}.log")))
        Assert.Contains("Rows:2  Cols:2  Cells:9 f:" & saved, IO.File.ReadAllText(Path.Combine(run.Temp, "dorsaNex-end.log")))
    End Sub

    <Fact>
    Public Sub StartsWithATestButtonThatWritesTheSampleBook()
        Dim run As New Run()
        Using p = run.Launch("dorsaNex")
            Run.Click("^drarotix AlmeTo$", 225, 88)
            Run.Keys("^dorsaNex$", "Return")
            ' Mono cannot open a document with the shell, and says so.
            Run.Keys("^ERROR - ", "Escape")
            p.Kill()
        End Using

        Dim sheet = Book(Path.Combine(run.Home, "drarotixExcelMiniGen.xlsx"))
        Assert.StartsWith("Generado por drarotixExcelMiniGen", sheet.Cell("A1").GetString())
        Assert.Equal("codigo", sheet.Cell("B4").GetString())
        Assert.Equal(1234.56, sheet.Cell("D5").GetDouble())
    End Sub

    <Fact>
    Public Sub AboutBoxYesShowsTheDetailsInNotepad()
        Dim run As New Run()
        Using p = run.Launch("dorsaNex")
            Run.Click("^drarotix AlmeTo$", 400, 40)
            Run.Keys("^About", "shift+Tab", "Return")
            Dim shown As String = WaitText(Path.Combine(run.Temp, "notepad.log")).Trim()
            p.Kill()
            Assert.EndsWith("dorsaNex.exe_about_drarotix.txt", shown)
            Assert.Contains("pName:" & vbTab & "dorsaNex", IO.File.ReadAllText(shown.Replace("\", "/")))
        End Using
    End Sub
End Class
