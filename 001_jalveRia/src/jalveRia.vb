Imports System.IO

''' <summary>
''' Fills Word templates from command scripts with GemBox.Document and then prints, saves, converts
''' to PDF, mails or faxes them, keeping all working state in module-level fields and parallel
''' arrays. Main reads settings from an ini file in the per-user application-data folder, shows
''' frmMain, logs the elapsed time and ends the process. A field table in the fld* arrays (entries 1
''' to numFld) drives TrataLinea, which cuts values out of spool lines and, through AddExcelScript,
''' appends Move lines to the script that CreaScript opened on file number nfs, so CreaScript has to
''' run first. UpdateWord replays a command script: each line is split on commas and its first field
''' picks an action; "new" loads the template into gbDocument, "move" replaces &amp;name&amp;
''' placeholders in it, and "new" or "endapi" outputs the previous document using the settings
''' gathered by earlier lines. CambiaVariable, CambiaFormato, LimpiaFax and SendMail are the value
''' and delivery helpers those actions call.
''' </summary>
Module jalveRia
    ' Editado 231016 jalveRia version [Y]
    ' Editado 240911 jalveRia version [Y]
    Public veces, numFile As Integer
    ''' <summary>
    ''' Holds the trimmed process command line. Main searches it for the *HIDE, *AUTO and *FP=
    ''' markers anywhere in the text, so their order and position do not matter.
    ''' </summary>
    Public comando As String
    ''' <summary>
    ''' Holds the document that every script action works on. It stays Nothing until a "new" line in
    ''' UpdateWord loads docbase into it; "move" replaces placeholders in it and "new"/"endapi"
    ''' print, convert or save it, so both need an earlier "new".
    ''' </summary>
    Private gbDocument As GemBox.Document.DocumentModel
    '-----------------
    ' Parms para Main
    '-----------------
    Public paramPC As String
    Public paramAuto As Integer
    Public paramFP As String
    Public appDir As String
    Public pgmVersion As String
    Public paramFN As String
    Public sFile As String
    Public FileIniTemp As String
    Public fIni As String
    ''' <summary>
    ''' Raw value of the SaveAs key in the ApiWord section of the ini file; it is empty when the key
    ''' is missing.
    ''' </summary>
    Public iniSaveAs As String
    ''' <summary>
    ''' Set to "Y" only when the ini Log key is non-empty; otherwise it is left unset.
    ''' </summary>
    Public iniLog As String
    ''' <summary>
    ''' The ini WinInfo value, "M" when the key is absent. Main treats "0" the same as the *HIDE
    ''' marker.
    ''' </summary>
    Public iniWinInfo As String
    ''' <summary>
    ''' Free-form ini option string. UpdateWord looks for "*OpenCopy" in it, ignoring case, to
    ''' decide whether to work on a temporary copy of the template.
    ''' </summary>
    Public iniOptions As String
    Public Timer1 As Object
    Public Timer2 As Object
    ''' <summary>
    ''' Path of the template that "new" loads. "open" and "opendoc" set it; with *OpenCopy it points
    ''' at a copy in TEMP, which UpdateWord deletes after the script ends.
    ''' </summary>
    Public docbase As String
    ''' <summary>
    ''' File-name part of docbase; Main writes it into the closing log line.
    ''' </summary>
    Public docSolo As String
    ''' <summary>
    ''' Count of active entries in the EvitarLin* arrays.
    ''' </summary>
    Public numEvitarLin As Integer
    Public AfterRow As Integer
    ''' <summary>
    ''' Number of active field definitions. Every loop over the fld* arrays runs from 1 to numFld,
    ''' so entry 0 is never used and numFld must not exceed 400.
    ''' </summary>
    Public numFld As Integer
    ''' <summary>
    ''' Running counter, bumped once by CreaScript and once per AddExcelScript call; it appears in
    ''' the CreaScript error report.
    ''' </summary>
    Public numScript As Long
    ''' <summary>
    ''' Number of Script1 lines that CreaScript copies, starting at index 1.
    ''' </summary>
    Public numScript1 As Long
    Public numScript2 As Long
    Public numScript9 As Integer
    ''' <summary>
    ''' File number of the open script output. CreaScript assigns and opens it and AddExcelScript
    ''' prints to it; neither of them closes it.
    ''' </summary>
    Public nfs As Integer
    ''' <summary>
    ''' Full path of the script written on nfs: appDir, then soloFileScript, then ".@xt".
    ''' </summary>
    Public FileScript As String
    Public soloFileScript As String
    Public LastRow As Long
    ''' <summary>
    ''' Trim mode that AddExcelScript applies before formatting: 1 strips leading spaces, 2 strips
    ''' trailing ones and 3 strips both. Any other value leaves the text as it is.
    ''' </summary>
    Public AutoSize As Integer
    Public SizeMode As String
    Public numFinCampos As Integer
    ''' <summary>
    ''' Written into the "fields info" log entry when the script reaches a "+endm" line.
    ''' </summary>
    Public NombresDeCampo As String
    Public proxLinBold As Integer
    Public proxLinItalic As Integer
    Public proxLinFont As Integer
    Public proxLinColor As Integer
    Public proxLinBorde As Integer
    Public ProxFont As String
    Public UltimaLinBorrada As Boolean
    Public iniDebug As Integer
    Public modoDB As Integer
    ''' <summary>
    ''' Record id of the line being processed. TrataLinea skips any field whose fldIdReg is set and
    ''' differs from this value.
    ''' </summary>
    Public IdRegEste As String
    Public IdRegNext As String
    Public numFaxes As Integer
    Public iniPcDocPath As String
    Public iniCompany As String
    Public FaxAsunto As String
    ''' <summary>
    ''' Fax number fields, filled by AddExcelScript or by "move" lines. Fax0 is passed through
    ''' LimpiaFax each time it is set.
    ''' </summary>
    Public Fax0 As String
    Public Fax1 As String
    Public Fax2 As String
    ''' <summary>
    ''' Night-send answer from the "ifax" prompt, stored as "1" or "0".
    ''' </summary>
    Public FaxNoche As String
    Public pcName As String
    Public UserName As String
    ''' <summary>
    ''' PDF switch for UpdateWord: empty means no PDF. "savepdf" sets it to "Y", or to its
    ''' lower-cased third field, once both the folder and the file name are known.
    ''' </summary>
    Public ModePDF As String = ""
    ''' <summary>
    ''' Folder and file joined by "savepdf". When it contains "&amp;&amp;", the flush expands
    ''' variables in the folder and file parts separately.
    ''' </summary>
    Public pathPdf As String
    Public OS As String
    ''' <summary>
    ''' eMail2 to eMail10 receive fields 2 to 10 of the last "email", "emailpdf" or "emailword"
    ''' line, so one shared set serves every pending send. SendMail maps them to command-line
    ''' switches.
    ''' </summary>
    Public eMail2 As String
    Public eMail3 As String
    Public eMail4 As String
    Public eMail5 As String
    Public eMail6 As String
    Public eMail7 As String
    Public eMail8 As String
    Public eMail9 As String
    Public eMail10 As String

    ''' <summary>
    ''' ANSI Win32 entry points for the user and computer names. With a ByVal String buffer, the
    ''' caller must pass a string already padded to nSize characters, because the API writes into
    ''' it.
    ''' </summary>
    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Eight parallel arrays indexed 0 to 200; the same index describes one entry across all of
    ''' them.
    ''' </summary>
    Public EvitarLin(200) As String
    Public EvitarLinLin(200) As Integer
    Public EvitarLinPos(200) As Integer
    Public EvitarLinLen(200) As Integer
    Public EvitarLinAction(200) As String
    Public EvitarLin5(200) As String
    Public EvitarLin6(200) As String
    Public EvitarLinCount(200) As Integer
    ''' <summary>
    ''' Field table stored as parallel arrays indexed 0 to 400. It holds fldPage (0 means the main
    ''' body), the inclusive line range fldLin1 to fldLin2, the start column fldPos and length
    ''' fldOff, plus the name, cell reference and format. Entry n of each array belongs to field n.
    ''' </summary>
    Public fldPage(400) As Integer
    Public fldLin1(400) As Integer
    Public fldLin2(400) As Integer
    Public fldPos(400) As Integer
    ''' <summary>
    ''' A length above zero makes TrataLinea cut the value out of the line. Zero or less makes it
    ''' take the value from the bracketed text of fldName, via GetVirtual.
    ''' </summary>
    Public fldOff(400) As Integer
    Public fldName(400) As String
    Public fldRC(400) As String
    Public fldFormat(400) As String
    Public fld9(400) As String
    Public fld10(400) As String
    ''' <summary>
    ''' Optional record id. When it is set, the field is only filled while IdRegEste holds the same
    ''' value.
    ''' </summary>
    Public fldIdReg(400) As String
    ''' <summary>
    ''' One flag per field, 0 or 1. "new" resets all of them to 0 and each "move" that names a field
    ''' sets its flag to 1, so at the next flush a 0 marks a field the script never filled.
    ''' </summary>
    Public fldUsado(400) As Integer
    ''' <summary>
    ''' Latest value of each field. TrataLinea and "move" set it; CambiaVar reads it for "&amp;!"
    ''' references.
    ''' </summary>
    Public fldValor(400) As String
    ''' <summary>
    ''' Numeric accumulator that CambiaVar reads for "&amp;&amp;" references; Str() adds a leading
    ''' space to values that are not negative.
    ''' </summary>
    Public fldAcum(400) As Single
    ''' <summary>
    ''' Script lines; CreaScript writes Script1(1) to Script1(numScript1).
    ''' </summary>
    Public Script1(400) As String
    Public Script2(400) As String
    Public Script9(400) As String
    Public FinCampos(50) As String

    ''' <summary>
    ''' Startup routine. On Error sends any failure to MalMain, and lsErr is updated before each
    ''' stage so that the error report names the last stage reached.
    ''' </summary>
    Public Sub Main()
        ' REVISAR DEBUG
        Dim strWindowsVersion As String = Environment.OSVersion.ToString()
        ' Revisar variables 230424
        pgmVersion = Application.ProductVersion

        Dim AssemblyVsp As String = "Company:" & Application.CompanyName & vbLf _
            & "product:" & Application.ProductName & ", v:" & pgmVersion _
            & vbLf & "strPath:" & Application.StartupPath _
            & vbLf & "usrDataPath:" & Application.UserAppDataPath _
            & vbLf & "CommAppDataPath:" & Application.CommonAppDataPath _
            & vbLf & "Windows: " & strWindowsVersion

        veces = 100     ' numero de intentos Sleep Etc Antiloop

        Dim lsErr As String
        '-------------------------------------------------
        On Error GoTo MalMain
        '--------------------------------------------------

        Dim xStart, xEnd As DateTime    ' Initialize the variables.
        Dim ElapsedTime As TimeSpan    ' Declare a TimeSpan variable.

        xStart = Now()    ' The start time.

        ' Windows Company:drarotix
        ' Clipper exe: \drarotix16\bin             <= ojo puesto env ...or end.bat aprobar 
        ' App Movil   : \drarotix16\winapps\AppDrarotix <= ojo puesto env ...or end.bat aprobar 
        '
        appDir = AddBarra(Environ("appdata")) & "DRAROTIX"

        '--------------------------------
        ' LOAD possible parameters
        '--------------------------------
        lsErr = "Main"
        Dim FileIni As String
        Dim lsAssembly As String = My.Application.Info.AssemblyName
        ' The ini file is named after the assembly: for an assembly named jalveRia it is
        ' jalveRia.ini inside appDir.
        FileIni = AddBarra(appDir) & lsAssembly & ".ini"
        Dim fileiniOld As String = AddBarra(appDir) & "cpisplw.ini"
        ' One-time migration of the old ini. Only when the new ini is missing and cpisplw.ini
        ' exists is the old file copied and then deleted after a short pause. When both files
        ' exist, the old one is left untouched.
        If Not File.Exists(FileIni) Then
            If File.Exists(fileiniOld) Then
                File.Copy(fileiniOld, FileIni)
                Sleep(100)
                File.Delete(fileiniOld)
                drarotixLogAdd("old ini copy to " & FileIni, "")
            End If
        End If
        lsErr = "Main-0a"
        iniSaveAs = GetIni(FileIni, "ApiWord", "SaveAs", "")
        ' Any non-empty Log value turns logging on; the key's actual text is not kept.
        If GetIni(FileIni, "ApiWord", "Log", "") <> "" Then
            iniLog = "Y"
        End If
        iniWinInfo = GetIni(FileIni, "ApiWord", "WinInfo", "M")
        iniOptions = GetIni(FileIni, "ApiWord", "Options", "")

        lsErr = "Main-0c"
        comando = Command().Trim()
        lsErr = "Main-0d"
        Dim AutoExec As Boolean = False
        ' AutoExec is False on every path, whatever the command line holds.
        If comando = "" Or GetLeft(comando, 1) = "?" Then
            AutoExec = False
        End If
        lsErr = "Main-0f"

        ' InStr returns a position, not a Boolean. Combined with Or it counts as true when it is
        ' non-zero, so *HIDE found anywhere selects the first branch.
        If InStr(comando, "*HIDE") Or iniWinInfo = "0" Then
        Else
            If iniWinInfo = "M" Then    ' D V M P C W t .png
            End If
        End If
        '
        lsErr = "Main-1"
        ' Show is non-modal and returns at once, so Main goes on to log and end without waiting
        ' for the form.
        Dim xfrmMain As New frmMain : xfrmMain.Show()
        '
        lsErr = "Main-2"
        If InStr(comando, "*HIDE") <> 0 Then
        End If
        lsErr = "Main-3"
        Dim AutoWord As Boolean
        ' AutoWord becomes True when either *AUTO or *FP= appears; otherwise it keeps its default
        ' of False.
        If InStr(comando, "*AUTO") <> 0 Or InStr(comando, "*FP=") <> 0 Then
            AutoWord = True
        End If
        lsErr = "Main-4"

        xEnd = Now()    ' The end time.

        ElapsedTime = xEnd.Subtract(xStart)    ' Calculate the elapsed time

        ' Display the start, end, and elapsed time.
        Dim lsTime As String
        ' Seconds are logged with three decimals; for example, an elapsed 2.5 seconds is logged as
        ' "end 2.500s".
        lsTime = ElapsedTime.TotalSeconds.ToString("0.000")
        drarotixLogAdd("end " & lsTime & "s  d:" & docSolo & "  scr:" & GetSoloFile(paramFP), "")

        End

        FrmTest.ShowDialog()
        MessageBox.Show("Fin " & GetFH(""), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Exit Sub

' Error handler. The message carries the error number, the description, the stage label and the
' method name. Answering Retry resumes at the statement after the one that failed; any other
' answer leaves Main.
MalMain:
        Dim lsLog As String
        lsLog = "ERROR 01m" & Err.Number.ToString & " (" & Err.Description & ")" & vbLf
        Dim ls As Integer
        ls = ShowError(lsLog, lsErr & " ^" & New StackFrame().GetMethod().Name & "^", "")
        If ls = MsgBoxResult.Retry Then
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Test routine. It writes a one-line document to TEMP and records the event in a text file and
    ''' in the application log.
    ''' </summary>
    Public Sub Prueba()
        ' Crear documento (word) 'Hello World!'
        ' GemBox.Document library
        numFile += 1
        ' The name combines a GetFH timestamp with numFile, so two calls in the same second still
        ' produce different files.
        Dim path As String = AddBarra(Environ("temp")) + "jalveRia-HelloWorld-" & GetFH("dt-") & "-" & numFile & ".docx"

        ' GemBox requires the license call before any DocumentModel is created, so this line must
        ' stay ahead of the constructor.
        GemBox.Document.ComponentInfo.SetLicense("YOUR-LICENSE-KEY")

        ' Create a new DocumentModel.
        Dim document As New GemBox.Document.DocumentModel()

        ' Add a new Section to the document.
        Dim section As New GemBox.Document.Section(document)
        ' Each element is built for the same document and then attached to its parent: the section
        ' to the document, the paragraph to the section and the run to the paragraph. An element
        ' left unattached would not be saved.
        document.Sections.Add(section)

        ' Add a new Paragraph to the section.
        Dim paragraph As New GemBox.Document.Paragraph(document)
        section.Blocks.Add(paragraph)

        ' Add a new Run to the paragraph.
        Dim run As New GemBox.Document.Run(document, "Hello World! " & GetFH("") & " " & path)
        paragraph.Inlines.Add(run)

        ' Save the document to a file using the given path.
        document.Save(path)

        Dim lsMsg As String = GetFH("")

        ' The name is relative, so the file lands in the current working directory. The False
        ' argument overwrites the file on each call.
        My.Computer.FileSystem.WriteAllText("TheFile.txt", "jalveRia docum creado " & lsMsg, False)
        My.Application.Log.WriteEntry("Action complete appEvent jalveRia " & lsMsg & ".")
    End Sub

    ''' <summary>
    ''' Appends one line to a log file. With no FileLog given it uses
    ''' TEMP\&lt;assembly&gt;-&lt;yy&gt;.Log.txt, so a new file starts each calendar year.
    ''' </summary>
    Public Sub noAddLog(ByVal sLog As String, Optional ByVal FileLog As String = "")
        Static contar As Double
        Dim year As String = DateTime.Now.ToString("yy")
        If FileLog = "" Then
            FileLog = AddBarra(Environ("TEMP")) _
                & My.Application.Info.AssemblyName & "-" & year & ".Log.txt"
        End If
        ' Line feeds become " - " so that each entry stays on one line of the log.
        sLog = Replace(sLog, vbLf, " - ")

        contar += 1
        Using w As StreamWriter = File.AppendText(FileLog)
            ' Each entry starts with the day and month, without a year, followed by the time in
            ' hours, minutes and seconds.
            w.WriteLine(DateTime.Now.ToString("ddMM HH:mm:ss") & " " & sLog)
            w.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Opens the script file fresh and writes its header, the Script1 lines and an end marker.
    ''' After a normal return the file stays open on nfs, so later AddExcelScript calls append their
    ''' New/Move lines after this block.
    ''' </summary>
    Public Sub CreaScript()
        Dim lsLog As String
        Dim i As Long
        Dim ls As Integer
        Dim lsErr As String = "crScr-0"
        On Error GoTo MalCrScr
        numScript += 1
        ' FreeFile returns an unused file number. It is kept in the shared nfs so that other
        ' routines write to the same file.
        nfs = FreeFile()    ' devuelve numero
        '--------
        soloFileScript = "SplToAPI"
        FileScript = AddBarra(appDir) & soloFileScript & ".@xt"
        lsErr = "crScr-op"
        ' OpenMode.Output truncates the file, so any script left from an earlier run is replaced.
        FileOpen(nfs, FileScript, OpenMode.Output)
        PrintLine(nfs, "*DRAROTIX Spool To SoldeZa. " & Format(Now(), "yyyy/MM/dd HH:mm:ss"))
        PrintLine(nfs, "* ini:" & FileIniTemp & "  spl:" & sFile)
        PrintLine(nfs, "+STARTM,,,,NOAUTO")
        lsErr = "crScr-wr"
        PrintLine(nfs, " ")
        PrintLine(nfs, "*---Str-(Script1)")
        ' Indexes run from 1 to numScript1. A count above 400 goes past the array and raises an
        ' error, which MalCrScr reports.
        For i = 1 To numScript1
            PrintLine(nfs, Script1(i))
        Next
        PrintLine(nfs, "*end (script1)")
        lsErr = "crScr-wrE"
        PrintLine(nfs, "*---End-(Script1)")
        PrintLine(nfs, " ")
