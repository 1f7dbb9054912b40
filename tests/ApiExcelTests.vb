Imports ClosedXML.Excel

Public Class ApiExcelTests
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

        Using book As New XLWorkbook(Path.Combine(run.Temp, "book.xlsx"))
            Dim sheet = book.Worksheet(1)
            Assert.Equal("codigo", sheet.Cell("A1").GetString())
            Assert.Equal("nombre", sheet.Cell("C1").GetString())
            Assert.Equal(1.0, sheet.Cell("A2").GetDouble())
            Assert.Equal(12.5, sheet.Cell("B2").GetDouble())
            Assert.Equal("0.00;[Red]-0.00", sheet.Cell("B2").Style.NumberFormat.Format)
            Assert.Equal("Luis", sheet.Cell("C3").GetString())
        End Using
    End Sub
End Class
