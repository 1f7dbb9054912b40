' Reads a line-based command script and builds an Excel workbook from it through
' GemBox.Spreadsheet, with an optional demo button that writes a small sample sheet. Form1_Load
' takes the script path from the command line and hands it to RunFile. RunFile reads the script
' one line at a time and dispatches each command: cell writes go through MoveCell, styling through
' xlsGbEstilo and xlsGbStyleToRange, and borders through CambiaBorde. The workbook, worksheet,
' cursor position, style and totals state all live in form fields, so a script must open a
' workbook before any command touches cells. Every method traps errors with On Error and lets the
' user retry through ShowError.
Imports System.IO
Imports GemBox.Spreadsheet

Public Class Form1
    ''' <summary>
    ''' The workbook and its single active worksheet, shared by every method. They are created by
    ''' the open command in RunFile or by cmdTest, and all cell, style and print calls assume ws is
    ''' already set.
    ''' </summary>
    Dim ef As ExcelFile
    Dim ws As ExcelWorksheet

    Dim prtOptions As ExcelPrintOptions
    Dim prtOptions2 As PrintOptions

    Dim tipoScript As String
    Dim ordenesMal As Integer

    ''' <summary>
    ''' Zero-based cursor and extremes of the rows and columns written. MaxMinRow and MaxMinCol keep
    ''' them up to date, relative moves ("+n") add to ActualRow and ActualCol, and the final summary
    ''' reports MayorRow and MayorCol.
    ''' </summary>
    Dim ActualRow As Integer
    Dim ActualCol As Integer
    Dim MayorRow As Integer
    Dim MenorRow As Integer
    Dim MayorCol As Integer
    Dim MenorCol As Integer
    Dim numColumnas As Integer

    Dim modoAuto As Boolean = True

    Dim contaCeldas As Integer

    ''' <summary>
    ''' Per-column type codes from the datatype command, split on ';'. MoveCell picks entry N for
    ''' the Nth item of a moverow, and an empty TipoDatos switches typing off.
    ''' </summary>
    Dim arrTipoDatos() As String
    Dim TipoDatos As String
    Dim numTipoDatos As Integer

    Dim esTotales As String
    Dim apiExcelIni As String
    Dim coprPDFini As String
    Dim edicionF As String
    Dim iniComoCerrar As String
    Dim ExFile As String
    Dim iniXlDebug As String
    Dim hayTotales As Boolean = False
    ''' <summary>
    ''' Running column sums indexed by zero-based column. MoveCell adds typed numeric values to both
    ''' arrays and writes one of them on a totals row; totales is reset after it is written, and
    ''' totalesG is not reset here.
    ''' </summary>
    Dim totales(199) As Double
    Dim totalesG(199) As Double
    ''' <summary>
    ''' User variables 1 to 99, set by usrvar and read back by ChgVar through the *&amp;usrNN token.
    ''' </summary>
    Dim variables(99) As String
    Dim sysVar As String
    Dim variablesSys(99) As String
    ''' <summary>
    ''' Per-column function names from the colfun command, stored from index 1. An entry containing
    ''' "*total" enables totals rows.
    ''' </summary>
    Dim colFunciones(999) As String
    Dim xlvisible As String = ""
    Dim xlAutoFit As String = ""
    Dim file2 As String = ""
    Dim fontLinea As String = ""
    Dim font_xt1 As String = ""
    Dim font_xt2 As String = ""
    Dim notaDebug As String
    Dim splAutoSize As String
    ''' <summary>
    ''' Named positions recorded by crttx, starting at index 1. Each name keeps the ActualRow and
    ''' ActualCol current when it was recorded, and move,*NAMETX,&lt;name&gt; jumps back to them.
    ''' </summary>
    Dim numCrtTx As Integer = 0
    Dim crtTx(299) As String
    Dim crtTxRow(299) As Integer
    Dim crtTxCol(299) As Integer

    Private Sub cmdJava_Click(sender As Object, e As EventArgs)
        'Cargar paquete java
        Dim res As String
        res = ExecCmd2("java", "-cp NoSeQue SignFile Hello.pdf Hello.signed.pdf", "", lblPie, "titulo", Nothing, True)
    End Sub


    Private Sub Form1_Click(sender As Object, e As EventArgs) Handles Me.Click
        ' Any click on the form background opens the about box.
        AcercaDe(Me, "", "www.vendor.example")
    End Sub

    Private Sub cmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        ' Demo: builds a two-row sample sheet in a new workbook in My Documents, saves it and
        ' opens it. Accion names the current step so that the error handler can report where a
        ' failure happened.
        On Error GoTo err_cmd
        'Ejemplo de uso basico de libreria GemBox y accion 
        Dim Accion As String = "xlMG-"
        Dim MyDocs As String = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments)
        Dim mydir = AddBarra(Environ("TEMP"))
        Dim nameFile1 As String = "drarotixExcelMiniGen"
        Dim nameHoja As String = "DRAROTIX_test"
        ' The demo file has a fixed name, so an existing copy is deleted before the new workbook
        ' is saved over it.
        file2 = AddBarra(MyDocs) & nameFile1 & ".xlsx"
        Dim colIn As Integer
        Dim filaIn As Integer
        Dim Res As String


        If ExisteFile(file2) Then
            Accion = "DeleteFile"
            File.Delete(file2)
        End If


        Accion = "xlMtest-new " & file2
        ef = New ExcelFile()

        ws = ef.Worksheets.Add(nameHoja)

        Accion = "b-cabec"
        ' Styles cell A1 (row 0, column 0) in blue with a border of weight 1 and centred ("C")
        ' before anything is written to it. The credit text placed there later is restyled at the
        ' end.
        xlsGbEstilo("0,0", Color.Blue, Nothing, 1, Color.Blue, "C", "")

        filaIn = 3
        Accion = "cabec"
        With ws
            .Cells(filaIn, 1).Value = "codigo"
            .Cells(filaIn, 2).Value = "nombre"
            .Cells(filaIn, 3).Value = "importe"
            .Cells(filaIn, 4).Value = "observaciones y datos adicionales"
            .Cells(filaIn, 5).Value = "valor"

            .Cells(filaIn, 7).Value = Format(Now, "dd-MM-yyyy")
            .Cells(filaIn, 8).Value = Format(Now, "HH:mm")
        End With
        ' The range "3,-1" means row 3 with column -1, which xlsGbEstilo passes to CvtCeldaAlfa to
        ' get a cell name for the header row.
        xlsGbEstilo(filaIn.ToString & ",-1", Color.Blue, Color.LightYellow, 1, Color.Magenta, "C", "")


        Accion = "det-" & filaIn
        With ws
            filaIn += 1
            .Cells(filaIn, 1).Value = "12345"
            .Cells(filaIn, 2).Value = "Ana Ejemplo Prueba"
            .Cells(filaIn, 3).Value = 1234.56
            .Cells(filaIn, 4).Value = "esta señora es la leche"
            .Cells(filaIn, 5).Value = 4

            filaIn += 1
            Accion = "det-" & filaIn
            .Cells(filaIn, 1).Value = "1107"
            .Cells(filaIn, 2).Value = "Luis Muestra Demo"
            .Cells(filaIn, 3).Value = 735
            .Cells(filaIn, 4).Value = "biologa"
            .Cells(filaIn, 5).Value = 5
        End With


        Dim nCols As Integer
        Accion = "AutoWidth-Cols"
        ' CalculateMaxUsedColumns bounds the loop. Each used column is auto-fitted over rows 1 to
        ' the last row, and column 1 is then fitted on row 1 only.
        nCols = ws.CalculateMaxUsedColumns
        For colIn = 0 To nCols - 1
            ws.Columns(colIn).AutoFit(1.0, ws.Rows(1), ws.Rows(ws.Rows.Count - 1))
        Next
        Accion = "AutoWidth-Cols-0-A1"
        ws.Columns(1).AutoFit(1.0, ws.Rows(1), ws.Rows(1))

        With ws
            ' A credit line goes into A1 and is styled green on light green, bold italic ("BI").
            ' The border argument of -1 draws no border.
            .Cells(0, 0).Value = "Generado por " & "drarotixExcelMiniGen" & ". (c) Vendor Software (www.vendor.example)"
        End With
        xlsGbEstilo("0,0", Color.Green, Color.LightGreen, -1, Nothing, "BI", "")

        ef.Save(file2)

        MsgBox("El fichero excel lo tienes en" & vbLf & file2, MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
        ' The saved file is handed to ExecCmd2 in its *ShellExecute mode, so Windows opens it with
        ' the program registered for .xlsx.
        Res = ExecCmd2(file2, "", "*ShellExecute", lblPie, "show Excel", Panel4, True)

        Return


err_cmd:
        Dim appErr As String = Err.Number.ToString & "(" & Err.Description & ")"
        Dim Res2 As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        ' A ShowError result of Retry resumes at the statement after the failing one; any other result
        ' leaves the method.
        If Res2 = MsgBoxResult.Retry Then
            Resume Next
        End If
        Return

    End Sub


    ''' <summary>
    ''' Startup: sets the GemBox licence, reads the apiExcel and coprPDF ini paths and the date
    ''' format, the End behaviour and the debug flag, then runs a script when the command line names
    ''' one. With an empty command line the form stays interactive with the test button.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim linecmd As String
        Dim ParamTx As String
        Dim tam As Integer
        Dim xExt As String
        Dim filebase As String = ""
        Dim xName As String = ""
        Dim fAbre As String

        Dim parAr() As String

        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")

        apiExcelIni = GetIniFile("apiExcel")
        coprPDFini = GetIniFile("coprPDF")
        ' edicionF is the Excel number format used by the 'F' type code in MoveCell. It defaults
        ' to a day-month-year pattern when the ini has no [Format] F key.
        edicionF = GetIni(apiExcelIni, "Format", "F", "d-m-aa;@")
        iniComoCerrar = GetIni(apiExcelIni, "General", "End", "").Trim
        iniXlDebug = GetIni(apiExcelIni, "General", "xlDebug", "")
        linecmd = Command()
        ' The command line is split on ';', and only the first part is used as the script path.
        ' Example: "C:\s\a.txt;x" gives ParamTx "C:\s\a.txt".
        parAr = Split(linecmd, ";")
        tam = UBound(parAr)
        If linecmd.Trim = "" Then Return

        cmdTest.Enabled = False
        cmdTest.Visible = False
        ' modoAuto starts True, so an automatic run hides the demo button, marks the status panel
        ' and closes the form once RunFile returns.
        If modoAuto = True Then Panel4.Text = "*AUTO*"
        Me.Show()

        ParamTx = parAr(0)
        ' With *XW=NO, the first word of the command line is a script name, resolved as <name>.@xt
        ' in %APPDATA%\drarotix. With *TMP it is looked for in %TEMP% instead. The DirXT ini
        ' folder, when set, overrides both.
        If InStr(linecmd, "*XW=NO", CompareMethod.Text) > 0 Then
            Dim ppp As String
            Dim ixw As Integer
            'Programa <Windows>
            ppp = linecmd.Trim
            ixw = InStr(linecmd, " ")
            ' Only the text before the first space is the script name. For example, "ventas
            ' *XW=NO" gives ppp "ventas".
            If ixw > 0 Then ppp = GetLeft(linecmd, ixw - 1).Trim
            ParamTx = Environ("appdata") & "\drarotix\" & ppp.Trim & ".@xt"
            If InStr(linecmd, "*TMP", CompareMethod.Text) > 0 Then
                ParamTx = AddBarra(Environ("temp")) & ppp.Trim & ".@xt"
            End If

            Dim ini_carpetaX As String = Trim(GetIni(apiExcelIni, "Connection", "DirXT", ""))
            If ini_carpetaX <> "" Then
                ParamTx = AddBarra(ini_carpetaX) & ppp.Trim & ".@xt"
            End If
        End If

        ' A leading '?' asks the user to pick the script file. Any text after the '?' becomes the
        ' suggested file name, and its extension becomes the only filter. Cancelling leaves
        ' ParamTx empty, which ends the load with an error message.
        If GetLeft(ParamTx, 1) = "?" Then
            If Len(ParamTx) > 1 Then
                ParamTx = Mid(ParamTx, 2)
            Else
                ParamTx = ""
            End If
            With cd1
                .Title = "Select apiExcel script file"
                .InitialDirectory = Application.ExecutablePath
                If ParamTx <> "" Then
                    .FileName = ParamTx
                    xExt = LCase(GetSoloExt(ParamTx))
                    .Filter = xExt & " (*." & xExt & ")|*." & xExt
                Else
                    .Filter = "Text (*.txt)|*.txt|Script (*.tx@;*.scr)|*.tx@;*.scr"
                End If
                If cd1.ShowDialog = DialogResult.Cancel Then
                    fAbre = ""
                    ParamTx = ""
                Else
                    fAbre = cd1.FileName
                    xName = GetSoloFile(fAbre)
                    If fAbre <> "" Then ParamTx = fAbre
                End If
            End With
        End If

        If ParamTx.Trim = "" Then
            MsgBox("ERROR NO FILE" & vbLf & linecmd)
            If iniComoCerrar <> "" Then
                Me.Show()
            End If
            Return
        End If

        filebase = GetSoloFile(ParamTx)
        Panel3.Text = filebase
        ' A path without a backslash is taken as a file in My Documents. Panel3 still shows the
        ' bare file name.
        If InStr(1, ParamTx, "\") <= 0 Then
            ParamTx = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments) & ParamTx
        End If
        RunFile(ParamTx, filebase)
        If modoAuto = True Then Me.Close()
    End Sub


    Private Sub picLogo_Click(sender As Object, e As EventArgs) Handles picLogo.Click
        AcercaDe(Me, "", "www.vendor.example")
    End Sub

    ''' <summary>
    ''' The script interpreter. It reads File line by line through file number 1, splits each
    ''' command line on commas into up to six fields, and dispatches on the lower-cased first field.
    ''' Cell writes, styles, print options and saves all act on the shared ef/ws objects. At the end
    ''' it logs a timing summary, may open the result, and reports unsupported commands.
    ''' </summary>
    Sub RunFile(ByVal File As String, ByVal filebase As String)
        On Error GoTo err_rf
        Dim Accion As String
        Dim linecmd As String
        Dim linecmd2 As String
        Dim ncmd As Integer
        Dim RowExcel As Integer
        Dim tam As Integer
        Dim orden As String = ""

        Dim orMd As String = ""
        Dim orCSV As String = ""

        Dim paramX As String = ""
        Dim paramC As String = ""
        Dim paramN As String = ""
        Dim paramF As String = ""
        Dim xParF As String = ""
        Dim paramO As String = ""
        Dim paramA As String = ""
        Dim paramT As String = ""
        Dim paramL As String = ""
        Dim paramR As String = ""
        Dim paramB As String = ""

        Dim fa As Integer
        Dim ca As Integer
        Dim fc As Integer
        Dim fd As Integer
        Dim ProcImage As String

        Dim stylecub, bordeTx As String
        Dim fila As Integer
        Dim col As Integer

        Dim Archivo As String
        Dim nameHoja As String
        Dim coordA1 As String
        Dim coordA2 As String
        Dim fDat As String
        Dim fDatos As String
        Dim parAr() As String
        Dim parEst() As String
        Dim parAX() As String
        Dim numFmt As Integer
        Dim numSpl As Integer

        Dim prtp As String = ""

        Dim Dato1 As String
        Dim Dato2 As String
        Dim crtx As Integer
        Dim ip As Integer

        Dim fGrabar As Boolean
        Dim ExcelPdfEnd As Boolean = False
        Dim ApiSeccion As String = ""
        Dim ApiTypeEx As String = ""
        Dim ApiNameEx As String = ""
        Dim ApiPath As String = ""
        Dim ApiIni As String = ""
        Dim ApiEnd As String = ""

        Dim orIn As String = ""
        Dim Dato As String
        Dim DatoA() As String
        Dim iA As Integer
        Dim i As Integer
        Dim colIn As Integer
        Dim icol As Integer
        Dim colIni As Integer
        Dim colFin As Integer
        Dim iA1 As Integer
        Dim iA2 As Integer
        Dim tAspl As String
        Dim Opmsg As Integer
        Dim msgBit As String = ""
        Dim msgW As String
        Dim ImagFile As String
        Dim LogoFechaRow As String
        Dim ini_carpeta As String

        Dim estiloX As String
        Dim estiloT As String
        Dim estiloN() As String
        Dim tamF As Integer
        Dim tdAtrib As String
        Dim tipoImp As String
        Dim orImp As String
        Dim repPrm As Object
        Dim nameFile As String
        Dim TiempoTardadoScript As String
        Dim ruta As String

        Accion = "RF0"
        drarotixLogAdd("", "")

        ' Counters and style state are reset for each run. MenorRow and MenorCol start high so
        ' that the first written position becomes the minimum.
        MayorRow = 0
        MenorRow = 31999
        ActualRow = 0
        ActualCol = 0
        MayorCol = 0
        MenorCol = 9999
        TipoDatos = ""
        nameHoja = ""
        estiloX = ""
        estiloT = ""
        coordA1 = ""
        coordA2 = ""
        stylecub = ""
        bordeTx = ""
        fDat = ""
        contaCeldas = 0
        Dim doStop As New Stopwatch()
        doStop.Start()

        Accion = "RF-exf"
        'comprueba existencia de los archivos
        If ExisteFile(File) = False Then
            msgW = "ERROR FILE Script " & vbLf & File
            Opmsg = ShowMsg(msgW, "&pc", "", "pnt", "i", "ok", 40)
            Return
        End If
        Accion = "RF-fo"

        tipoScript = "minixl"
        ' The script is read through file number 1. Each early Return after this point closes it
        ' first, and so does the normal end of the loop.
        FileOpen(1, File, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        While EOF(1) = False
            linecmd = LineInput(1).Trim
            linecmd2 = linecmd
            RowExcel = RowExcel + 1
            ' Lines that start with '*' or ';' are comments: they still count in RowExcel, so
            ' reported line numbers match the file, but they do not count as commands.
            If GetLeft(linecmd, 1) = "*" Then
                linecmd = ""
            End If

            If GetLeft(linecmd, 1) = ";" Then
                linecmd = ""
            End If

            If linecmd <> "" Then
                ncmd = ncmd + 1
                parAr = Split(linecmd, ",") ' separador campos linea de comando
                tam = UBound(parAr)

                orden = ""
                paramX = ""
                paramC = ""
                paramN = ""
                paramF = ""
                xParF = ""

                ' Fields are optional. A line with fewer commas leaves the later params empty, so
                ' every command must handle empty parameters.
                If tam >= 0 Then orden = parAr(0)
                If tam >= 1 Then paramX = parAr(1)
                If tam >= 2 Then paramC = parAr(2)
                If tam >= 3 Then paramN = parAr(3)
                If tam >= 4 Then paramF = parAr(4)
                If tam >= 5 Then xParF = parAr(5)

                paramO = orden.Trim.ToLower
                paramA = paramX.Trim.ToLower
                paramT = paramC.Trim.ToLower
                paramL = paramN.Trim.ToLower
                paramR = paramF.Trim.ToLower
                paramB = xParF.Trim.ToLower

                orCSV = Trim(LCase(orden))

                Panel2.Text = " script:" & Format(RowExcel, "#,##0") & "  rows:" & Format(MayorRow, "#,##0") & " "

                ' Only the first real command is checked. It must be +startm or miniexcel-script,
                ' or the script is rejected before any workbook is created.
                If ncmd = 1 Then
                    If paramO <> "+startm" And paramO <> "miniexcel-script" Then
                        notaDebug = linecmd
                        ShowError("script file type/contet ERROR" & vbLf & File & vbLf & vbLf & "line1: " & linecmd, Accion, "")
                        FileClose(1)
                        Return
                    End If
                End If

                If RowExcel Mod 100 <> 0 Then
                    Application.DoEvents()
                End If

                Accion = "RF-ord-" & orCSV & "   lin" & RowExcel.ToString
                esTotales = ""
                Select Case orCSV
                    Case "(spool)", "(evitarlin)", "(campos)"
                        ShowMsg("ERROR. File NO Script type", linecmd, File, "pnt", "i", "ok", 40)
                        FileClose(1)
                        Return
                    Case "+startm"
                        tipoScript = "@XT"
                        ApiEnd = paramN
                        ApiIni = paramF
                    Case "miniexcel-script"
                        tipoScript = "miniexcel"
                        ApiSeccion = paramA
                        ApiTypeEx = paramT
                        ApiNameEx = paramL
                        ApiPath = paramR
                    Case "control"
                        Dato1 = paramX
                        Dato2 = paramC
                    Case "fileinput"
                        If paramX.Trim <> "" Then ExFile = paramX.Trim
                    Case "open"
                        paramX = paramX.Trim.ToLower
                        paramC = paramC.Trim.ToLower
                        paramN = paramN.Trim.ToLower  ' path excel
                        paramF = paramF.Trim
                        xlvisible = paramX
                        Select Case paramN.ToLower
                            Case "*md", ""
                                paramN = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments)
                            Case "*temp", "*tmp"
                                paramN = AddBarra(Environ("TEMP"))
                            Case "*user", "*usr"
                                paramN = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments)
                        End Select

                        If tipoScript = "@XT" Then
                            notaDebug = filebase & File
                        End If
                        ' With no file name, the script's base name plus a GetFH timestamp and
                        ' .xlsx is used. A name without an xls or xlsx extension gets .xlsx
                        ' appended.
                        If Trim(paramF) = "" Then paramF = GetSoloFileSinExt(File) & "-" & GetFH("dt-") & ".xlsx"
                        If GetSoloExt(paramF).ToLower <> "xls" And GetSoloExt(paramF) <> "xlsx" Then paramF = paramF & ".xlsx"


                        file2 = AddBarra(paramN) & paramF
                        ' *& tokens in the path are expanded here, so a name such as "rep-*&d-t"
                        ' becomes rep- followed by the current yyMMdd-HHmmss.
                        file2 = ChgVar(file2)
                        If tipoScript = "@XT" Then
                            notaDebug = file2
                        End If

                        ' An existing target is deleted so the save starts fresh, unless it is the
                        ' workbook to load. If another program holds it open, the user is first
                        ' asked to close it.
                        If ExisteFile(file2) Then
                            If IsFileLocked(file2) = True Then
                                MsgBox("FICHERO EXCEL BLOQUEADO" & vbLf & file2 & vbLf & vbLf & "cierralo para seguir")
                            End If
                        End If
                        If ExisteFile(file2) And (paramC = "*new" Or ExFile <> "") Then
                            Accion = "RF-DeleteFile " & file2
                            System.IO.File.Delete(file2)
                        End If

                        ' The target path is written to the coprPDF ini under [XLS] xlsFile, where
                        ' another program can read it.
                        WritePrivateProfileString("XLS", "xlsFile", file2, coprPDFini)

                        Accion = "RF-NoNew-check"
                        Archivo = ""
                        ' Without *new, a workbook is loaded from the fileinput path when one was
                        ' given, otherwise from the target itself. When that file is missing, the
                        ' run falls back to a new workbook and logs the missing name.
                        If paramC <> "*new" Then
                            If ExFile <> "" Then
                                Archivo = ExFile
                            Else
                                Archivo = AddBarra(paramN.Trim) & paramF.Trim
                            End If

                            If ExisteFile(Archivo) = False Then
                                paramC = "*new"
                                drarotixLogAdd("ERROR file " & Archivo & " lin:" & linecmd, "")
                            End If
                        End If
                        Accion = "RF-NoNew-" & Archivo
                        If paramC <> "*new" Then
                            ef = ExcelFile.Load(Archivo) 'Nombre fichero con root segun los casos
                            drarotixLogAdd("open " & paramC & " " & Archivo, "")
                            ws = ef.Worksheets(0)
                            nameHoja = ws.Name
                        Else
                            Accion = "RF-New"
                            ef = New ExcelFile()
                            If nameHoja = "" Then
                                nameHoja = "Hoja1"
                            End If
                            Accion = "RF-wsAdd"
                            ws = ef.Worksheets.Add(nameHoja)
                        End If

                        ' prtOptions points at this sheet's print options, so setprint commands
                        ' are valid only after open.
                        prtOptions = ws.PrintOptions

                        Accion = "frozen-" & tipoScript
                        ' @XT scripts freeze the top four rows (panes split at A5); other dialects
                        ' freeze three (split at A4).
                        If tipoScript = "@XT" Then
                            ws.Panes = New WorksheetPanes(PanesState.Frozen, 0, 4, "A5", PanePosition.BottomLeft)
                        Else
                            ws.Panes = New WorksheetPanes(PanesState.Frozen, 0, 3, "A4", PanePosition.BottomLeft)
                        End If

                    Case "usrvar"
                        ' Only indexes 1 to 99 are stored. Out-of-range or non-numeric indexes are
                        ' ignored without an error.
                        If Val(paramX) > 0 And Val(paramX) < 100 Then variables(CInt(Val(paramX))) = paramC

                    Case "sysvar"
                        ' sysVar keeps everything after the first comma, commas included, because
                        ' ChgVar reads fixed-width slices of it by character position.
                        sysVar = Mid(linecmd, InStr(linecmd, ",") + 1)

                    Case "image", "imagen", "img", "logo"
                        paramX = paramX.Trim
                        paramC = paramC.Trim
                        ImagFile = paramX ' img
                        ' The position defaults to J1. An empty file name uses sample1.png from
                        ' %APPDATA%\drarotix. Failing that, the embedded sample2 resource is
                        ' written to %TEMP% and inserted.
                        If paramC = "" Then
                            LogoFechaRow = "J1"
                        Else
                            LogoFechaRow = paramC 'posicion
                        End If

                        If ImagFile = "" Then
                            ImagFile = AddBarra(Environ("appdata") & "\drarotix") & "sample1.png"
                            If ExisteFile(ImagFile) Then
                                ws.Pictures.Add(ImagFile, LogoFechaRow)
                            Else
                                Dim filetmp As String
                                filetmp = AddBarra(Environ("temp")) & "sample2.png"
                                'Se crea la imagen -- Es un Logo 
                                My.Resources.sample2.Save(filetmp)
                                ws.Pictures.Add(filetmp, LogoFechaRow)
                            End If
                        Else
                            ' A name containing \ or : is a full path. Otherwise it is looked for
                            ' in %APPDATA%\drarotix, then in the General ImageFolder ini folder.
                            If (InStr(paramX, "\") Or InStr(paramX, ":")) <> 0 Then
                                ImagFile = paramX
                            Else
                                'Buscamos la imagen llamada como nombre base del excel en ini_carpeta

                                ImagFile = AddBarra(Environ("appdata") & "\drarotix") & paramX
                                If ExisteFile(ImagFile) = False Then
                                    ini_carpeta = GetIni(apiExcelIni, "General", "ImageFolder", Environ("appdata") & "\drarotix")
                                    ImagFile = AddBarra(ini_carpeta) & paramX
                                End If
                            End If
                            ProcImage = LogoFechaRow 'posicion

                            If ExisteFile(ImagFile) Then
                                ws.Pictures.Add(ImagFile, ProcImage)
                            Else
                                ws.Cells(ProcImage).SetValue("ERROR IMAGE " & paramX)
                            End If
                        End If

                    ' Sets the style for later writes: foreground, background, border weight,
                    ' border colour and attribute letters. Colour names pass through
                    ' ColorConNombre. A style command with no parameters clears it, so later cells
                    ' are written unstyled.
                    Case "style", "estilo", "styletotal", "styletotalg", "styleaftertotal"
                        If tam > 0 Then
                            estiloX = linecmd
                            coordA1 = paramX
                            coordA2 = paramC
                            stylecub = paramN
                            bordeTx = paramF
                            fDat = xParF
                            coordA1 = ColorConNombre(coordA1)
                            coordA2 = ColorConNombre(coordA2)
                            bordeTx = ColorConNombre(bordeTx)
                            If orCSV = "styletotal" Or orCSV = "styletotalg" Then
                                Accion = Accion & "+total"
                            End If

                        Else
                            estiloX = ""
                            If orCSV = "styleaftertotal" Then
                                Accion = Accion & "+AfterTotal"
                            End If
                        End If

                    Case "border", "borde", "bordera", "bordea"

                        ' Borders apply to the range in paramC, or to the current cursor cell when
                        ' no range is given.
                        CambiaBorde(orCSV, paramX.Trim, paramC.Trim, ActualRow, ActualCol)

                    Case "font", "font1"
                        ' In @XT the font line is a fixed-position code that is stored in
                        ' font_xt1/font_xt2 and applied at once to the current cell. Other
                        ' dialects only remember the line in fontLinea for the cells written next.
                        If tipoScript = "@XT" Then
                            font_xt1 = paramX ' font1
                            font_xt2 = paramC 'rango
                            If Mid(paramX, 13, 2).Trim <> "" Then notaDebug = fila.ToString
                            xlsGbEstilo(fila.ToString & "," & col.ToString, Nothing, Nothing, 0, Nothing, "", linecmd)
                        Else
                            font_xt1 = ""
                            font_xt2 = ""
                        End If
                        fontLinea = linecmd 'fuente
                    Case "colfun", "confunctions"
                        Accion = "colfun-1"
                        ' Each field after the command is stored at its position. A field
                        ' containing *total sets hayTotales, which moverowt/moverowg rows need
                        ' before they do anything.
                        For i = 1 To tam
                            tAspl = parAr(i).Trim.ToLower
                            Accion = "colfun-2"
                            colFunciones(i) = tAspl
                            If InStr(tAspl, "*total", CompareMethod.Text) > 0 Then
                                hayTotales = True
                            End If
                        Next

                    Case "crttx"
                        ' Bookmarks the current cursor under the name in paramX. The first name is
                        ' stored at index 1.
                        numCrtTx += 1
                        crtTx(numCrtTx) = paramX
                        crtTxRow(numCrtTx) = ActualRow
                        crtTxCol(numCrtTx) = ActualCol

                    Case "spltrim"
                        ' Trim mode for the cell text of @XT moves: 1 trims the left, 2 the right,
                        ' 3 both. Any other value leaves the text unchanged.
                        splAutoSize = paramX.Trim

                    ' The move family. move, move1, movec, moven, moved and movef write one cell;
                    ' moverow plus one suffix letter writes a row of ';'-separated values, with h
                    ' for headers, l for literal text, and t/g for totals. Totals rows jump
                    ' straight to the loop end when no column declared *total.
                    Case "move", "move1", "movec", "moven", "moved", "movef", "movel", "moverow", "moverowh", "moverowt", "moverowg", "moverowl"
                        'MoverowT sólo se trata si hay funciones
                        If orCSV = "moverowt" Or orCSV = "moverowg" Then
                            If hayTotales = False Then
                                GoTo sigue
                            End If
                        End If
                        If orCSV = "move1" Then orMd = "move"
                        If orCSV = "moverow" Or GetLeft(orCSV, Len(orCSV) - 1) = "moverow" Then
                            orMd = "moverow"
                        Else
                            orMd = "move"
                        End If

                        If tipoScript = "@XT" Then
                            Accion = "RF-ord-move-@xt1" & orCSV
                            If InStr(linecmd, "'") > 0 Then   ' lleva nombre celda
                                ' When the line holds a quote and drarotixSplit returns a field
                                ' count different from the plain comma split, parAr and linecmd
                                ' are rebuilt from drarotixArray and every param is re-read from
                                ' them.
                                numSpl = drarotixSplit(linecmd, ",", True)
                                If numSpl <> parAr.Length Then 'se mueve el dato y no el nombre de la celda
                                    Accion = "RF-ord-move-@xt1a" & orCSV
                                    Array.Clear(parAr, 0, parAr.Length)
                                    linecmd = ""
                                    For ip = 1 To numSpl
                                        parAr(ip - 1) = drarotixArray(ip - 1)
                                        If linecmd <> "" Then linecmd = linecmd & ","
                                        linecmd = linecmd & drarotixArray(ip - 1)
                                    Next
                                    tam = numSpl - 1

                                    orden = ""
                                    paramX = ""
                                    paramC = ""
                                    paramN = ""
                                    paramF = ""
                                    xParF = ""

                                    If tam >= 0 Then orden = parAr(0)
                                    If tam >= 1 Then paramX = parAr(1)
                                    If tam >= 2 Then paramC = parAr(2)
                                    If tam >= 3 Then paramN = parAr(3)
                                    If tam >= 4 Then paramF = parAr(4)
                                    If tam >= 5 Then xParF = parAr(5)

                                    Accion = "RF-ord-move-@xt1c" & orCSV
                                    paramO = orden.Trim.ToLower
                                    paramA = paramX.Trim.ToLower
                                    paramT = paramC.Trim.ToLower
                                    paramL = paramN.Trim.ToLower
                                    paramR = paramF.Trim.ToLower
                                    paramB = xParF.Trim.ToLower
                                End If
                            End If
                            Accion = "RF-ord-move-@xt2" & orCSV
                            If splAutoSize <> "" Then
                                If splAutoSize = "1" Then paramN = LTrim(paramN)
                                If splAutoSize = "2" Then paramN = RTrim(paramN)
                                If splAutoSize = "3" Then paramN = Trim(paramN)
                            End If
                            ' With more than four fields, the text after the third comma is the
                            ' data. Example: "move,2,1,a,b,c" finds commas at 5, 7, 9 and 11,
                            ' turns "a,b,c" into "a;b;c", and runs the line as a moverow. For
                            ' move1 the whole tail stays one cell's text.
                            If tam > 3 Then
                                notaDebug = "cvt a moverrow " & tam.ToString
                                fa = 0
                                ca = 0
                                fc = 0
                                fd = 0
                                fa = InStr(1, linecmd, ",")
                                If fa > 0 Then ca = InStr(fa + 1, linecmd, ",")
                                If ca > 0 Then fc = InStr(ca + 1, linecmd, ",")
                                If fc > 0 Then fd = InStr(fc + 1, linecmd, ",")
                                If fd > 0 And orCSV = "move1" Then
                                    paramN = Mid(linecmd, fc + 1)
                                    fd = 0
                                End If

                                If fd > 0 Then
                                    fDatos = Trim(Mid(linecmd, fc + 1))
                                    fDatos = Replace(fDatos, ",", ";")
                                    linecmd = GetLeft(linecmd, fc)
                                    linecmd = linecmd + fDatos
                                    orMd = "moverow"
                                End If

                            End If
                            ' *NAMETX looks paramC up among the crttx bookmarks and turns it into
                            ' 1-based row/col text, which the steps below shift back to
                            ' zero-based. The loop does not stop on a match, so the last matching
                            ' name wins.
                            If paramX.ToUpper = "*NAMETX" Then
                                For crtx = 1 To numCrtTx
                                    If crtTx(crtx).ToLower = paramC.Trim.ToLower Then
                                        paramX = (crtTxRow(crtx) + 1).ToString
                                        paramC = (crtTxCol(crtx) + 1).ToString
                                        orMd = "move"
                                    End If
                                Next
                            End If
                        End If

                        ' Row and column accept "+n", relative to the cursor, or a 1-based number
                        ' that is shifted to zero-based. Example: "+2" with ActualRow 7 gives 9,
                        ' and "5" gives 4. An empty value is handled below as the current
                        ' position.
                        If GetLeft(paramX, 1) = "+" Then
                            paramX = Str(ActualRow + Val(Mid(paramX, 2)))
                        Else
                            If Val(paramX) > 0 Then
                                paramX = Str(Val(paramX) - 1)
                            End If
                        End If
                        If GetLeft(paramC, 1) = "+" Then
                            paramC = Str(ActualCol + Val(Mid(paramC, 2)))
                        Else
                            If Val(paramC) > 0 Then
                                paramC = Str(Val(paramC) - 1)
                            End If
                        End If

                        fila = Val(paramX)
                        col = Val(paramC)

                        If paramX.Trim = "" Then
                            fila = -1
                        End If

                        If paramC.Trim = "" Then
                            col = -1
                        End If


                        ' Only explicit positions move the cursor and the extremes. For example,
                        ' an empty row field keeps ActualRow as it is.
                        If fila >= 0 Then
                            MaxMinRow(fila)
                        End If
                        If col >= 0 Then
                            MaxMinCol(col)
                        End If

                        If fila < 0 Then fila = ActualRow
                        If col < 0 Then col = ActualCol

                        ' A single move calls MoveCell without a column index, so the datatype
                        ' codes never apply to it. movel writes its text directly, after variable
                        ' expansion only.
                        If orMd = "move" Then
                            orIn = ""
                            If orCSV = "movel" Then
                                orIn = "h"
                                ws.Cells(fila, col).Value = ChgVar(paramN)
                            Else
                                If tipoScript = "@XT" Then
                                    ' In @XT a value wrapped in single quotes loses both quotes,
                                    ' and a value with only a leading quote loses that one, so
                                    ' text such as '007' keeps its zeros as text.
                                    If GetLeft(paramN, 1) = "'" And GetRight(paramN, 1) = "'" Then
                                        paramN = Mid(paramN, 2, Len(paramN) - 2)
                                    Else
                                        If GetLeft(paramN, 1) = "'" Then
                                            paramN = Mid(paramN, 2)
                                        End If
                                    End If
                                End If
                                MoveCell(paramN, fila, col)
                            End If
                            'Si hay que poner estilo 
                            If estiloX <> "" Then

                                xlsGbEstilo(fila.ToString & "," & col.ToString, xlColor(coordA1), xlColor(coordA2), CType(Val(stylecub), Integer), xlColor(bordeTx), fDat, fontLinea)
                            End If
                        End If

                        If orMd = "moverow" Then
                            ' Totals rows use their own style from aplicarEstilo, which needs at
                            ' least five comma fields: foreground, background, border weight,
                            ' border colour, attributes. Too few fields stops the script.
                            If orCSV = "moverowt" Or orCSV = "moverowg" Then
                                Accion = "styleT-1-" & orCSV
                                estiloT = aplicarEstilo(orCSV)
                                Accion = "styleT-2-" & orCSV
                                parEst = Split(estiloT, ",")
                                tamF = UBound(parEst)
                                If tamF < 4 Then
                                    ShowError("style total prm num " & orCSV, Accion, "")
                                    FileClose(1)
                                    Return
                                End If
                                ' The style in force is kept, to come back after this row.
                                estiloN = {coordA1, coordA2, stylecub, bordeTx, fDat}
                                coordA1 = ColorConNombre(parEst(0))
                                coordA2 = ColorConNombre(parEst(1))
                                stylecub = parEst(2)
                                bordeTx = ColorConNombre(parEst(3))
                                fDat = parEst(4)
                            End If

                            'Busca la matriz y separador

                            Accion = "iMd-ord:" & orCSV & " " & linecmd
                            ' The row data is everything after the third comma. It is split on ';'
                            ' and written into consecutive columns starting at the target column.
                            fa = InStr(1, linecmd, ",")
                            ca = InStr(fa + 1, linecmd, ",")
                            fc = InStr(ca + 1, linecmd, ",")
                            fDatos = Trim(Mid(linecmd, fc + 1))
                            DatoA = Split(fDatos, ";")
                            ' col is stepped back one so that the first pass of the loop, which
                            ' adds one, lands on the target column itself.
                            col -= 1

                            For iA = 0 To UBound(DatoA)
                                Dato = DatoA(iA)
                                col += 1
                                Accion = "iMd-fr1:" & iA.ToString & " or:" & orCSV & " l:" & linecmd
                                MaxMinCol(col)
                                Accion = "iMd-fr2:" & iA.ToString & " or:" & orCSV & " l:" & linecmd

                                orIn = ""
                                ' Header (h) and literal (l) rows write each value after variable
                                ' expansion, with no typing. A header row also records its last
                                ' column in numColumnas.
                                If orCSV = "moverowh" Then
                                    orIn = "h"
                                    ws.Cells(fila, col).Value = ChgVar(Dato)
                                    contaCeldas += 1
                                    numColumnas = col
                                End If
                                If orCSV = "moverowl" Then
                                    orIn = "l"
                                    ws.Cells(fila, col).Value = ChgVar(Dato)
                                    contaCeldas += 1

                                End If
                                If orCSV = "moverowt" Or orCSV = "moverowg" Then
                                    Accion = Accion & "moveTotal"
                                    esTotales = orCSV
                                End If

                                ' Other rows go through MoveCell with iA as the datatype index, so
                                ' the third value uses the third datatype code. A lone "'" becomes
                                ' an empty value.
                                If orIn = "" Then
                                    If tipoScript = "@XT" Then
                                        Accion = "qcydc"
                                        If GetLeft(Dato, 1) = "'" And GetRight(Dato, 1) = "'" Then
                                            If Len(Dato) = 1 Then
                                                Dato = Mid(Dato, 2)
                                            Else
                                                Dato = Mid(Dato, 2, Len(Dato) - 2)
                                            End If
                                        Else
                                            If GetLeft(Dato, 1) = "'" Then
                                                Dato = Mid(Dato, 2)
                                            End If
                                        End If
                                    End If

                                    Accion = "iMd-c:" & iA.ToString & "=" & Dato & " --or:" & orCSV & " " & linecmd
                                    MoveCell(Dato, fila, col, iA)
                                    Accion = "iMd-Af-c:" & iA.ToString & "=" & Dato & " --or:" & orCSV & " L:" & linecmd
                                End If

                                If estiloX <> "" Then
                                    Accion = "sty-11a"
                                    xlsGbEstilo(fila.ToString & "," & col.ToString, xlColor(coordA1), xlColor(coordA2), CType(Val(stylecub), Integer), xlColor(bordeTx), fDat, fontLinea)
                                    Accion = "sty-11b"
                                End If

                                If estiloT <> "" Then
                                    Accion = "sty-12a"
                                    xlsGbEstilo(fila.ToString & "," & col.ToString, xlColor(coordA1), xlColor(coordA2), CType(Val(stylecub), Integer), xlColor(bordeTx), fDat, fontLinea)
                                    Accion = "sty-12b"
                                End If
                            Next
                        End If
                        Accion = "bgl-flf01"
                        ' A font1 line applies only to the row or cell that follows it, and @XT
                        ' fonts are always cleared after each move. A font line keeps applying in
                        ' other dialects.
                        If GetLeft(fontLinea, 5).ToLower = "font1" Then fontLinea = ""
                        If tipoScript = "@XT" Then
                            fontLinea = ""
                        End If


                        ' The totals style is used for this row only. The saved style comes back
                        ' and estiloT is cleared for the next command.
                        If estiloT <> "" Then
                            coordA1 = estiloN(0) : coordA2 = estiloN(1) : stylecub = estiloN(2) : bordeTx = estiloN(3) : fDat = estiloN(4)
                        End If
                        estiloT = ""

                    ' Everything after the first comma is the ';'-separated list of type codes.
                    ' With no comma the list is empty separators and TipoDatos stays empty, so
                    ' MoveCell treats values as untyped.
                    Case "datatype", "tipodatos"
                        TipoDatos = ""
                        fa = InStr(1, linecmd, ",")
                        If fa < 1 Then
                            fDatos = ";;;;;;;;;;;;;;;;;;;;;;;;"
                        Else
                            fDatos = Trim(Mid(linecmd, fa + 1))
                            TipoDatos = fDatos
                        End If
                        arrTipoDatos = Split(fDatos, ";")
                        numTipoDatos = UBound(arrTipoDatos)
                    Case "autofit"
                        ' "off" only records the flag. Any other value auto-fits every used column
                        ' at once, measured over rows 1 to the last row.
                        If LCase(paramX) = "off" Then
                            xlAutoFit = "off"
                        Else

                            xlAutoFit = "on"

                            'mucho ojo no podemos hacer columns en filas a generar.

                            Dim nCols As Integer
                            nCols = ws.CalculateMaxUsedColumns
                            For colIn = 0 To nCols - 1
                                ws.Columns(colIn).AutoFit(1.0, ws.Rows(1), ws.Rows(ws.Rows.Count - 1))
                            Next

                        End If


                    Case "colsize", "sizecol"
                        ' sizecol: paramC is "CCcc" (two-digit 1-based first and last column) and
                        ' paramX is the width in character units, or "00" to auto-fit. paramN is
                        ' then set to "@xt" so that the unit switch below does nothing.
                        If orCSV = "sizecol" Then
                            colIni = CType(Val(Mid(paramC, 1, 2)), Integer)
                            colFin = CType(Val(Mid(paramC, 3, 2)), Integer)

                            For icol = colIni - 1 To colFin - 1
                                If paramX = "00" Then
                                    ws.Columns(icol).AutoFit(1.0, ws.Rows(1), ws.Rows(ws.Rows.Count - 1))
                                Else
                                    ws.Columns(icol).SetWidth(Val(paramX), LengthUnit.ZeroCharacterWidth)
                                End If
                            Next
                            paramN = "@xt"
                        End If

                        ' colsize: paramX is the 1-based column, paramC the width and paramN the
                        ' unit. Example: "colsize,3,2.5,cm" sets column index 2 to 2.5 cm. "auto"
                        ' and "@xt" do nothing here, and an unknown unit means character widths.
                        icol = CType(Val(paramX) - 1, Integer)
                        Select Case paramN.Trim.ToLower
                            Case "@xt"
                            Case "auto", "fit", "autofit"
                            Case "cm"
                                ws.Columns(icol).SetWidth(Val(paramC), LengthUnit.Centimeter)
                            Case "px", "pixel", "pixels"
                                ws.Columns(icol).SetWidth(Val(paramC), LengthUnit.Pixel)
                            Case "inch", "inches", "p", "pulgada", "pulgadas"
                                ws.Columns(icol).SetWidth(Val(paramC), LengthUnit.Inch)
                            Case "mm"
                                ws.Columns(icol).SetWidth(Val(paramC), LengthUnit.Millimeter)
                            Case Else
                                ws.Columns(icol).SetWidth(Val(paramC), LengthUnit.ZeroCharacterWidth)
                        End Select
                    Case "format"
                        ' "#,#" is masked as "#;#" before the comma split so that a format like
                        ' #,##0.00 stays one field, and it is restored afterwards. A plain
                        ' #,##0.00 gets a red negative section added.
                        linecmd = Replace(linecmd, "#,#", "#;#")
                        parAX = Split(linecmd, ",")
                        numFmt = UBound(parAX)
                        If numFmt >= 0 Then orden = parAX(0)
                        If numFmt >= 1 Then paramX = parAX(1)
                        If numFmt >= 2 Then paramC = parAX(2)
                        If numFmt >= 3 Then paramN = parAX(3)
                        paramX = Replace(paramX, "#;#", "#,#")
                        paramX = Replace(paramX, """", "")
                        If paramX = "#,##0.00" Then paramX = "#,##0.00;[Red]-#,##0.00"

                        ' paramC is "CCccC": two-digit 1-based first and last columns, with 'C' in
                        ' position 5 applying the format to whole columns. Example:
                        ' "format,0.00,0305C" formats column indexes 2 to 4.
                        iA1 = CType(Val(Mid(paramC, 1, 2)), Integer)
                        iA2 = CType(Val(Mid(paramC, 3, 2)), Integer)

                        If Mid(paramC, 5, 1) = "C" Then
                            For icol = iA1 - 1 To iA2 - 1
                                ws.Columns(icol).Style.NumberFormat = paramX
                            Next
                        End If

                    Case "sheet", "hoja"
                        ' A sheet command only resets the cursor and row extremes; it adds no
                        ' worksheet. MayorCol and MenorCol keep their values.
                        MayorRow = 0
                        MenorRow = 99999
                        ActualRow = 0
                        ActualCol = 0

                    Case "save", "saverow", "savecol"

                    Case "close", "closexl", "end", "fin", "*end", "endapi"
                        Accion = "RF-Close1 " & file2
                        ' AntesDeClose adds the trailing logo and version line before the save.
                        AntesDeClose()

                        Accion = "RF-Close2 " & file2
                        ' fGrabar is local and set on the first close, so later close lines in the
                        ' same run do not save again.
                        If fGrabar = False Then
                            fGrabar = True
                            Accion = "RF-Close2s " & file2
                            ef.Save(file2)
                            ExcelPdfEnd = True

                            Dim file3 As String = ""
                            Accion = "RF-TS-" & paramX & ", " & paramC & ", " & paramN & ", " & linecmd
                            ' When the line contains " * pdf", the workbook is saved again under
                            ' the same name with a .pdf extension. Example: C:\x\a.xlsx gives
                            ' C:\x\a.pdf, and a .xls name is handled by the second Replace.
                            If InStr(linecmd, " * pdf", CompareMethod.Text) > 0 Then
                                Accion = "RF-Close2sPdf " & file2
                                file3 = Replace(file2, ".xlsx", ".pdf")
                                If file3 = file2 Then
                                    file3 = Replace(file2, ".xls", ".pdf")
                                End If

                                ef.Save(file3)

                            End If


                            Accion = "RF-Close2em " & file2
                            Accion = "RF-Close2dd " & file2

                        End If

                    Case "saveas"
                        ' saveas: paramX is the folder, where any value starting with '*' means My
                        ' Documents, and paramC is the file name. A name without an extension gets
                        ' "-*&d-t.xlsx", so "saveas,*,informe" saves informe- plus the
                        ' yyMMdd-HHmmss timestamp in My Documents.
                        Accion = orCSV
                        file2 = paramC.Trim
                        If GetSoloExt(file2).Trim = "" Then
                            file2 += "-*&d-t.xlsx"
                        End If
                        If GetLeft(paramX.Trim, 1) = "*" Then paramX = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                        file2 = AddBarra(paramX) & file2
                        file2 = ChgVar(file2)
                        ef.Save(file2) 'Nombre fichero con root segun los casos
                        ExcelPdfEnd = True

                    Case "print"
                        Select Case paramX.ToLower
                            ' Only a yes value prints. paramC is a wait in seconds, paramN the
                            ' copy count (used only above 1) and paramF a printer name looked up
                            ' through PrinterGet. The line is also logged and counted among the
                            ' unsupported commands reported at the end.
                            Case "yes", "y", "si", "s"
                                drarotixLogAdd("error ordenPEND: " & linecmd, "")
                                ordenesMal += 1
                                If Val(paramC) > 0 Then
                                    ' dejar en espera x segundos
                                    drarotixModGen.Sleep(CInt(Val(paramC) * 1000))
                                End If

                                If Val(paramN) > 1 Then
                                    ws.PrintOptions.NumberOfCopies = Val(paramN)
                                End If

                                If paramF.Trim <> "" Then
                                    prtp = PrinterGet(paramF.Trim)
                                End If
                                If prtp <> "" Then
                                    ef.Print(PrinterGet(prtp))
                                Else
                                    ef.Print(PrinterGet(""))
                                End If

                        End Select

                    Case "setprint"
                        orImp = paramX
                        tdAtrib = paramC
                        ' Orientation is read from the first four letters of paramX, so "vertical"
                        ' and "landscape" both work. The same paramX is then tested in full
                        ' against the other options.
                        tipoImp = GetLeft(paramX.Trim, 4).ToLower

                        Select Case tipoImp
                            Case "ver", "vert", "port"
                                prtOptions.Portrait = True
                            Case "hor", "hori", "land"
                                prtOptions.Portrait = False
                        End Select

                        Select Case paramX.Trim.ToLower
                            Case "centerh"
                                prtOptions.HorizontalCentered = True
                            Case "centerv"
                                prtOptions.VerticalCentered = True
                            Case "center"
                                prtOptions.HorizontalCentered = True
                                prtOptions.VerticalCentered = True
                            Case "bw"
                                prtOptions.PrintBlackWhite = True
                            Case "repitecab", "repcab", "reprow"
                                repPrm = 1
                                prtOptions.PrintPagesInRows = True
                                drarotixLogAdd("error ordenPEND: " & linecmd, "")
                                ordenesMal += 1
                            Case "repcol", "repitecol"
                                repPrm = 1
                                drarotixLogAdd("error ordenPEND: " & linecmd, "")
                                ordenesMal += 1
                            Case "grid"
                                With prtOptions
                                    If UCase(tdAtrib) = "Y" Or UCase(tdAtrib) = "S" Then
                                        .PrintGridlines = True
                                    End If
                                    If UCase(tdAtrib) = "N" Then
                                        .PrintGridlines = False
                                    End If
                                End With
                            Case "lmarg", "marg1"
                                ' Margins are given in points and divided by 72, so 36 gives 0.5.
                                prtOptions.LeftMargin = Val(paramC) / 72
                            Case "tmarg", "marg2"
                                prtOptions.TopMargin = Val(paramC) / 72
                            Case "rmarg", "marg3"
                                prtOptions.RightMargin = Val(paramC) / 72
                            Case "bmarg", "marg4"
                                prtOptions.BottomMargin = Val(paramC) / 72
                            Case "zoom"
                                ' A positive zoom value sets FitToPage. Zero or an empty value
                                ' instead fits the width to one page, with the height count set to
                                ' 0.
                                If Val(tdAtrib) > 0 Then
                                    prtOptions.FitToPage = True
                                    drarotixLogAdd("error ordenPEND: " & linecmd, "")
                                    ordenesMal += 1
                                Else
                                    prtOptions.FitWorksheetWidthToPages = 1
                                    prtOptions.FitWorksheetHeightToPages = 0
                                End If

                            Case "fitpage"
                                ' tdAtrib is searched for digits: a 0 sets both fit counts to 0,
                                ' and a 2 or 3 fits the width to one page. When both kinds of
                                ' digit appear, the later test wins.
                                If InStr(1, tdAtrib, "0") > 0 Then
                                    prtOptions.FitWorksheetWidthToPages = 0
                                    prtOptions.FitWorksheetHeightToPages = 0
                                End If
                                If InStr(1, tdAtrib, "2") > 0 Or InStr(1, tdAtrib, "3") > 0 Then
                                    prtOptions.FitWorksheetWidthToPages = 1
                                    prtOptions.FitWorksheetHeightToPages = 0
                                End If

                            Case "paper", "papel"
                                If tdAtrib.ToLower = "a4" Then
                                    prtOptions.PaperType = PaperType.A4
                                End If
                                If tdAtrib.ToLower = "legal" Then
                                    prtOptions.PaperType = PaperType.Legal
                                End If
                                If tdAtrib.ToLower = "letter" Then
                                    prtOptions.PaperType = PaperType.Letter
                                End If
                        End Select

                        ' paramC selects the header or footer section and paramX is appended to
                        ' it, so repeated lines add to the same section.
                        Select Case paramC.Trim.ToLower
                            Case "lheader", "lhead", "cab1", "cabec1"
                                ws.HeadersFooters.DefaultPage.Header.LeftSection.Append(paramX)
                            Case "cheader", "chead", "cab2", "cabec2"
                                ws.HeadersFooters.DefaultPage.Header.CenterSection.Append(paramX)
                            Case "rheader", "rhead", "cab3", "cabec3"
                                ws.HeadersFooters.DefaultPage.Header.RightSection.Append(paramX)
                            Case "lfooter", "lfoot", "pie1"
                                ws.HeadersFooters.DefaultPage.Footer.LeftSection.Append(paramX)
                            Case "cfooter", "cfoot", "pie2"
                                ws.HeadersFooters.DefaultPage.Footer.CenterSection.Append(paramX)
                            Case "rfooter", "rfoot", "pie3"
                                ws.HeadersFooters.DefaultPage.Footer.RightSection.Append(paramX)
                        End Select

                    Case "calculate"

                    Case "+endm"
                        notaDebug = "joder ahora no se si hay close parece que no hace el save ????"
                    Case Else
                        ' Unknown commands are logged and counted. The run carries on, and the
                        ' count is shown at the end when xlDebug is Y.
                        drarotixLogAdd("error ordenPEND: " & linecmd, "")
                        ordenesMal += 1
                End Select
            End If
sigue:
        End While


        Accion = "endRunFile"

        FileClose(1)
        doStop.Stop()
        Dim ts As TimeSpan = doStop.Elapsed
        ' The elapsed time is formatted with two decimals and a trailing s, for example 3.20s.
        nameFile = Format(ts.TotalSeconds, "0.00s")
        Application.DoEvents()

        ' The summary goes both to the main log and to dorsaNex-end.log.
        TiempoTardadoScript = nameFile & "  Rows:" & MayorRow & "  Cols:" & MayorCol & "  Cells:" & Format(contaCeldas, "#,##0")
        msgBit = "script: (" & tipoScript & ") " & filebase & " (" & Format(RowExcel, "#,##0") & "lin)" & vbLf & "file: " & file2 & vbLf & TiempoTardadoScript
        drarotixLogAdd(msgBit, "")
        drarotixLogAdd(TiempoTardadoScript & " f:" & file2, "dorsaNex-end.log")
        'PARA QUE LO DEJE ABIERTO
        If iniComoCerrar <> "" Then
            modoAuto = False
        End If
        ' A visibility flag of visible, min or v opens the saved file. Outside automatic mode the
        ' user confirms first, and answering No skips the unsupported-command report as well.
        If xlvisible = "visible" Or xlvisible = "min" Or xlvisible = "v" Then
            If modoAuto = False Then
                Opmsg = ShowMsg(msgBit, "", "¿ Open Excel file ?", "pnt", "i", "YN", 40)
                If Opmsg <> MsgBoxResult.Yes Then
                    Return
                End If
            End If
            ruta = ExecCmd2(file2, "", "*ShellExecute", lblPie, "Open Excel", Panel4, True)
        Else
            If modoAuto = False Then
                Opmsg = ShowMsg(TiempoTardadoScript, "", "", "pnt", "i", "ok", 40)
            End If

        End If

        If ordenesMal > 0 Then
            If iniXlDebug = "Y" Then
                Opmsg = ShowMsg(ordenesMal & " Ordenes no soportadas.", "ver Log", "", "pnt", "i", "yn", 40)
                If Opmsg = MsgBoxResult.Yes Then
                    drarotixLogAdd("*show", "")
                End If
            End If

        End If
        Return

err_rf:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        ' A ShowError result of Retry carries on after the failing statement, so one bad line does not
        ' stop the script.
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the style string for a totals row: the ini [Style] entry named after the order, or a
    ''' built-in default. Example: moverowt gives "Blue,Linen,1,Navy,i" unless the ini overrides it.
    ''' An empty order gives "".
    ''' </summary>
    Private Function aplicarEstilo(ByVal orden As String) As String
        Dim estiloA As String
        Dim estiloB As String = ""
        If orden = "" Then
            Return ""
        End If

        If orden = "moverowt" Then
            estiloB = "Blue,Linen,1,Navy,i"
        End If
        If orden = "moverowg" Then
            estiloB = "Navy,Tan,6,Silver,Bi"
        End If

        estiloA = GetIni(apiExcelIni, "Style", orden, estiloB)
        Return estiloA

    End Function

    ''' <summary>
    ''' Expands *&amp; tokens in cadena. *&amp;usrNN is replaced with user variable NN; other tokens
    ''' go through chgVar2, one per pass, in the order listed, with longer names before their
    ''' prefixes (time6 before time, date6y before date). The loop ends when the first *&amp; left
    ''' is not a usr token and none of the known tokens matches. Example: with variables(3)="Norte",
    ''' "*&amp;usr03" gives "Norte".
    ''' </summary>
    Public Function ChgVar(ByVal cadena As String) As String
        Dim Accion As String
        Dim pos As Integer
        Dim ARGVAR As String = ""
        Dim xName As String
        Dim xNum As String

        On Error GoTo cv_err

        Accion = "chgvar-0"
        ChgVar = cadena

        pos = 1

        ARGVAR = ""
        While True
            Accion = "chgvar-ot"
            pos = 1
            pos = InStr(pos, cadena, "*&")
            If pos <= 0 Then Exit While
            Accion = "chgvar-usr"
            xName = "*&usr"
            If LCase(Mid(cadena, pos, Len(xName))) = xName Then
                xNum = Mid(cadena, pos + 5, 2)
                If Val(xNum) > 0 And Val(xNum) < 100 Then
                    ARGVAR = variables(CInt(Val(xNum)))
                    xName = xName & xNum
                End If
            Else
                Accion = "chgvar-xif"
                'fechas 
                If chgVar2(cadena, "*&time6", Format(Now, "HHmmss")) Then Continue While
                If chgVar2(cadena, "*&time", Format(Now, "HH:mm")) Then Continue While
                If chgVar2(cadena, "*&date6y", Format(Now, "yyMMdd")) Then Continue While
                If chgVar2(cadena, "*&date8y", Format(Now, "yyyyMMdd")) Then Continue While
                If chgVar2(cadena, "*&datetime", Format(Now, "yyMMddHHmmss")) Then Continue While
                If chgVar2(cadena, "*&date-time", Format(Now, "yyMMdd-HHmmss")) Then Continue While
                If chgVar2(cadena, "*&d-t", Format(Now, "yyMMdd-HHmmss")) Then Continue While
                If chgVar2(cadena, "*&date_time", Format(Now, "yyMMdd_HHmmss")) Then Continue While
                If chgVar2(cadena, "*&d_t", Format(Now, "yyMMdd_HHmmss")) Then Continue While
                If chgVar2(cadena, "*&date1", Format(Now, "dd-MM-yyyy")) Then Continue While
                If chgVar2(cadena, "*&date2", Format(Now, "dd-MMM-yyyy")) Then Continue While
                If chgVar2(cadena, "*&date3", Format(Now, "MM-dd-yyyy")) Then Continue While
                If chgVar2(cadena, "*&date4", Format(Now, "MMM-dd-yyyy")) Then Continue While
                If chgVar2(cadena, "*&date", Format(Now, "dd-MM-yyyy")) Then Continue While

                If chgVar2(cadena, "*&fh", GetFH("")) Then Continue While
                If chgVar2(cadena, "*&dt", GetFH("")) Then Continue While
                ' These tokens return fixed-width character slices of sysVar at set offsets. A
                ' short or empty sysVar gives an empty or shorter value.
                If chgVar2(cadena, "*&sys", Mid(sysVar, 201, 10)) Then Continue While
                If chgVar2(cadena, "*&user", Mid(sysVar, 211, 10)) Then Continue While
                If chgVar2(cadena, "*&jobx", Mid(sysVar, 221, 10)) Then Continue While
                If chgVar2(cadena, "*&jobn", Mid(sysVar, 231, 6)) Then Continue While
                If chgVar2(cadena, "*&pgmn", Mid(sysVar, 1, 10)) Then Continue While
                If chgVar2(cadena, "*&tmpl", Mid(sysVar, 11, 10)) Then Continue While
                If chgVar2(cadena, "*&fl", Mid(sysVar, 31, 21)) Then Continue While
                If chgVar2(cadena, "*&lic", variablesSys(9)) Then Continue While
                If chgVar2(cadena, "*&coprint", Mid(sysVar, 21, 10)) Then Continue While

                'Nuevos especiales 
                If chgVar2(cadena, "*&pcuser", Environ("username")) Then Continue While
                If chgVar2(cadena, "*&pcname", Environ("COMPUTERNAME")) Then Continue While

                Accion = "chgvar-gf"
                'Sino encuentra ninguna sale de la función
                Exit While

            End If

            Accion = "chgvar-cbr"
            ' For usr tokens the matched name, including its two digits, is cut out and ARGVAR put
            ' in its place.
            cadena = Mid(cadena, 1, pos - 1) & ARGVAR & Mid(cadena, pos + Len(xName))

        End While
        Return cadena

cv_err:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description

        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
        Return ChgVar
    End Function

    ''' <summary>
    ''' Replaces the first case-insensitive match of buscar in cadena with the trimmed replacement
    ''' and returns True; returns False with cadena unchanged when there is no match. cadena is
    ''' ByRef, so the caller's string is rewritten in place.
    ''' </summary>
    Public Function chgVar2(ByRef cadena As String, ByVal buscar As String, ByVal cambiar As String) As Boolean
        Dim pos As Integer
        Dim Accion As String = "cv2-0"
        Dim sDato As String = ""

        On Error GoTo cv2_err
        buscar = buscar.Trim.ToLower
        pos = InStr(1, cadena, buscar.Trim.ToLower, CompareMethod.Text)
        If pos <= 0 Then Return False
        Accion = "cv2-1"

        If LCase(Mid(cadena, pos, Len(buscar))) = buscar Then
            Accion = "cv2-2  (" & buscar & ") <--" & cadena & "  pk:" & pos.ToString

            'sustituye
            cadena = Mid(cadena, 1, pos - 1) & cambiar.Trim & Mid(cadena, pos + Len(buscar))
            Accion = "cv2-2-B"
            'Si sustituido
            Return True
        End If
        Return False

cv2_err:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then Resume Next
        Return False

    End Function

    ''' <summary>
    ''' Moves the row cursor to fila and widens MayorRow/MenorRow to include it. The later relative
    ''' moves and the closing logo position depend on these values.
    ''' </summary>
    Public Sub MaxMinRow(fila As Integer)
        '+Actualiza MAX y MIN fila procesadas
        ActualRow = fila
        If ActualRow > MayorRow Then
            MayorRow = ActualRow
        End If
        If ActualRow < MenorRow Then
            MenorRow = ActualRow
        End If

    End Sub

    ''' <summary>
    ''' Column counterpart of MaxMinRow. moverow calls it once for every value written.
    ''' </summary>
    Public Sub MaxMinCol(columna As Integer)
        '+Actualiza MAX y MIN columna procesadas
        ActualCol = columna
        If ActualCol > MayorCol Then
            MayorCol = ActualCol
        End If
        If ActualCol < MenorCol Then
            MenorCol = ActualCol
        End If

    End Sub

    Public Sub xlsGbEstilo(wRango As String, wColor As System.Drawing.Color, wColorBG As System.Drawing.Color, wBorde As Integer, wBordeColor As System.Drawing.Color, wAtributos As String, Optional wFont As String = "")
        Dim wFontName As String = ""
        Dim wFontSize As Integer = 0
        Dim Accion As String = "GbSt"
        Dim fontMM As Integer = 0
        Dim msgAtr As String = ""
        Dim auAttr As String = ""
        Dim wBold As Boolean
        Dim wItalic As Boolean
        Dim nFont As Integer
        Dim auCol1 As Integer
        Dim auCol2 As Integer

        On Error GoTo ErrGbSt
        If tipoScript = "@XT" Then
            ' font_xt1 positions: 1-4 font code, 6-7 size, 8-10 attribute letters, 11-12
            ' foreground palette index, 13-14 background index. Dashes mean unset and are
            ' stripped, so a code of "ari-" becomes Arial.
            wAtributos = Mid(font_xt1, 8, 3)
            wAtributos = Replace(wAtributos, "-", "")

            wFont = "Font," & Mid(font_xt1, 1, 4).Trim & "," & Mid(font_xt1, 6, 2)
            wFont = Replace(wFont, "-", "")

            If Mid(font_xt1, 11, 2).Trim <> "" And Mid(font_xt1, 11, 2) <> "--" Then
                nFont = CType(Val(Mid(font_xt1, 11, 2)), Integer) 'color
                wColor = xlColor(nFont)
            End If
            If Mid(font_xt1, 13, 2).Trim <> "" And Mid(font_xt1, 13, 2) <> "--" Then
                nFont = CType(Val(Mid(font_xt1, 13, 2)), Integer) 'colorBG

                wColorBG = xlColor(nFont)
            End If

        End If
        With ws
            Dim auAling As Integer = 0
            Dim i As Integer
            Dim auAttr1 As String
            Dim auStyle As Integer = 0


            For i = 1 To Len(wAtributos)
                auAttr1 = UCase(Mid(wAtributos, i, 1))
                Select Case auAttr1
                    Case "-"
                        wBold = False
                        wItalic = False
                        auStyle = 0

                    Case "B", "N"
                        wBold = True
                    Case "U", "S"
                        auStyle = 1 'UNDERLINE
                    Case "I"
                        wItalic = True
                    Case "L" ' Alineacion a la izquierda
                        auAling = 1
                    Case "C" ' Alineacion centrada
                        auAling = 2
                    Case "R" ' Alineacion a la derecha
                        auAling = 3
                    Case "F" ' Alineacion justificado
                        auAling = 4
                    Case "J"
                        auAling = 5

                    Case "<"
                        fontMM = 80
                    Case ">"
                        fontMM = 120
                    Case "+"
                        fontMM = 110
                    Case " "

                    Case Else
                        If iniXlDebug = "Y" Then
                            msgAtr = "error atrib-1:" & auAttr1 & " from " & wAtributos & " r:" & wRango
                            ShowMsg(msgAtr, "", "", "pnt", "i", "ok", 40)
                        End If
                        ' Unknown letters are always logged. A message box is shown too only when
                        ' xlDebug is Y.
                        drarotixLogAdd(msgAtr, "")
                End Select

            Next
            Accion = "GbSt-Font"
            If wFont.Trim <> "" Then
                Dim arFont() As String
                Dim cFont As String
                Dim numFont As Integer

                arFont = Split(wFont, ",")

                numFont = UBound(arFont)
                Accion = "GbSt-Font-1"
                cFont = arFont(1).Trim.ToLower
                Select Case cFont
                    ' Short font codes map to family names, and any other code is used as the font
                    ' name itself.
                    Case "tnr", "tnr-" : wFontName = "Times New Roman"
                    Case "ari", "ari-" : wFontName = "Arial"
                    Case "cn", "c", "cnew" : wFontName = "Courier New"
                    Case "msss", "ss" : wFontName = "Microsoft Sans Serif"
                    Case "mss", "s" : wFontName = "Serif"
                    Case "lc" : wFontName = "Lucida Console"
                    Case "wing" : wFontName = "Wingdings"
                    Case Else
                        wFontName = arFont(1).Trim
                End Select


                Accion = "GbSt-Font-2"
                ' The size is applied only from 1 to 99 and multiplied by 20, because GemBox font
                ' sizes are in twentieths of a point.
                If UBound(arFont) >= 2 Then wFontSize = Val(arFont(2))
                Accion = "GbSt-Font-3"
                If UBound(arFont) >= 3 Then
                    auAttr = arFont(3).Trim.ToUpper

                    For iAt As Integer = 1 To Len(auAttr)
                        auAttr1 = UCase(Mid(auAttr, iAt, 1)) ' letra
                        Select Case auAttr1
                            Case "-"
                                wBold = False
                                wItalic = False
                                auStyle = 0
                            Case "B", "N"
                                wBold = True
                            Case "U", "S"
                                auStyle = 1 'UNDERLINE

                            Case "I"
                                wItalic = True

                            Case "L" ' Alineacion a la izquierda
                                auAling = 1
                            Case "C" ' Alineacion centrada
                                auAling = 2
                            Case "R" ' Alineacion a la derecha
                                auAling = 3
                            Case "F" ' Alineacion justificado
                                auAling = 4
                            Case "J"
                                auAling = 5

                        End Select
                    Next
                End If
            End If

            Accion = "GbSt-RG"

            Dim arRG() As String = Split(wRango, ",")
            Dim rgFila As Integer = Val(arRG(0))
            Dim rgCol As Integer = Val(arRG(1))
            Dim auRg As String = CvtCeldaAlfa(rgFila, rgCol)
            Dim font1, font2, auSep As String


            If tipoScript = "@XT" Then
                Accion = "GbSt-RG-XT (" & font_xt1 & "," & font_xt2 & ")"
                ' In @XT, font_xt2 is "CCcc" plus an optional fifth letter: 1-based first and last
                ' columns. Without the letter the range covers those columns on the cell's row.
                ' Example: "0205" on row 4 gives B5:E5, because the zero-based row 4 is Excel row
                ' 5.
                If font_xt2.Trim <> "" Then
                    auCol1 = Val(Mid(font_xt2, 1, 2) - 1)
                    auCol2 = Val(Mid(font_xt2, 3, 2) - 1)
                    auSep = Mid(font_xt2, 5, 1).Trim

                    font1 = CvtColAlfa(auCol1)
                    If auSep.Trim = "" Then
                        font1 += (rgFila + 1).ToString
                    End If
                    font2 = CvtColAlfa(auCol2)
                    If auSep.Trim = "" Then
                        font2 += (rgFila + 1).ToString
                    End If

                    auRg = font1 & ":" & font2
                Else
                    auSep = ""
                    auRg = CvtCeldaAlfa(rgFila, rgCol)
                End If

                ' A 'C' in position 5 styles the columns one at a time, from the first to the
                ' last.
                If auSep = "C" Then
                    For ic As Integer = auCol1 To auCol2
                        font1 = CvtColAlfa(ic)
                        xlsGbStyleToRange(font1, wFontName, wFontSize, fontMM, wColor, wColorBG, wBordeColor, wBold, wItalic, auStyle, wBorde, auAling)
                    Next
                Else
                    xlsGbStyleToRange(auRg, wFontName, wFontSize, fontMM, wColor, wColorBG, wBordeColor, wBold, wItalic, auStyle, wBorde, auAling)
                End If

                ' auRg is cleared, so the general styling block below is skipped for @XT.
                auRg = ""
            End If
            Accion = "setBorde"
            If auRg.Trim <> "" Then
                ' The size is scaled once, below.
                xlsGbStyleToRange(auRg, wFontName, wFontSize, 0, wColor, wColorBG, wBordeColor, wBold, wItalic, auStyle, wBorde, auAling)
                With .Cells(auRg).Style

                    If wFontName <> "" Then
                        Accion = "GbSt-FontNS"
                        .Font.Name = wFontName
                        If wFontSize > 0 And wFontSize < 100 Then
                            .Font.Size = wFontSize * 20
                        End If
                    End If
                    Accion = "GbSt-FontSize<>"
                    If fontMM <> 0 Then
                        .Font.Size = .Font.Size * fontMM / 100
                    End If

                    Accion = "GbSt-Col1"
                    If wColor <> Nothing Then
                        .Font.Color = wColor
                    End If

                    Accion = "GbSt-Col1bg"
                    If wColorBG <> Nothing And wColorBG.ToArgb <> 0 Then
                        'Puede producir problemas de lentitud.
                        .FillPattern.SetSolid(wColorBG)
                    End If


                    Accion = "GbSt-B"
                    If wBold = True Then
                        .Font.Weight = ExcelFont.BoldWeight
                    Else
                        .Font.Weight = ExcelFont.NormalWeight
                    End If

                    Accion = "GbSt-I"
                    .Font.Italic = wItalic

                    Accion = "GbSt-U"
                    If auStyle <> 0 Then
                        .Font.UnderlineStyle = UnderlineStyle.Single
                    Else
                        .Font.UnderlineStyle = UnderlineStyle.None
                    End If


                    Accion = "GbSt-Borde"
                    If wBorde >= 0 Then
                        .Borders.SetBorders(MultipleBorders.Outside, wBordeColor, wBorde)

                    End If

                    Accion = "GbSt-AL"
                    .HorizontalAlignment = auAling

                End With
            End If


        End With

        Return

ErrGbSt:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If

        Return
    End Sub

    ''' <summary>
    ''' Applies font, colour, fill, weight, italic, underline, outline border and alignment to the
    ''' range named by xRange, resolved through GetCellRange. The method has no handler of its own,
    ''' so a range that cannot be resolved raises an error in the caller's On Error handler.
    ''' </summary>
    Public Sub xlsGbStyleToRange(xRange As String, wFontName As String, wFontSize As Integer, fontMM As Integer, wColor As System.Drawing.Color, wColorBG As System.Drawing.Color, wBordeColor As System.Drawing.Color, wBold As Boolean, wItalic As Boolean, wUnderline As Integer, wBorde As Integer, wAlign As Integer)
        Dim gRG As GemBox.Spreadsheet.CellRange = GetCellRange(ws, xRange)

        With gRG.Style

            If wFontName <> "" Then
                .Font.Name = wFontName
                If wFontSize > 0 And wFontSize < 100 Then .Font.Size = wFontSize * 20
            End If

            ' fontMM scales whatever size is set at this point, so calling with fontMM 0 leaves
            ' scaling to a later step.
            If fontMM <> 0 Then
                .Font.Size = .Font.Size * fontMM / 100
            End If

            ' A default (empty) colour leaves the font colour unchanged, and an empty or all-zero
            ' background leaves the fill unchanged.
            If wColor <> Nothing Then
                .Font.Color = wColor
            End If

            If wColorBG <> Nothing And wColorBG.ToArgb <> 0 Then
                'Puede producir problemas de lentitud.
                .FillPattern.SetSolid(wColorBG)
            End If


            If wBold = True Then
                .Font.Weight = ExcelFont.BoldWeight
            Else
                .Font.Weight = ExcelFont.NormalWeight
            End If

            .Font.Italic = wItalic

            If wUnderline <> 0 Then
                .Font.UnderlineStyle = UnderlineStyle.Single
            Else
                .Font.UnderlineStyle = UnderlineStyle.None
            End If

            If wBorde >= 0 Then
                .Borders.SetBorders(MultipleBorders.Outside, wBordeColor, wBorde)
            End If

            .HorizontalAlignment = wAlign

        End With

        Return

    End Sub

    ''' <summary>
    ''' Turns a colour argument into a Color. An empty value gives Color.Empty. Val reads numbers
    ''' and &amp;H hex text, so ColorConNombre output works here. 1 to 15 select a fixed palette, 0
    ''' goes through QBColor and is recorded in the ini under color-cvt, and any other value goes
    ''' through Color.FromArgb.
    ''' </summary>
    Public Function xlColor(colorX As String) As System.Drawing.Color
        Dim Accion As String
        Dim nCol As Integer

        On Error GoTo Err_Color
        Accion = "xlColor-t"
        If colorX.Trim = "" Then
            xlColor = Color.Empty
            Return xlColor
        End If

        Accion = "xlColor-0"
        nCol = Val(colorX)

        If nCol >= 0 And nCol <= 15 Then
            Accion = "xlColor-1n"
            Select Case nCol
                Case 1
                    Return Color.DarkBlue
                Case 2
                    Return Color.DarkGreen
                Case 3
                    Return Color.DarkCyan
                Case 4
                    Return Color.DarkRed
                Case 5
                    Return Color.DarkMagenta

                Case 6
                    Return Color.YellowGreen
                Case 7
                    Return Color.LightGray
                Case 8
                    Return Color.DarkGray

                Case 9 'blue
                    Return Color.Blue
                Case 10
                    Return Color.Green
                Case 11
                    Return Color.Cyan
                Case 12
                    Return Color.Red
                Case 13
                    Return Color.Magenta
                Case 14
                    Return Color.Yellow
                Case 15
                    Return Color.White
                Case Else
                    Accion = "xlColor-1"
                    xlColor = Color.FromArgb(QBColor(nCol))
                    notaDebug = colorX & " = " & xlColor.Name & ", know:" & xlColor.IsKnownColor & ", named:" & xlColor.IsNamedColor & ", rgb:" & xlColor.R & " " & xlColor.G & " " & xlColor.B & ", str:" & xlColor.ToString
                    WriteIni(apiExcelIni, "color-cvt", colorX, notaDebug)
                    Return xlColor
            End Select
        End If

        Accion = "xlColor-2"
        If nCol < 0 Then
            Accion = "xlColor-2-neg " & nCol.ToString
        End If
        ' Values above 15 or below 0 are used as a raw ARGB integer. Example: "&H0000FF" reads as
        ' 255.
        xlColor = Color.FromArgb(nCol)
        Return xlColor


Err_Color:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If

        Return xlColor
    End Function

    ''' <summary>
    ''' Writes one value to (wRow, wCol). When TipoDatos is set and wColFmt names a column, the type
    ''' code picks a number format and numeric storage; otherwise the value is stored as a number, a
    ''' date string or expanded text. On totals rows it writes the accumulated sum instead of the
    ''' value.
    ''' </summary>
    Public Sub MoveCell(ByVal wDato As String, ByVal wRow As Integer, ByVal wCol As Integer, Optional ByVal wColFmt As Integer = -1)
        '' move, <columna>, <fila>, <contenido de la celda> utiliza datatype
        Dim Accion As String
        Dim formatoStr As String
        Dim forValor As String
        Dim auDec As String
        Dim auZ As Boolean
        Dim fHo As Boolean = False
        Dim formato As String
        Dim auAtr1 As String
        Dim auY1e As Integer
        Dim auY1r As Integer
        Dim i As Integer

        On Error GoTo ErrMv
        Accion = "MoveCell"
        ' On a totals row with no *total column, nothing is written and the cell is not counted.
        If hayTotales = False And esTotales.Trim <> "" Then
            Return
        End If

        'en Tipodatos tenemos dentro del array el formato a aplicar a las celdas
        formatoStr = ""
        If TipoDatos.Trim = "" Then
            GoTo no_tipo_datos
        End If
        ' A negative wColFmt, or an index past the last type code, leaves formatoStr empty, and
        ' the value takes the untyped path.
        If wColFmt >= 0 And numTipoDatos >= wColFmt Then
            Accion = "MoveCell-td-" & numTipoDatos.ToString & "-" & wColFmt.ToString
            formatoStr = arrTipoDatos(wColFmt).Trim.ToLower
        End If
        If formatoStr = "" Then
            GoTo no_tipo_datos
        End If

        formato = ""
        forValor = ""
        auDec = ""
        fHo = False
        auZ = False
        auY1e = 0

        '    d6	dd-MM-yy	Fecha corta	12-03-17
        '    d8   dd-MM-yyyy	Fecha larga	12-03-2017
        '    y6	yy-MM-dd	Fecha corta	17-03-12
        '    y8   yyyy-MM-dd	Fecha larga	2017-03-12
        'valores fecha pasado a formato excel
        '    xlsFmt"d-m-yy;@"	dd-MM-yy	Fecha corta	30-5-17	
        '    xlsFmt"d-m-yyyy;@"	dd-MM-yyyy	Fecha larga	30-5-2017	
        '    xlsFmt"yy-m-d;@"    yy-MM-dd	Fecha corta	17-5-30	
        '    xlsFmt"yyyy-m-d;@"  yyyy-MM-dd	Fecha larga	2017-5-30

        Accion = "MoveCell-1"
        Select Case formatoStr.Trim.ToLower
            Case "d6"
                formato = "d-m-yy;@"
                ' Date codes are blanked out after use so that their letters and digits do not
                ' also trigger the number rules below.
                formatoStr = Replace(formatoStr, "d6", "  ")
            Case "d8"
                formato = "d-m-yyyy;@"
                formatoStr = Replace(formatoStr, "d8", "  ")
            Case "y6"
                formato = "yy-m-dd;@"
                formatoStr = Replace(formatoStr, "y6", "  ")
            Case "y8"
                formato = "yyyy-m-dd;@"
                formatoStr = Replace(formatoStr, "y8", "  ")
        End Select

        Accion = "MoveCell-2"

        ' The type letters are: m adds thousands separators; d gives 2 decimals and N gives 0; a
        ' '0' turns zeros into '#'; Z adds a third section for zero values; digits 1 to 5 set the
        ' decimals, the highest present winning; '>' and '<' scale the font; A gives text format;
        ' F gives the ini date format.
        If InStr(formatoStr, "m", CompareMethod.Text) > 0 Then forValor = "m"

        If InStr(formatoStr, "d", CompareMethod.Text) > 0 Then auDec = "2"
        If InStr(formatoStr, "N", CompareMethod.Text) > 0 Then auDec = "0"

        If InStr(formatoStr, "0") > 0 Then
            If auDec = "" Then auDec = "0"
            fHo = True
        End If

        If InStr(formatoStr, "Z", CompareMethod.Text) > 0 Then
            auZ = True
            fHo = False
        End If
        If InStr(formatoStr, "1") > 0 Then auDec = "1"
        If InStr(formatoStr, "2") > 0 Then auDec = "2"
        If InStr(formatoStr, "3") > 0 Then auDec = "3"
        If InStr(formatoStr, "4") > 0 Then auDec = "4"
        If InStr(formatoStr, "5") > 0 Then auDec = "5"
        If InStr(formatoStr, ">") > 0 Then auY1e = 120
        If InStr(formatoStr, "A", CompareMethod.Text) > 0 Then formato = "@"
        If InStr(formatoStr, "<") > 0 Then auY1e = 80

        Accion = "MoveCell-MF"
        ' Example: "mn" gives "#,##0;[Red]-#,##0". Adding a '0' would turn every 0 into '#'. A Z
        ' appends ";#".
        If auDec <> "" Then
            formato = "0"
            If auDec > "0" Then
                formato = drarotixModGen.GetString(CType(Val(auDec), Integer), formato)
                formato = "0." & formato
            End If
            If forValor = "m" Then formato = "#,##" & formato
            If fHo = True Then formato = Replace(formato, "0", "#")
            formato = formato & ";[Red]" & "-" & formato

            If auZ = True Then
                formato = formato & ";#"
            End If
        End If

        If InStr(formatoStr, "F", CompareMethod.Text) > 0 Then formato = edicionF

        ' When no format came from the codes, each letter g-l or o-w is looked up in the ini
        ' [Format] section, and the first non-empty entry is used.
        If formato.Trim = "" Then
            Accion = "fmtNo"
            For i = 1 To Len(formatoStr)
                auAtr1 = Mid(formatoStr, i, 1).ToLower ' letra
                If auAtr1 <> " " Then
                    Select Case auAtr1
                        Case "g" To "l", "o" To "w"
                            formato = GetIni(apiExcelIni, "Format", auAtr1, "").Trim
                            If formato <> "" Then
                                Exit For
                            End If
                    End Select
                End If
            Next
        End If

        Accion = "MoveCell-MC"
        ' Any decimal setting makes the stored value numeric through Val, so non-numeric text
        ' under a numeric code is stored as 0.
        If auDec <> "" Then
            ws.Cells(wRow, wCol).Value = Val(wDato)
        Else
            ws.Cells(wRow, wCol).Value = wDato
        End If

        If hayTotales = True And esTotales.Trim <> "" Then
            Dim fColFun As String
            Dim fT As Double

            fColFun = colFunciones(wCol)
            ' The totals row writes totalesG for moverowg and totales otherwise, in columns whose
            ' colfun entry has *total and whose type is numeric, then clears totales for that
            ' column. Every other cell on the row is blanked.
            If auDec <> "" And InStr(fColFun, "*total") > 0 Then
                If esTotales = "moverowg" Then
                    fT = totalesG(wCol)
                Else
                    fT = totales(wCol)
                End If
                ws.Cells(wRow, wCol).SetValue(fT)
                totales(wCol) = 0
            Else
                ws.Cells(wRow, wCol).SetValue("")
            End If
        Else
            ' Ordinary typed numeric values add to both the subtotal and the grand-total arrays of
            ' their column.
            If auDec <> "" And IsNumeric(wDato) Then
                totales(wCol) += Val(wDato)
                totalesG(wCol) += Val(wDato)
            End If
        End If

        Accion = "MoveCell-FC"
        If formato <> "" Then
            ws.Cells(wRow, wCol).Style.NumberFormat = formato
        End If

        ' The font size is scaled after the value is written: '>' gives 120% and '<' gives 80%.
        If auY1e <> 0 Then
            auY1r = ws.Cells(wRow, wCol).Style.Font.Size
            ws.Cells(wRow, wCol).Style.Font.Size = auY1r * auY1e / 100
        End If
        GoTo fin_mvcell

no_tipo_datos:
        Accion = "MoveCell-VT"
        ' Untyped numbers, with or without '.' or ',', are stored through Val, a ',' read as the
        ' decimal point. Dates stay as text, and any other text gets its *& tokens expanded.
        If IsNumeric(wDato) Then
            ' Example: "1234,5" is stored as 1234.5, and "42" as 42.
            If InStr(1, wDato, ".") Or InStr(1, wDato, ",") Then
                fHo = True
                If wDato <> "" Then
                    ws.Cells(wRow, wCol).Value = Val(Replace(wDato, ",", "."))
                Else
                    ws.Cells(wRow, wCol).Value = wDato
                End If
            Else
                fHo = False
                ws.Cells(wRow, wCol).Value = Val(wDato)
            End If
        Else
            If IsDate(wDato) Then
                ws.Cells(wRow, wCol).Value = wDato
            Else
                ws.Cells(wRow, wCol).Value = ChgVar(wDato)
            End If
        End If
fin_mvcell:
        Accion = "MoveCell-End"
        contaCeldas += 1

        Return

ErrMv:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Converts a colour name to "&amp;H" hex text for xlColor. Hex or numeric input is returned as
    ''' it is, Spanish names map to .NET names, and '+' adds Dark while '-' adds Light. Example:
    ''' "+azul" gives DarkBlue, whose ARGB FF00008B gives "&amp;H00008B" once the leading FF is
    ''' dropped.
    ''' </summary>
    Public Function ColorConNombre(NombreDeColor As String) As String
        Dim Accion As String
        Dim resColor As String
        Dim rCod As String

        Dim auColor1 As Integer


        On Error GoTo ErrColorNom
        Accion = "ccN"
        rCod = NombreDeColor.Trim

        If GetLeft(rCod, 2).ToUpper = "&H" Then
            Return rCod
        End If

        If IsNumeric(rCod) Then
            Return rCod
        End If

        Dim fa As Integer = InStr(rCod, "+")
        Dim fc As Integer = InStr(rCod, "-")

        If fa > 0 Then
            rCod = Replace(rCod, "+", "")
        End If

        If fc > 0 Then
            rCod = Replace(rCod, "-", "")
        End If


        Select Case rCod.ToLower
            'Nombres de color en castellano pasados al nombre estandar
            Case "azul"
                rCod = "Blue"
            Case "rojo"
                rCod = "Red"
            Case "negro"
                rCod = "Black"
            Case "blanco"
                rCod = "White"
            Case "amarillo"
                rCod = "Yellow"
            Case "verde"
                rCod = "Green"
            Case "gris"
                rCod = "Gray"
            Case "naranja"
                rCod = "Orange"
            Case "rosa"
                rCod = "Pink"
        End Select

        If fa > 0 Then
            rCod = "Dark" & rCod
        End If

        If fc > 0 Then
            rCod = "Light" & rCod
        End If

        Accion = "ccN-1"
        auColor1 = System.Drawing.Color.FromName(rCod).ToArgb
        Accion = "ccN-2"
        resColor = String.Format("{0:x6}", auColor1).ToUpper
        If Len(resColor) = 8 And GetLeft(resColor, 2) = "FF" Then
            resColor = resColor.Substring(2)
        End If
        resColor = "&H" & resColor

        Return resColor

ErrColorNom:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
        Return ColorConNombre

    End Function

    ''' <summary>
    ''' Called by the close command before saving: it anchors the logo three rows below the last
    ''' written row in column index 2, then writes a version and credit line two rows further down
    ''' in column index 4. Example: with MayorRow 20, the logo goes at (23,2) and the text at
    ''' (25,4).
    ''' </summary>
    Public Sub AntesDeClose()
        Dim Accion As String
        Dim rAlf As String
        Dim LastCol As String
        Dim ImagFile As String
        Dim i As Integer

        On Error GoTo Err_befClose
        Accion = "befClose"
        For i = 0 To numTipoDatos - 1
            rAlf = arrTipoDatos(i).Trim.ToLower

            If InStr(rAlf, "d") > 0 Or InStr(rAlf, "n") Then
                Dim ra1 As String = CvtCeldaAlfa(1, i + 1)
                Dim ra2 As String = CvtCeldaAlfa(MayorRow, i + 1)
                Dim ra3 As String = ra1 & ":" & ra2
            End If
        Next

        ' The anchor is the cell name from CvtCeldaAlfa, which ws.Pictures.Add takes as its
        ' position.
        LastCol = CvtCeldaAlfa(MayorRow + 3, 2)
        Accion = "befClose-LogoE1"
        ' Uses sample2.png from %APPDATA%\drarotix when present; otherwise the embedded resource
        ' is first written to %TEMP%.
        ImagFile = AddBarra(Environ("appdata") & "\drarotix") & "sample2.png"
        If ExisteFile(ImagFile) Then
            ws.Pictures.Add(ImagFile, LastCol)
        Else
            Accion = "befClose-LogoE2"
            Dim filetmp As String
            filetmp = AddBarra(Environ("temp")) & "sample2.png"

            Accion = "befClose-LogoE3"
            My.Resources.sample2.Save(filetmp)

            Accion = "befClose-LogoE4"
            ws.Pictures.Add(filetmp, LastCol) 'Se crea la imagen -- Es un Logo 
        End If

        Dim tstamp As String
        tstamp = getVersion("")
        ws.Cells(MayorRow + 5, 4).SetValue(tstamp & " (c) Vendor Software (www.vendor.example)")    'Sumamos una fila mas y ponemos datos
        Return
Err_befClose:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
        Return
    End Sub

    ''' <summary>
    ''' Returns an A1-style name for (Row, Col), first from the GemBox cell's own Name. If that is
    ''' empty, it builds the name by hand: column 1-26 maps to A-Z, 27-52 to AA-AZ and 53-78 to
    ''' BA-BZ, followed by the row number. A column below 1 gives "", and one above 78 gives
    ''' "ERROR".
    ''' </summary>
    Public Function CvtCeldaAlfa(Row As Integer, Col As Integer) As String
        Dim Accion As String
        Dim Regreso As String = ""
        Dim nCelda As String = Row.ToString & "," & Col.ToString
        Dim vuelta As String
        Dim auSubr As Integer
        Dim nAscii As Integer
        Dim coAlf As String

        On Error GoTo ErrCvtCeldaAlfa
        Accion = "CvtCellAlf-1a-" & nCelda
        Accion = "CvtCellAlf-1b-" & nCelda
        vuelta = ws.Cells(Row, Col).Name
        If vuelta <> "" Then
            Return vuelta
        End If
        Accion = "CvtCellAlf-2-" & nCelda
        Regreso = ""
        If Col < 1 Then
            Return Regreso
        End If
        If Col > 78 Then
            MsgBox("TOPE-COL-78")
            Regreso = "ERROR"
            Return Regreso
        End If


        auSubr = Col
        If Col > 26 And Col < 53 Then
            auSubr = Col - 26
        End If
        If Col > 52 And Col < 79 Then
            auSubr = Col - 52
        End If

        nAscii = 64 + auSubr
        ' Example: Col 30 gives auSubr 4, so the letter is D and the prefix makes it AD.
        coAlf = Convert.ToChar(nAscii)

        If Col > 26 And Col < 53 Then ' Columnas entre AA y AZ
            coAlf = "A" & coAlf
        End If

        If Col > 52 Then
            coAlf = "B" & coAlf
        End If
        Regreso = coAlf & Trim(Str(Row))
        Return Regreso


ErrCvtCeldaAlfa:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If

        Return CvtCeldaAlfa

    End Function

    ''' <summary>
    ''' Returns only the column letters, by naming the cell in row 1 of that column and dropping the
    ''' last character, the single row digit. Example: column index 2 gives cell C2, trimmed to C.
    ''' </summary>
    Public Function CvtColAlfa(Col As Integer) As String
        Dim celda As String = CvtCeldaAlfa(1, Col)
        Return GetLeft(celda, Len(celda) - 1)
    End Function

    ''' <summary>
    ''' Resolves range text to a GemBox range: "A1:C3" becomes a subrange, text starting with a
    ''' digit names a whole row, text not ending in a digit (such as "C") names a whole column, and
    ''' anything else is a single cell. Empty text returns Nothing.
    ''' </summary>
    Public Function GetCellRange(sheet As ExcelWorksheet, range As String) As CellRange
        Dim Accion As String

        On Error GoTo ErrGcr
        Accion = "gcr-1-" & range
        If String.IsNullOrEmpty(range) Then
            Return Nothing
        End If

        Accion = "gcr-2-" & range
        Dim index As Integer = range.IndexOf(":"c)
        If index <> -1 Then
            Return sheet.Cells.GetSubrange(range.Remove(index), range.Substring(index + 1))
        End If

        Accion = "gcr-3-" & range
        If [Char].IsDigit(range, 0) Then
            Return sheet.Rows(range).Cells
        End If

        Accion = "gcr-4-" & range
        If Not [Char].IsDigit(range, range.Length - 1) Then
            Return sheet.Columns(range).Cells
        End If
        Accion = "gcr-5-" & range

        Return sheet.Cells.GetSubrange(range, range)
ErrGcr:
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Accion, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Draws an outline border. Dato1 is "CCCLG": a three-letter colour code (or "-NN" for palette
    ''' index NN), a line-type digit and a thickness digit. Dato2 is "ccCC" columns (1-based),
    ''' optionally followed by a start row and a two-digit height; without it, the border goes on
    ''' the current cursor cell.
    ''' </summary>
    Private Sub CambiaBorde(ByVal tipo As String, ByVal Dato1 As String, ByVal Dato2 As String, ByVal AcRow As Integer, ByVal AcCol As Integer)
        On Error GoTo Err_Borde
        Dim ColorBorde As String = GetLeft(Dato1, 3)
        Dim TipoLinea As String = Mid(Dato1, 4, 1)
        Dim GrosBorde As String = Mid(Dato1, 5, 1)
        Dim rangeCol1, rangeCol2 As String
        rangeCol1 = ""
        rangeCol2 = ""
        Dim rangeRow1 As Integer = AcRow
        Dim rangeRow2 As Integer = AcRow
        Dim Accion As String
        Dim Sec As String

        If Len(Dato2) >= 4 Then
            rangeCol1 = Mid(Dato2, 1, 2)
            rangeCol2 = Mid(Dato2, 3, 2)
        End If

        ' Fila inicial y altura del rango
        If Len(Dato2) = 8 Then
            rangeRow1 = CType(Val(Mid(Dato2, 5, 2)), Integer)
            Dim h As Integer = CType(Val(GetRight(Dato2, 2)), Integer)
            rangeRow2 = rangeRow1 + h - 1
        End If
        If Len(Dato2) = 10 Then
            rangeRow1 = CType(Val(Mid(Dato2, 5, 4)), Integer)
            Dim h As Integer = CType(Val(GetRight(Dato2, 2)), Integer)
            rangeRow2 = rangeRow1 + h - 1
        End If

        Dim Colr As Integer = 0

        Accion = ""
        ' fijamos el color
        Select Case UCase(ColorBorde)
            Case "BLK", "NEG"
                Colr = 0
            Case "GRN", "VER"
                Colr = 2
            Case "BLU", "AZU"
                Colr = 1
            Case "CYN"
                Colr = 3
            Case "MAG"
                Colr = 5
            Case "YLW", "AMA"
                Colr = 6
            Case "WHT", "BLA"
                Colr = 7
        End Select

        If GetLeft(ColorBorde, 1) = "-" Then
            Dim ColEx As String = Mid(Dato1, 2, 2)
            If ColEx >= "00" And ColEx <= "15" Then
                Colr = CType(Val(ColEx), Integer)
            End If
        End If

        Dim EstiloBorde As Integer = 1
        ' Line types 1 to 4 map to style numbers 1, 2, 5 and 6, and any other value gives 1.
        ' Thickness 2 then raises 0 or 1 to 3 and 2 or 5 to 8, and thickness 7 forces 6. Example:
        ' "BLU22" ends as style 8.
        If Val(TipoLinea) > 0 And Val(TipoLinea) <= 4 Then
            Select Case Val(TipoLinea)
                Case 0
                    EstiloBorde = 0
                Case 1
                    EstiloBorde = 1
                Case 2
                    EstiloBorde = 2
                Case 3
                    EstiloBorde = 5
                Case 4
                    EstiloBorde = 6
                Case Else
                    EstiloBorde = CType(Val(TipoLinea), Integer)
            End Select
        Else
            EstiloBorde = 1
        End If

        Select Case Val(GrosBorde)
            Case 2
                Select Case EstiloBorde
                    Case 0, 1
                        EstiloBorde = 3
                    Case 2, 5
                        EstiloBorde = 8
                End Select
            Case 7
                EstiloBorde = 6
        End Select
        Dim fa As Integer 'inicio ref base 0, columna inicial
        Dim fc As Integer
        Dim cfa As String 'celda inicial
        Dim cfc As String
        Dim celRange As String 'rango formato GetCellRange(ws, "C3")

        If Len(rangeCol1) > 0 Then
            ' The columns are shifted to zero-based before naming the corners. For example, "0204"
            ' covers column indexes 1 to 3.
            fa = CType(Val(rangeCol1) - 1, Integer)
            cfa = CvtCeldaAlfa(rangeRow1, fa)
            fc = CType(Val(rangeCol2) - 1, Integer)
            cfc = CvtCeldaAlfa(rangeRow2, fc)

            celRange = cfa & ":" & cfc
        Else
            celRange = CvtCeldaAlfa(AcRow, AcCol)
        End If
        Dim gRG As GemBox.Spreadsheet.CellRange = GetCellRange(ws, celRange)

        With gRG.Style
            .Borders.SetBorders(MultipleBorders.Outside, xlColor(Colr.ToString), EstiloBorde)
        End With

        Return
Err_Borde:
        If Trim(Accion) = "" Then Accion = "cBORDE"

        Sec = Accion & vbLf & "BORDER. " & Dato1 & "," & Dato2 & vbLf & "Active: " & Str(AcRow) & "," & Str(AcCol)
        Dim appErr As String = Err.Number.ToString & vbLf & Err.Description
        Dim appRes As Integer = ShowError(appErr, Sec, New System.Diagnostics.StackFrame().GetMethod().Name)
        If appRes = MsgBoxResult.Retry Then
            Resume Next
        End If

    End Sub

End Class