Salir:
        Exit Sub
' The report includes the loop index and numScript. Retry resumes after the failing statement;
' otherwise the routine ends with nfs possibly still open.
MalCrScr:
        lsLog = "ERROR (Cscr) " & Str(Err.Number) & vbLf
        lsLog = lsLog & Err.Description & vbLf
        If lsErr <> "" Then
            lsLog = lsLog & vbLf & "Ref: " & lsErr & vbLf
        End If
        lsLog = lsLog & vbLf & "num: " & i & "-" & numScript & vbLf
        drarotixLogAdd(lsLog, "")
        ls = MsgBox(lsLog, MsgBoxStyle.Critical + MsgBoxStyle.RetryCancel)
        If ls = MsgBoxResult.Retry Then
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Rewrites linea in place when it holds a field reference: "&amp;&amp;name" is replaced by the
    ''' field's accumulator and "&amp;!name" by its stored text. Only the first marker counts, and
    ''' "&amp;&amp;" wins over "&amp;!". Everything after the marker is taken as the name, trimmed
    ''' and matched without regard to case.
    ''' </summary>
    Public Sub CambiaVar(ByRef linea As String)
        ' solo tiene match 80 e . doble antes...
        Dim xPos As Integer = InStr(linea, "&&")
        Dim xModo As String
        If xPos >= 1 Then
            xModo = "A"
        Else
            xPos = InStr(linea, "&!")
            If xPos >= 1 Then
                xModo = "D"
            End If
        End If
        '
        If xModo = "" Then Exit Sub
        '---------------------------------
        Dim nomVar As String
        nomVar = Mid(linea, xPos + 2)
        nomVar = LCase(Trim(nomVar))
        '
        Dim x As Integer
        Dim existeCampo As String
        For x = 1 To numFld
            existeCampo = LCase(fldName(x))
            If existeCampo = nomVar Then
                Dim valor As Single
                Dim valorStr As String
                valor = fldAcum(x)
                valorStr = fldValor(x)
                ' Example: "Total &!cliente", with a field named Cliente holding "Ana", becomes
                ' "Total Ana". With "&&" and an fldAcum of 12.5 it becomes "Total  12.5", because
                ' Str adds a leading space. If no field matches, linea is not changed.
                linea = Left(linea, xPos - 1)
                If xModo = "A" Then linea = linea & Str(valor)
                If xModo = "D" Then linea = linea & valorStr
                Exit Sub
            End If
        Next
Salir:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Called once per spool line with that line's page and line number. It checks every field and
    ''' fills those whose page and line range cover this line. An espac of "0" means blank values
    ''' are not output.
    ''' </summary>
    Public Sub TrataLinea(ByVal conpag As Integer, ByVal conlin As Integer, ByVal linea As String, ByVal espac As String)
        If espac = "0" Then
        End If

        Dim nf, fPag, fLin1, fLin2, fPos As Integer
        Dim fOff As Integer
        Dim fName, fRC, fFormat, fIdReg As String
        Dim temp As String
        For nf = 1 To numFld
            fPag = fldPage(nf)
            fLin1 = fldLin1(nf)
            fLin2 = fldLin2(nf)
            fPos = fldPos(nf)
            fOff = fldOff(nf)
            fName = fldName(nf)
            fRC = fldRC(nf)
            fFormat = fldFormat(nf)
            fIdReg = fldIdReg(nf)    ' revisar x validar prioridades (a calcular bien)
            ' A field tied to a record id is skipped while another record is current.
            If fIdReg <> "" Then ' si no blanco
                If fIdReg <> IdRegEste Then  ' si aun no tengo var...
                    ' no trataba este cpo 
                    Continue For
                End If
            End If
            ' Page 0 matches every page. The line range is inclusive at both ends.
            If fPag = 0 Or fPag = conpag Then
                If conlin >= fLin1 And conlin <= fLin2 Then
                    ' mover datos
                    If fOff > 0 Then
                        ' Example: fldPos 10 and fldOff 5 on "ABCDEFGHI12345XYZ" give "12345". A
                        ' line shorter than fPos gives "".
                        temp = Mid(linea, fPos, fOff)
                    Else
                        temp = GetVirtual(fName, fRC, fFormat)   ' virtual del TXT (estandar)
                    End If

                    Dim imprime As Integer = 1

                    ' With espac "0", a blank value is neither written to the script nor stored in
                    ' fldValor.
                    If espac = "0" And Trim(temp) = "" Then
                        ' salto esta linea ya que no tiene datos
                        imprime = 0
                    End If
                    If fIdReg <> "" And fIdReg <> IdRegEste Then
                        ' salto esta linea ya que no tiene el IdReg imprimible 
                        imprime = 0
                    End If
                    '--------------------------------------
                    If imprime = 1 Then
                        ' Only main-body (page 0) fields produce a script line; fields on other
                        ' pages only update fldValor.
                        If fPag = 0 Then
                            Call AjustarDato(temp, fFormat, "DET")
                            ' solo en MAIN BODY (0) me imprime en el Word, 
                            ' los otros no?
                            Call AddExcelScript("Move", fRC, fFormat, temp, nf)
                        End If
                        ' validar si posible para ondernar mas los FAX0 ... simplificables...
                        If LCase(fldName(nf)) = "fax0" Then
                            ' hace falta los if: esto es para las columnas 
                        End If
                        ' Stored for every output field, so later CambiaVar "&!" references see
                        ' the latest value.
                        fldValor(nf) = temp
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks each character of the format code and puts a two-character marker in front of the
    ''' value: "&gt;&lt;" for C, "&gt;&gt;" for . N D R &lt;, and "&lt;&lt;" for A L I. The test
    ''' looks at temp as already changed by earlier characters, while the prefix is always added to
    ''' the original text, so the first numeric or text code wins.
    ''' </summary>
    Public Sub AjustarDato(ByVal temp As String, ByVal ffmt As String, ByVal modo As String)
        ' solo se usa para seperar combos by Phon !!!
        Dim ffmtC, ffmtX As String
        Dim tempOld As String

        tempOld = temp

        For x As Integer = 1 To Len(ffmt)
            ffmtC = Mid(ffmt, x, 1)
            Select Case ffmtC
                Case "C"
                    temp = "><" & tempOld
                Case ".", "N", "D", "R", "<"
                    ' MODIFICO TEMP
                    ffmtX = Mid(temp, 1, 2)
                    If ffmtX <> "<<" And ffmtX <> "<>" Then
                        temp = ">>" & tempOld
                        ' In "DET" mode, a numeric value under a numeric code stays bare, and so
                        ' does a non-numeric value under a text code. Example: format "NA" on "ab"
                        ' gives ">>ab" at N; A then leaves it because it already starts with ">>".
                        If modo = "DET" And IsNumeric(tempOld) = True Then temp = tempOld
                    End If
                Case "A", "L", "I"
                    ' MODIFICO TEMP ( falta termianr todos los \formatos, 
                    ffmtX = Mid(temp, 1, 2)
                    If ffmtX <> ">>" And ffmtX <> "<>" Then
                        temp = "<<" & tempOld
                        If modo = "DET" And IsNumeric(tempOld) = False Then temp = tempOld
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Cleans one field value and writes it to the open script on nfs as "Move,&lt;field
    ''' name&gt;,&lt;value&gt;". When the field is number 1, a blank line and "New" come first, so
    ''' field 1 opens each record. Formatting runs in a fixed order: trim per AutoSize, proper case
    ''' for P, numeric clean-up for "." or "&lt;", then the fax capture.
    ''' </summary>
    Public Sub AddExcelScript(ByVal action As String, ByVal frc As String, ByVal ffmt As String, ByVal temp As String, ByVal numf As Integer)
        Dim lePag As Integer = fldPage(numf)
        Dim cpoName As String = LCase(fldName(numf))
        ' Incorporar los numerales a formatos \*PS va hacer tema generalizado
        ' en varias funciones. Revisar ?

        numScript += 1
        ' da espacio a la derecha
        If AutoSize = 1 Then temp = LTrim(temp)
        ' da espacio a la izquierda
        If AutoSize = 2 Then temp = RTrim(temp)
        ' saca espacios right and left
        If AutoSize = 3 Then temp = Trim(temp)
        Dim tempAux As String
        Dim p As Integer
        Dim c As String
        Dim tic As String
        ' The Len check leaves single characters unchanged. StrConv does not treat a dot as a word
        ' break, so the loop capitalises each letter after a dot: "juan.perez s.a." becomes
        ' "Juan.Perez S.A.".
        If InStr(ffmt, "P") And Len(temp) > 1 Then
            temp = StrConv(temp, vbProperCase)
            For p = 2 To Len(temp)
                If Mid(temp, p - 1, 1) = "." Then
                    ' Avoid vbProperCase taking care about dots in the code '
                    Mid(temp, p, 1) = UCase(Mid(temp, p, 1))
                End If
            Next

        End If
        ' Keeps only digits, turns each comma into a dot and moves any minus sign to the front.
        ' The thousands dot is dropped, so " 1.234,50-" becomes "-1234.50".
        If InStr(ffmt, ".") Then
            tempAux = Trim(temp) : temp = ""
            For p = 1 To Len(tempAux)
                c = Mid(tempAux, p, 1)
                If c = "," Then temp = temp & "."
                If c >= "0" And c <= "9" Then temp = temp & c
                If c = "-" Then temp = "-" & temp
            Next
        End If
        ' Keeps digits and dots and turns a "<" into a leading minus, so "<1.234>" becomes
        ' "-1.234".
        If InStr(ffmt, "<") Then
            tempAux = Trim(temp) : temp = ""
            For p = 1 To Len(tempAux)
                c = Mid(tempAux, p, 1)
                If c = "." Then temp = temp & c
                If c >= "0" And c <= "9" Then temp = temp & c
                If c = "<" Then temp = "-" & temp
            Next
        End If
        '
        tic = "'"
        ' Fax fields are copied into the shared Fax0 to Fax2. Fax0 is reduced by LimpiaFax, and
        ' the reduced number is the one that gets written.
        Select Case cpoName
            Case "fax0"
                Fax0 = temp
                LimpiaFax(Fax0)
                temp = Fax0
            Case "fax1"
                Fax1 = temp
            Case "fax2"
                Fax2 = temp
        End Select
        '
        If numf = 1 Then
            PrintLine(nfs, "")
            PrintLine(nfs, "New")
        End If

        ' The name is written with its original case from fldName, not the lower-cased copy used
        ' for the fax checks.
        PrintLine(nfs, "Move," & fldName(numf) & "," & temp)

    End Sub

    ''' <summary>
    ''' Runs a command script file one line at a time. Blank lines and lines starting with "*" are
    ''' skipped; the rest are split on commas and dispatched on their first field. Setting lines
    ''' (print, saveas, savepdf, email*, ifax, delete) only store values. "new" and "endapi" output
    ''' the document loaded by the previous "new" using those values, and "new" then loads the
    ''' template again. A script therefore needs open, settings, new, moves and a closing endapi, or
    ''' the last document is never output.
    ''' </summary>
    Public Sub UpdateWord(ByVal file As String)
        ' ?cambiar variables
        ' cambiar valor campos
        ' lanzar otros procesos
        ' record?
        ' si necesario, cdecidir y modificar
        Dim lsErr As String ' REVISAR DEBUG
        Dim doMail As String = ""

        '----------------------------------------------------------
        On Error GoTo MalUW
        '----------------------------------------------------------
        Dim noFr As String = "no"
        Dim noPV As String = "no"
        Dim numFq As Integer
        Dim nextLine As String
        Dim cont, soloruta, actuacion As String
        Dim contLinea As Long
        Dim linea_leida As Long
        Dim op, p1, p2, p3, p4, p5, p6, p7, p8, p9 As String
        Dim vsoloParam As String
        Dim posP, lsDote As Integer
        Dim sAcct As Integer
        Dim sDuplex As Integer    ' solo 1 d 3 1 =0,1 no duplex 2 h 3 v  ???
        Dim nCopy As Integer
        Dim nSide As Integer
        Dim pagCtr As Integer
        Dim bWord As Integer
        Dim SaveAs As String = ""
        Dim Sl_pathNew As String = ""
        Dim sl_path As String = ""
        Dim doMailOnly As String = ""
        Dim sl_file As String = ""
        soloruta = ""
        posP = 0
        Dim doMailWord As String = ""
        Dim vnewWORD, v As String
        Dim pathPdfAct As String = ""
        Dim periodo, vFormato As String
        Dim printVar As String = ""
        Dim dPrint As String = "" ' nombre o impresora
        Dim pdf_path As String = ""
        Dim pdf_file As String = ""
        Dim Sl_fileNew, confechas As String
        Dim confnum As Integer
        Dim pathAct As String
        Dim vWordUsed, MoreDest As Boolean
        '-----------------------------------------------------
        Dim LsUserDocs As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        '-----------------------------------------------------
        Dim nPrinter As String = ""    ' impresora
        GemBox.Document.ComponentInfo.SetLicense("YOUR-LICENSE-KEY")

        vWordUsed = False
        Dim tarea As String = "Proceso Word"

        ' la primera linea es el init (el fichero ya abierto 
        Dim nl As Integer = 2
        numFq = FreeFile()
        ' The script is read with the numbered-file calls. numFq is closed on every normal exit,
        ' and also by the error handler when Retry is not chosen.
        FileOpen(numFq, file, OpenMode.Input)
        Dim ls As Integer
        While Not EOF(numFq)
            nextLine = LineInput(numFq)
            contLinea += 1
            If nextLine.Trim = "" Then
                ' tecnica de linea vacia (blanco)
                Continue While
            End If
            Dim pChar As String = Left(nextLine.Trim, 1)
            If pChar = "*" Then
                ' saltar esta linea no se considera (comentario)
                Continue While
            End If

            ' revisar faltan parametros parser
            ' op <1> p1,2 p3 p4,5,6 p7 p8 p9 (varios a opcionales)
            '
            Call drarotixVsAwk(nextLine, ",")
            ' op is lower-cased here, so commands match in any case. p1 to p9 are fields 2 to 10
            ' of the line and keep their case.
            op = LCase(vsAwk1_F(1))
            p1 = vsAwk1_F(2)
            p2 = vsAwk1_F(3)
            p3 = vsAwk1_F(4)
            p4 = vsAwk1_F(5)
            p5 = vsAwk1_F(6)
            p6 = vsAwk1_F(7)
            p7 = vsAwk1_F(8)
            p8 = vsAwk1_F(9)
            p9 = vsAwk1_F(10)

            ' lsErr carries the current command so that MalUW can report which script line failed.
            lsErr = "op=" & op
            ' manejar errores si necesites
            vsoloParam = op
            Select Case LCase(op)
                ' open: p1 is the window mode and p2 the template path. A missing template stops
                ' the whole run after logging and closing the script.
                Case "open" ' lee
                    lsErr = "Word-open-0"
                    soloruta = LCase(p1)
                    docbase = Trim(p2)
                    cont = docbase
                    docSolo = Trim(GetSoloFile(docbase))
                    Dim docSoloOld As String = docSolo
                    tarea += " " & docSolo

                    '_____________________________________
                    If Not IO.File.Exists(p2) Then
                        ' validar que no existe docbase 
                        drarotixLogAdd("ERROR OPEN (" & lsErr & "):" & p2, "")
                        Call ShowError("ERROR OPEN " & p2, lsErr, "")
                        FileClose(numFq)
                        Exit Sub
                        ' revisar proceso que controle
                    End If

                    '_____________________________________
                    If InStr(1, iniOptions, "*OpenCopy", vbTextCompare) > 0 Then
                        lsErr = "Word-openCOPY"
                        lsDote = InStrRev(docSolo, ".")
                        If lsDote > 0 Then
                            docSolo = "apiWord_w_" & GetFH("f_h") & "." & Mid(docSolo, lsDote + 1)
                            docbase = AddBarra(Environ("TEMP")) & docSolo
                            ' File.Copy fails when the target already exists, so a leftover copy
                            ' with the same name is removed first.
                            If IO.File.Exists(docbase) Then IO.File.Delete(docbase)
                            IO.File.Copy(cont, docbase)
                        End If
                    End If
                    '_____________________________________
                    lsErr = "Word-open-LCK"
                    ' The lock test runs on docbase, which is the temporary copy when *OpenCopy
                    ' applied. A locked file stops the run.
                    If IsFileLocked(docbase) = True Then
                        actuacion = "ERROR DOCUM ABIERTO (LOCK): " & vbLf & p2
                        drarotixLogAdd(actuacion, "")
                        MsgBox(actuacion, MsgBoxStyle.Critical)
                        FileClose(numFq)
                        Exit Sub
                    End If
                    lsErr = "Word-1"
                    Select Case soloruta
                        Case "visible"
                            ' REVISAR

                        Case "min"


                        Case "max"


                        Case "hide", "oculto"


                        Case "novisible", "no"

                    End Select


                ' opendoc: sets docbase directly, with no copy and no lock test. A missing file
                ' stops the run.
                Case "opendoc"
                    docbase = p2
                    docSolo = GetSoloFile(docbase)
                    If Not IO.File.Exists(p2) Then
                        actuacion = "ERROR OPENdoc(UW)" & vbLf & p2
                        drarotixLogAdd(actuacion, "")
                        MsgBox(actuacion, MsgBoxStyle.Critical)
                        FileClose(numFq)
                        Exit Sub
                    End If
                Case "movemode", "modemove"
                    If p1 = "1" Then nl = 1 Else nl = 2
                Case "addrow" ' move-MS (win,out,excel)
                    MsgBox("PENDIENTE table - " & nextLine, vbOKOnly)
                    lsErr = nextLine
                    ' poner tabla a executar (1 table, 2 row, fila donde.)
                    Dim vNumRow As Integer = Val(p1)

                Case "delrow" ' move-MS (win,out,excel)
                    MsgBox("PENDIENTE table - " & nextLine, vbOKOnly)
                    lsErr = nextLine
                    ' poner tabla a executar (1 table, 2 row, fila donde.)
                    Dim vNumRow As Integer = Val(p1)
                    ' borrar la fila vNumrow. 

                Case "movetable" ' move-MS (win,out,excel) por tabulador
                    MsgBox("PENDIENTE table - " & nextLine, vbOKOnly)
                    lsErr = nextLine
                    Dim NumRowIni As Integer = Val(p1)
                    Dim NumRowFin As Integer = Val(p2)
                    Dim NumColIni As Integer = Val(p3)
                    posP = vsAwk1_PosAt(5)
                    p4 = Mid(nextLine, posP)

                ' print: p1 becomes noPV ("no" turns output off), p2 the copy count (default 1),
                ' p3 the number of passes and p4 a printer name or "directpdf". p5 and p7 are
                ' duplex keywords and p6 can be "default". Printing itself happens at the next
                ' new/endapi.
                Case "print" ' print [p1 sobre, vacio] p2 namefile\w3 1..9df1, p4=1 * claves por defecto
                    sAcct = 1
                    lsErr = "Word-Print-prv"  ' imprime word documeto 
                    noPV = Trim(LCase(p1))
                    dPrint = Trim(p4) ' nombre o impresora
                    ' For "directpdf", a TEMP pdf path is prepared; the flush uses it when no
                    ' savepdf path is set.
                    If dPrint.ToLower = "directpdf" Then
                        printVar = _
                        Environ("TEMP") & "\auto-directpdf-jalveRia-" _
                        & GetFH("d-t") & ".pdf"
                    End If
                    If Trim(p2) <> "" Then
                        nCopy = Val(p2)    ' opcional 1 copia 
                    Else
                        nCopy = 1
                    End If

                    nSide = Val(p3)    ' opcional 1 copia
                    ' A named printer is resolved through PrinterGet. An empty result is only
                    ' logged, and the run continues.
                    If dPrint <> "" And dPrint.ToLower <> "directpdf" Then
                        lsErr = "Word-Print-prv-3"
                        ' tema dplx va por el Duplex <> o IMPRESORA
                        nPrinter = PrinterGet(dPrint)
                        If nPrinter.Trim = "" Then
                            drarotixLogAdd("error printer name (" & nPrinter & ")", "")
                        End If
                        lsErr = "Word-Print-prv-3B"
                        If LCase(p6) = "default" Then
                            PrinterSet(nPrinter)
                        End If
                        '
                        If p7 <> "" Then
                            p7 = LCase(p7)
                            ' p7 maps duplex0/1 to 1, duplexh/2 to 2 and duplexv/3 to 3, in any
                            ' case. sDuplex is used once, after the whole script has been read.
                            If p7 = "duplex0" Or p7 = "duplex1" Then
                                sDuplex = 1
                            End If
                            If p7 = "duplexh" Or p7 = "duplex2" Then
                                sDuplex = 2
                            End If
                            If p7 = "duplexv" Or p7 = "duplex3" Then
                                sDuplex = 3
                            End If
                        End If
                        ' Clearing dPrint means later "directpdf" tests succeed only when p4
                        ' itself was directpdf.
                        dPrint = ""
                        PrinterSet(nPrinter)
                        If LCase(p5) <> "" Then
                            PrinterSet(nPrinter)
                            lsErr = "Word-Print-prv-3D"
                            ' With any non-empty p5, the duplex helper is started at once. An
                            ' unrecognised keyword still sends mode 1.
                            sAcct = 1 : If LCase(p5) = "duplexh" Or LCase(p5) = "duplex2" Then sAcct = 2
                            If LCase(p5) = "duplexv" Or LCase(p5) = "duplex3" Then sAcct = 3
                            If LCase(p5) = "duplex0" _
                                Or LCase(p5) = "duplex1" Then sAcct = 1
                            ' lancar script antes y cirra foccussl no
                            Shell("drarotixDuplex.exe " & Format(sAcct, "0") _
                                                 & "," & nPrinter, AppWinStyle.MaximizedFocus)
                            Call Sleep(50)
                        End If
                        If nPrinter <> "" Then
                            '-------FIN  para Printer en ImpresorClick
                            lsErr = "Word-Print-3D"
                        End If
                    End If ' no pdf directamente
                ' saveas: slashes become backslashes. With p2 blank, p1 is split into folder and
                ' file ("C:/out/x.docx" gives folder C:\out\ and file x.docx); otherwise p1 is the
                ' folder and p2 the file. A non-empty sl_path selects the named save at the flush.
                Case "saveas", "savedoc", "savedocx"
                    p1 = Replace(p1, "/", "\")
                    If Trim(p2) = "" Then
                        ' es soloDIR_SOLOFILE
                        sl_path = AddBarra(GetSoloDir(Trim(p1)))
                        sl_file = GetSoloFile(Trim(p1))
                    Else
                        sl_path = AddBarra(Trim(p1))
                        sl_file = Trim(p2)
                    End If
                ' savepdf: splits the path the same way as saveas. ModePDF is set only when both
                ' parts are non-empty; otherwise it stays "" and no PDF is made.
                Case "savepdf"
                    ' save file.pdf format auto-detect
                    ' file,nview,p3frmt,4duplex
                    lsErr = "savePdf-n-1"
                    ModePDF = ""
                    p1 = Replace(p1, "/", "\")
                    '
                    If Trim(p2) = "" Then
                        ' es soloDIR_SOLOFILE
                        pdf_path = GetSoloDir(Trim(p1))
                        pdf_file = GetSoloFile(Trim(p1))
                    Else
                        pdf_path = AddBarra(Trim(p1))
                        pdf_file = Trim(p2)
                    End If
                    p3 = p3.Trim.ToLower
                    lsErr = "savePdf-n-2"
                    If pdf_path <> "" And pdf_file <> "" Then
                        ModePDF = "Y"
                        If p3.Trim <> "" Then ModePDF = p3.Trim.ToLower

                        pathPdf = AddBarra(pdf_path) & pdf_file

                    End If
                ' The three email commands fill the same eMail2 to eMail10 fields and differ only
                ' in the flag they raise. emailpdf attaches the PDF, or the saved document when
                ' there is none; emailword attaches the saved document; email attaches nothing. A
                ' flag is raised only when p1 is non-empty.
                Case "emailpdf" '<4> * = dir used / to op (wordtofax) <mas 6>
                    ' file,subject,from * p3m2's to,cc,bcc,reply 
                    ' no lanza email ya que se hace en el final 
                    doMail = ""
                    If p1 <> "" Then doMail = "Y"
                    eMail2 = p1
                    eMail3 = p2
                    eMail4 = p3
                    eMail5 = p4
                    eMail6 = p5
                    eMail7 = p6
                    eMail8 = p7
                    eMail9 = p8
                    eMail10 = p9
                Case "emailword" '<4> * = dir used / to op (wordtofax) <mas 6>
                    ' file,subject,from * p3m2's to,cc,bcc,reply
                    ' lanza email dentro de un proceso del letter
                    doMailWord = ""
                    If p1 <> "" Then doMailWord = "Y"
                    eMail2 = p1
                    eMail3 = p2
                    eMail4 = p3
                    eMail5 = p4
                    eMail6 = p5
                    eMail7 = p6
                    eMail8 = p7
                    eMail9 = p8
                    eMail10 = p9
                Case "email" '<4> * = dir used / to op (wordtofax) <mas 6>
                    ' file,subject,from * p3m2's to,cc,bcc,reply
                    ' solo email web deja el fichero copiado en un dir
                    doMailOnly = ""
                    If p1 <> "" Then doMailOnly = "Y"
                    eMail2 = p1
                    eMail3 = p2
                    eMail4 = p3
                    eMail5 = p4
                    eMail6 = p5
                    eMail7 = p6
                    eMail8 = p7
                    eMail9 = p8
                    eMail10 = p9
                ' ifax: any p1 other than "no" enables the fax step and asks about night sending.
                ' An answer other than "1", including an empty one, is stored as "0".
                Case "ifax"
                    noFr = LCase(Trim(p1)) ' ifax, funcion fax clientes ?? ("" no, * sin ventana info, 1 sir indicacion pulsar 1 2 0 0)
                    If noFr <> "no" Then
                        FaxNoche = InputBox("Envio Nocturno del Fax:" & vbLf & "1=SI  0=No", , "1")
                        If FaxNoche <> "1" Then
                            FaxNoche = "0"

                        End If
                    End If
                ' delete: a p1 of "yes" removes the saved document at the flush, after mailing and
                ' faxing.
                Case "delete" '<2> * * no name.docx resume a continuar si pearar 

                    SaveAs = LCase(Trim(p1))
                Case "new", "endapi" ' firstWord (new or dft) file & directory
                    ' control de variables (campos + label) var destaperador pendiente
                    vnewWORD = op
                    ' The flush runs only when an earlier "new" has loaded a document. With
                    ' nothing loaded, an "endapi" or the first "new" goes straight to the load
                    ' step.
                    If vWordUsed = True Then
                        lsErr = vsoloParam & " clear-end-variables"
                        Dim nmf As Integer
                        ' This loop finds the fields that no "move" has marked since the last
                        ' "new".
                        For nmf = 1 To numFld
                            If fldUsado(nmf) = 0 Then
                                ' verificar ojo fast, puede estar bien
                                p1 = fldName(nmf)
                                If Trim(p1) <> "" Then
                                    MsgBox("PENDIENTE New/EndApi REPLACE " & vnewWORD, vbOKOnly)
                                End If
                            End If
                        Next
                        lsErr = vsoloParam & " - Word-Print"
                        'imprimir el documento word abierto
                        If noPV <> "no" Then
                            If ModePDF <> "" Then
                                If InStr(1, pathPdf, "&&") <> 0 Then
                                    ' REVISAR: UPDATE Y MODE PRINT
                                    v = pathPdf
                                    pathPdfAct = CambiaVariable(v)
                                    pathPdfAct = AddBarra(CambiaVariable(pdf_path)) & CambiaVariable(pdf_file)
                                Else
                                    pathPdfAct = pathPdf
                                    pathPdfAct = AddBarra(pdf_path) & pdf_file
                                End If
                                ' An existing PDF with the target name is deleted before the new
                                ' one is written.
                                If IO.File.Exists(pathPdfAct) Then
                                    Dim lsDel As String = "DELETE-PDF " & pathPdfAct
                                    IO.File.Delete(pathPdfAct)
                                    lsDel = "END-DELETE-PDF " & pathPdfAct
                                End If
                            End If
                            ' An nSide outside 1 to 9 becomes 1, and PDF output is forced to a
                            ' single pass. Example: a p3 of "3" prints three times, while "12" or
                            ' blank prints once.
                            If nSide > 0 And nSide < 10 Then
                            Else
                                nSide = 1
                            End If

                            If ModePDF <> "" _
                            Or dPrint.ToLower = "directpdf" Then
                                nSide = 1
                            End If
                            Dim kn As Integer
                            For kn = 1 To nSide
                                If ModePDF <> "" _
                            Or dPrint.ToLower = "directpdf" Then
                                    If pathPdfAct.Trim = "" Then
                                        pathPdfAct = printVar
                                    End If
                                    ' GemBox picks the output format from the file extension, so a
                                    ' ".pdf" path produces a PDF.
                                    gbDocument.Save(pathPdfAct)
                                    drarotixLogAdd("Save.directPDF: " & lsErr & " - " & pathPdfAct, "")

                                Else
                                    ' resetear printer antes
                                    If nPrinter.Trim = "" Then
                                        gbDocument.Print()
                                    Else
                                        gbDocument.Print(nPrinter)
                                    End If
                                End If
                                ' nCopy only scales this wait and the log line; for example, 2
                                ' copies wait Sleep(2000) per pass.
                                Call Sleep(nCopy * 1000)
                                If nCopy > 1 Then drarotixLogAdd("WAITPRINT>>> " & nCopy.ToString, "")
                            Next
                        End If
                        '------------- fin mode print
                        If sl_path <> "" Then
                            lsErr = lsErr & "-ssa"
                            Sl_pathNew = AddBarra(sl_path.Trim)
                            lsErr = lsErr & "-ssa2"
                            Sl_fileNew = sl_file.Trim
                            lsErr = vsoloParam & " - Save/Print"

                            ' "*user" as the folder means the user's Documents folder.
                            If Sl_pathNew.ToLower = "*user\" Then
                                Sl_pathNew = LsUserDocs
                            End If
                            ' A "*" in the file name is replaced, from that point on, by
                            ' yyMMdd_HHmmss_<pagCtr>. For the third document, "fact*.docx" becomes
                            ' "fact<yyMMdd>_<HHmmss>_3"; the lost extension is added back below.
                            confnum = InStr(Sl_fileNew, "*")
                            lsErr = lsErr & "-ssa3"
                            If confnum > 0 Then
                                confechas = Format(Now(), "yyMMdd") & "_" _
                                    & Format(Now(), "HHmmss") & "_" & pagCtr.ToString
                                If confnum = 1 Then
                                    Sl_fileNew = confechas
                                Else
                                    Sl_fileNew = Left(Sl_fileNew, confnum - 1) _
                                        & confechas
                                End If
                            End If
                            '
                            Sl_pathNew = CambiaVariable(Sl_pathNew)
                            Sl_fileNew = CambiaVariable(Sl_fileNew)
                            Dim ext As String
                            ' A name with no extension gets ".docx", and ".doc" becomes ".docx",
                            ' so "informe.doc" is saved as "informe.docx". Other extensions are
                            ' kept and decide the format GemBox writes.
                            ext = GetSoloExt(Sl_fileNew).Trim.ToLower
                            If ext = "" Then
                                Sl_fileNew = Sl_fileNew & ".docx"
                            End If

                            If ext = "doc" Then
                                Sl_fileNew = Sl_fileNew & "x"
                            End If
                            '
                            pathAct = AddBarra(Sl_pathNew) & Sl_fileNew
                            drarotixLogAdd("save " & pathAct, "")
                            gbDocument.Save(pathAct)
                            Call Sleep(10)
                        Else
                            ' Without a saveas line, the document goes to TEMP under a timestamped
                            ' name, and a message box lists the paths involved.
                            pathAct = Environ("temp") _
                            & "\tmp_jalveRia_" & GetFH("d_t") & "." & "docx"
                            drarotixLogAdd("saveFdft " & pathAct, "")
                            gbDocument.Save(pathAct)
                            MsgBox("salvado Fdft a " & pathAct & vbLf _
                                   & "sp1:" & sl_path & vbLf & "sf1:" & sl_file _
                                   & vbLf & "p2:" & pdf_path & vbLf & "p3:" & pdf_file)
                            Call Sleep(10)
                        End If
                        ' modo cerrar ?????
                        lsErr = "Word-close-S"
                        If noPV = "no" Then
                            ' REVISAR apiWord.ini cierre excel si no visible 
                            ' excel ini [Account] u [Start][End]
                            ' cerrar el workbook de inmediato (valorar si revientar lo que tenga en saca). 
                            Call Sleep(10)
                        End If
                        lsErr = "Word-Close-1"
                        Call Sleep(10)
                        ' Each send flag is cleared after use, so every document needs its own
                        ' email line, while the eMail fields carry over.
                        If doMail <> "" Then
                            lsErr = "EmailPdf3"
                            If pathPdfAct.Trim = "" Then
                                pathPdfAct = pathAct
                            End If
                            SendMail(pathPdfAct)
                            lsErr = "EmailPdf3-B"
                            doMail = ""
                            ' revisar
                            ' copiar incidencias mail, crear class generadora CARPETA
                        End If
                        If doMailWord <> "" Then
                            lsErr = "EmailWord3"
                            SendMail(pathAct)
                            lsErr = "EmailWord3-B"
                            doMailWord = ""
                            ' revisar
                            ' copiar incidencias mail, crear class generadora CARPETA
                        End If
                        If doMailOnly <> "" Then
                            lsErr = "EmailOnly3"
                            SendMail("")
                            lsErr = "EmailOnly3-B"
                            doMailOnly = ""
                            ' revisar
                            ' copiar incidencias mail, crear class generadora CARPETA
                        End If
                        ' tema fax
                        lsErr = "Word-iFax"
                        ' Fax step. Once a named save has set Sl_pathNew, the saved file is
                        ' deleted after EnviaFax, and that value carries over to later documents.
                        If noFr <> "no" Then
                            lsErr = "iFax-0"
                            EnviaFax(pathAct)
                            If Sl_pathNew <> "" Then
                                lsErr = "iFax Delete File"
                                IO.File.Delete(pathAct) ' * 27/01/08 NO pq no poder luego rpt
                            End If
                        End If
                        ' With delete,yes the saved document is removed last, after mail and fax
                        ' have used it.
                        If SaveAs = "yes" Then
                            ' borramos los temp?
                            lsErr = "DeleteDoc " & pathAct
                            Call Sleep(10)
                            IO.File.Delete(pathAct)
                            lsErr = "DeleteDoc-2"
                        End If
                    End If
                    lsErr = "Word-New-00?"
                    ' Only "new" loads a document; "endapi" ends after the flush. pagCtr counts
                    ' loaded documents for the "*" file-name stamp and for the error report.
                    If LCase(op) = "new" Then
                        lsErr = "Word-new"
                        pagCtr = pagCtr + 1  ' antiloop
                        lsErr = "Word-Open " & docbase
                        gbDocument = GemBox.Document.DocumentModel.Load(docbase)
                        '_______________________________________
                        docSolo = GetSoloFile(docbase)
                        '_______________________________________
                        lsErr = "Word-Open-2"
                        If nPrinter <> "" Then
                            lsErr = "Word-Printer-A1   ..." & nPrinter
                            MsgBox("pendiente. paso " & lsErr, vbOKOnly)
                            lsErr = "Word-Printer-A2"
                        End If
                        lsErr = "Word-Open-Cont"
                        vWordUsed = True
                        ' Reset so that the next flush can see which fields this document never
                        ' received.
                        For xxx As Integer = 1 To numFld
                            fldUsado(xxx) = 0    ' inicializo varible (fld = field=Variable)
                        Next
                    End If
                ' move: p1 names the placeholder &p1& in the document, and the value is the tail
                ' of the line. A trailing "+" re-appends the placeholder after the value, so a
                ' later move for the same name adds beside it: "move+,item,A" then "move,item,B"
                ' leaves "A B".
                Case "move", "movefmt", "movefmn", "move+", "movefmt+", "movefmn+"
                    ' tres letras valor format
                    If Right(op, 1) = "+" Then
                        MoreDest = True
                    Else
                        MoreDest = False
                    End If

                    ' For movefmt and movefmn, p2 is the format code. The value is re-read from
                    ' the position vsAwk1_PosAt gives for the fourth field, then passed through
                    ' CambiaFormato unless it is blank. A plain move takes the value from the
                    ' third field on.
                    If Left(op, 6) = "movefm" Then
                        posP = vsAwk1_PosAt(4)
                        p3 = Mid(nextLine, posP)
                        vFormato = LCase(Trim(p2))
                        p2 = p3

                        If Trim(p2) <> "" Then CambiaFormato(op, vFormato, p2)
                    Else ' move sin formato
                        vFormato = ""
                        'si no hay formato , en p2 debe venir el temp
                        posP = vsAwk1_PosAt(3)
                        p2 = Mid(nextLine, posP)
                    End If
                    '
                    lsErr = "Word-Move " & p1
                    p1 = Trim(p1)
                    ' A numeric p1 makes the line a no-op. Fax names are captured only after an
                    ' active "ifax".
                    If IsNumeric(p1) = False Then
                        If noFr <> "no" Then
                            Select Case LCase(p1)
                                Case "fax0"
                                    Fax0 = p2
                                    LimpiaFax(Fax0)
                                Case "fax1"
                                    Fax1 = p2
                                Case "fax2"
                                    Fax2 = p2
                            End Select
                        End If
                    Else
                        Continue While
                    End If
                    '
                    ' para flexibilizar nextLine
                    v = p2
                    ' "&&" variables such as &&D8&& are expanded before the replacement.
                    If InStr(v, "&&") > 0 Then
                        v = CambiaVariable(v)
                    End If
                    If MoreDest = True Then v = v & " &" & p1 & "&"
                    If vWordUsed = False Then MsgBox("ojo docum no abierto")

                    ' Every occurrence that Find returns is replaced with v and counted. bWord is
                    ' reset on every move, so the "+endm" check reflects the most recent move
                    ' only.
                    Dim bBuscar As String = "&" & p1 & "&"
                    bWord = 0
                    ' Por cada Search
                    For Each search As GemBox.Document.ContentRange In _
                        gbDocument.Content.Find(bBuscar)
                        ' Para Reemplazar 
                        search.LoadText(v) ' REVISAR REAL: UNO o todos
                        bWord += 1
                        drarotixLogAdd("replace " & bBuscar & " = " & GetLeft(v, 25), "")
                    Next search
                    For nf As Integer = 1 To numFld
                        If LCase(p1) = LCase(fldName(nf)) Then
                            fldUsado(nf) = 1
                            ' The stored value is p2 as it was before variable expansion and
                            ' before any "+" suffix.
                            fldValor(nf) = p2 ' REVISAR trim; que no cogsa +
                        End If
                    Next
                ' pause: waits, then shows the rest of the line from the second field on.
                Case "pause", "pausa" 'pause (working): +movio formato con error "tipo de letra"
                    ' esto hace falta poner *pause en fast que pare m5n
                    Call Sleep(1000)
                    posP = vsAwk1_PosAt(2)
                    periodo = Mid(nextLine, posP)
                    MsgBox("PAUSE in Script:" & vbLf & periodo, MsgBoxStyle.Information)
                Case "wait" 'wait
                    Call Sleep(1000)
                    ' segundos de espacio
                    If Val(p1) > 1 And Val(p1) < 500 Then
                        Call Sleep(Val(p1) * 1000)
                    End If
                ' "+endm" only writes log entries.
                Case "+endm"
                    If bWord < 1 Then
                        drarotixLogAdd("ERROR NO REPLACES ", "")
                    End If
                    drarotixLogAdd("fields info: " & bWord.ToString & ": " & NombresDeCampo, "")

                ' Unknown commands are counted but otherwise ignored.
                Case Else
                    ' ojo cuando quieras una linea de blancos de separacion del word 
                    linea_leida = linea_leida + 1
            End Select
        End While
        FileClose(numFq)
        ' devolver flag proceso terminado 
        lsErr = "Word-end-2"
        If noPV <> "no" Then
            Call Sleep(50) ' corta entre print por menos de lso segundos  wait en ini
        End If
        Call Sleep(10)
        ' The duplex mode from p7 of the last print line is applied once, with the printer chosen
        ' there.
        If sDuplex > 0 Then
            Shell("drarotixDuplex.exe " & Format(sDuplex, "0") _
                                 & "," & nPrinter, AppWinStyle.NormalFocus)
            Call Sleep(50)
        End If
        ' The temporary template copy is removed. docbase at this point is the last path set by
        ' open or opendoc.
        If InStr(1, iniOptions, "*OpenCopy", vbTextCompare) > 0 Then
            If IO.File.Exists(docbase) Then IO.File.Delete(docbase)
        End If
        Exit Sub
' Retry resumes at the next statement, usually still inside the read loop. Any other answer closes
' the script and ends the routine.
MalUW:
        actuacion = "ERROR drarotixApi-UW " & Err.Number.ToString & vbLf
        actuacion = actuacion & Err.Description & vbLf
        If lsErr <> "" Then
            actuacion = actuacion & vbLf & "Ref: " & lsErr & vbLf
        End If
        actuacion = actuacion & vbLf & "Page " & pagCtr.ToString & vbLf
        drarotixLogAdd(actuacion, "")

        ls = MsgBox(actuacion, MsgBoxStyle.Critical + MsgBoxStyle.RetryCancel)
        If ls = MsgBoxResult.Retry Then
            Resume Next
        End If
        If numFq > 0 Then FileClose(numFq)
    End Sub

    ''' <summary>
    ''' Returns the text between the first "(" and the final character of name, so "fecha(HOY)"
    ''' gives "HOY". A name without "(" is logged and shown in a message box, and the result is "".
    ''' </summary>
    Public Function GetVirtual(ByVal name As String, ByVal frc As String, ByVal ffmt As String) As String
        Dim p1 As Integer
        Dim temp As String = ""
        p1 = InStr(name, "(")
        If p1 <= 0 Then
            Dim lsMsg As String = "ERROR Dato Virtual" & vbLf _
            & name & vbLf _
            & frc
            drarotixLogAdd(lsMsg, "")
            MsgBox(lsMsg, MsgBoxStyle.Critical)
        Else
            temp = Mid(name, p1 + 1, Len(name) - p1 - 1)
        End If
        GetVirtual = temp
    End Function

    ''' <summary>
    ''' Expands fixed &amp;&amp;...&amp;&amp; tokens, matched without regard to case. They cover
    ''' stamps from GetFH (DT, D_T, D-T, D6, D8, MD, YM, T6), folders (DO for Documents, DC for a
    ''' subfolder of Documents created when missing, TM for temp) and the computer and user names.
    ''' Each token is replaced at its first occurrence only; a second copy stays as it is.
    ''' </summary>
    Public Function CambiaVariable(ByVal vlinea As String) As String
        ' v = CambiaVariable(v)

        Dim v_valor As String
        Dim v_dif As Integer
        v_dif = InStr(1, vlinea, "&&DT&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("dt")
            ' Example: "rep_&&D_T&&.docx" keeps "rep_", inserts the stamp, and continues after the
            ' 7-character token with ".docx"; six-character tokens skip 6 instead.
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&D_T&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("d_t")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 7)
        End If
        v_dif = InStr(1, vlinea, "&&D-T&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("d-t")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 7)
        End If
        v_dif = InStr(1, vlinea, "&&D6&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("y6")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&D8&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("y8")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&MD&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("md")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&YM&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("ym")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&T6&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = GetFH("t6")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        ' tts windows
        v_dif = InStr(1, vlinea, "&&DO&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments)
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&DC&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = AddBarra(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\drarotix")
            If Not Directory.Exists(v_valor) Then
                System.IO.Directory.CreateDirectory(v_valor)
            End If
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&TM&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = AddBarra(My.Computer.FileSystem.SpecialDirectories.Temp)
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&PC&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = Environ("computername")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        v_dif = InStr(1, vlinea, "&&US&&", vbTextCompare)
        If v_dif > 0 Then
            v_valor = Environ("username")
            vlinea = Mid(vlinea, 1, v_dif - 1) & v_valor & Mid(vlinea, v_dif + 6)
        End If
        CambiaVariable = vlinea
    End Function

    ''' <summary>
    ''' Formats a move value in place, according to op. Blank values are left untouched, and "*a",
    ''' "*x" and "@" are aliases of "*alfa". For movefmt, codes containing P (in any case) or *alfa
    ''' give proper case with capitals after dots, and *alfau or *ucase give upper case.
    ''' </summary>
    Public Sub CambiaFormato(ByVal op As String, ByVal ffmt As String, ByRef temp As String)

        ' revisar val("pepito ".. = 10 numero ?
        If Trim(temp) = "" Then Exit Sub
        If ffmt = "*a" Or ffmt = "*x" Or ffmt = "@" Then ffmt = "*alfa"

        If op <> "movefmn" Then
            ' recoga  var (ojolcura, trim-prefijo-sufijos-replaces)
            ' nivel control de campo: total 9999
            If InStr(1, ffmt, "P", CompareMethod.Text) Or (ffmt = "*alfa") Then
                ' d2 d1 d0 = (* mas tarde). "0;<rojo>-0" siempre valido
                If Len(temp) > 1 Then
                    temp = StrConv(temp, vbProperCase)
                    For p As Integer = 2 To Len(temp)
                        If (Mid(temp, p - 1, 1) = ".") Then
                            Mid(temp, p, 1) = UCase(Mid(temp, p, 1))
                        End If
                    Next
                End If
            End If

            If ffmt = "*alfau" Or ffmt = "*ucase" Then temp = UCase(temp)
        End If

        ' movefmn: the value goes through Val and then Format, with a pattern picked from the
        ' code. Val stops at the first character that is not part of a number, so "12abc" counts
        ' as 12.
        If op = "movefmn" Then
            Dim numero As Double
            Dim formEXC As String    ' formato de excel
            Dim decimales As Integer : Dim des As String

            numero = Val(temp) : formEXC = ffmt
            Select Case LCase(ffmt)
                Case "*numsd2", "*nsd2", "ec", "*ec", "*numd2", "*nd2" ' lro ec n
                    formEXC = "#,##0.00;-#,##0.00"

                    ' Without a dot, the last two digits are taken as decimals: "12345" becomes
                    ' 123.45 and "5" becomes .05. Separators follow the current culture.
                    If InStr(1, temp, ".") <= 0 Then
                        numero = Val(Left(temp, Math.Max(Len(temp) - 2, 0)) & "." & Right("00" & temp, 2))
                    End If

                Case "*numsd0", "*nsd0", "pc", "*pc", "*numd0", "*nd0" ' lrz pc nz
                    formEXC = "#,##0;-#,##0"

                Case "*num", "*n" ' numero nativo asumido sin separador miles
                    formEXC = "##0;-##0"

                ' Date and time codes insert separators between the digit groups of the number.
                Case "*dmy6", "*dma6", "*date6" ' dmy6,dmya6,date6
                    formEXC = "##/##/##"
                    If Trim(formEXC) = "//" Then formEXC = ""
                Case "*ymd6", "*amd6" ' ymd6,amd6
                    formEXC = "##/##/##"
                    If Trim(formEXC) = "//" Then formEXC = ""
                Case "*dmy8", "*dma8", "*date8" ' dmy8,dma8, date8
                    formEXC = "##/##/####"
                    If Trim(formEXC) = "//" Then formEXC = ""
                Case "*ymd8", "*amd8", "*date8y" ' ymd8,amd8, date8y
                    formEXC = "####/##/##"
                    If Trim(formEXC) = "//" Then formEXC = ""
                Case "*date4", "*dm", "*md" ' date4,dm,md 
                    formEXC = "##/##"
                    If Trim(formEXC) = "/" Then formEXC = ""
                Case "*time4"
                    formEXC = "##:##"
                    If Trim(formEXC) = ":" Then formEXC = ""
                Case "*time6", "*time"
                    formEXC = "##:##:##"
                    If Trim(formEXC) = "::" Then formEXC = ""
                Case Else
                    ' Any other "*num<d>" code with d from 1 to 8 gets d decimals, with the same
                    ' implied decimals as *nd2 when the value has no dot.
                    If LCase(Left(formEXC, 4)) = "*num" Then
                        decimales = Val(Right(formEXC, 1))
                        des = GetString(decimales, "0") ' REVISAR DEBUG
                        If decimales > 0 And decimales < 9 Then
                            formEXC = "#,##0." & des & ";-#,##0." & des
                            If InStr(1, temp, ".") <= 0 Then
                                numero = Val(Left(temp, Math.Max(Len(temp) - decimales, 0)) _
                                          & "." & Right(des & temp, decimales))
                            End If
                        End If
                    End If
            End Select
            ' verifico formato antes de sacarlo 
            If ffmt <> formEXC Then
                temp = Format(numero, formEXC)
            Else
                ' falta poner formato en var
                temp = Format(numero, ffmt)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the incoming number, then keeps the digits, turns + - / and . into "-" and drops
    ''' everything else: "+1 (22) 333.44" becomes "-122333-44".
    ''' </summary>
    Public Sub LimpiaFax(ByRef Fax0 As String)
        ' elimina charter no numericos (+ - /)
        MsgBox("error fax-LF " & Fax0)
        Dim c, f As String : c = ""
        Dim p As Integer
        For p = 1 To Len(Fax0)
            f = Mid(Fax0, p, 1)
            If f >= "0" AndAlso f <= "9" Then
                c = c & Mid(Fax0, p, 1)
            Else
                If f = "+" OrElse f = "-" OrElse f = "/" _
                    OrElse f = "." Then
                    c = c & "-"
                End If
            End If
        Next
        Fax0 = c
    End Sub

    ''' <summary>
    ''' Sends through an external mail helper, passing the eMail fields as switches. *D1 comes from
    ''' eMail2, *A2 from eMail3 and *T2 from eMail5. When present, it also passes *TX (SGN plus
    ''' eMail4), *CC from eMail6, *BC from eMail7, *ATR from eMail9, *FRM from eMail10 and *FA for
    ''' the attachment. An empty emFile sends without an attachment; a named file that does not
    ''' exist stops the send after logging.
    ''' </summary>
    Public Sub SendMail(ByVal emFile As String)
        ' extraer email email func de email apiWord a class para admitirlo 
        ' campos (2 to from ... CLAVE SERIE) 
        On Error GoTo MalSendMail
        Dim lsErr As String = "S_SendMail "
        emFile = emFile.Trim
        If emFile <> "" And Not File.Exists(emFile) Then
            ' el fichero no es accesible
            Dim lslast As String
            lslast = "ERROR: E-Mail File" & vbLf _
            & emFile & vbLf & vbLf _
            & eMail2 & vbLf _
            & eMail3 & vbLf _
            & eMail4
            drarotixLogAdd(lslast, "")
            ShowError(lslast, "drarotix-SendMail", "")
            Exit Sub
        End If

        '-------------------------------------
        lsErr = "S_SendMail2 "
        Dim a, p1 As String
        a = "drarotixMapi1.exe" ' libreoffice mail linux 
        '-------------------------------------
        p1 = "*D1=" & eMail2 'erem
        lsErr = "S_SendMail3"
        p1 = p1 & " *AUTO *A2=" & eMail3 & " *T2=" & eMail5 '\era mail a m2 
        If eMail4.Trim <> "" Then
            p1 = p1 & " *TX=SGN" & eMail4
        End If
        If eMail6 <> "" Then
            p1 = p1 & " *CC=" & eMail6
        End If
        If eMail7 <> "" Then
            p1 = p1 & " *BC=" & eMail7
        End If
        If eMail9 <> "" Then
            p1 = p1 & " *ATR=" & eMail9
        End If
        If eMail10 <> "" Then
            p1 = p1 & " *FRM=" & eMail10
        End If
        If emFile <> "" Then
            p1 = p1 & " *FA=" & emFile
        End If
        lsErr = "S_SendMail_cmd"
        ' end build up parameters 
        Dim sw As New Stopwatch()
        sw.Start()

        ' The time taken by ExecCmd2 is measured and logged with the recipient and the attachment
        ' name.
        ExecCmd2(a, p1, "", frmMain.lblPie, "DRAROTIX Mail", Nothing, True)
        Dim ls As String
        ls = Format(sw.Elapsed.TotalSeconds, "0.000") & "seg"
        drarotixLogAdd("email " & ls & " F:" & GetSoloFile(emFile) & " to:" & eMail2, "")
        lsErr = "S_SendMail_end"
Salir:
        Exit Sub
' Retry resumes after the failing statement; otherwise the routine ends.
MalSendMail:
        Dim lsLog As String
        lsLog = Err.Number & vbLf & Err.Description
        Dim lsRes As Integer
        lsRes = ShowError(lsLog, lsErr, New StackFrame().GetMethod().Name)
        If lsRes = MsgBoxResult.Retry Then
            Resume Next
        End If

    End Sub

    Public Sub EnviaFax(ByVal wfile As String)
        MsgBox("rutina EnviaFax PENDIENTE")
    End Sub

End Module
