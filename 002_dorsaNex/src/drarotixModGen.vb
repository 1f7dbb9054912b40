''' <summary>
''' Shared helper routines for a Windows Forms program: INI reads and writes through the kernel32
''' profile API, date and duration text, message and error dialogs, path splitting, beeps, process
''' launching, printer lookup and a plain-text log. ShowMsg, ExecCmd2 and ShowError itself send
''' runtime errors to ShowError, and a Retry answer there resumes at the statement after the one
''' that failed. drarotixSplit and drarotixVsAwk leave their results in module-level fields
''' (drarotixArray and the vsAwk1 fields), so each call overwrites the last result and callers read
''' those fields right after calling. GetIniFile builds the per-user INI path that GetIni and
''' WriteIni then take as their file argument. Time stamps in titles, logs and INI values come from
''' GetFH.
''' </summary>
Module drarotixModGen
    'iniFile
    Public Declare Function WritePrivateProfileString Lib "kernel32" _
   Alias "WritePrivateProfileStringA" _
  (ByVal lpApplicationName As String, ByVal lpKeyName As String,
   ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI profile reader: the API fills the caller's preallocated lpReturnedString and returns
    ''' how many characters it copied, not counting the terminating null.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" _
    Alias "GetPrivateProfileStringA" _
   (ByVal lpApplicationName As String, ByVal lpKeyName As String,
    ByVal lpDefault As String, ByVal lpReturnedString As String,
    ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads one key into a 1024-character buffer, so at most 1023 characters come back, and Left
    ''' cuts the unused padding off. When the key is missing, the API copies iniDefault into the
    ''' buffer, so a nonempty default returns through Left.
    ''' </summary>
    Public Function GetIni(iniFile As String, iniSection As String, iniKey As String, Optional iniDefault As String = "") As String
        Dim wIni As String
        Dim wLen As Integer
        wIni = Space(1024)
        wLen = GetPrivateProfileString(iniSection, iniKey, iniDefault, wIni, wIni.Length, iniFile)
        ' A count of 0 means the copied text was empty. That happens when the stored value is
        ' empty or when the key is missing and the default is empty. Either way iniDefault is
        ' returned, so an empty stored value reads as the default.
        If wLen = 0 Then Return iniDefault
        Return Left(wIni, wLen)
    End Function

    ''' <summary>
    ''' True only when the API returns nonzero. The API creates a missing file but not its folder,
    ''' which is why GetIniFile creates the folder first.
    ''' </summary>
    Public Function WriteIni(iniFile As String, iniSection As String, iniKey As String, iniValue As String) As Boolean
        Dim ret As Integer
        ret = WritePrivateProfileString(iniSection, iniKey, iniValue, iniFile)
        Return ret <> 0
    End Function

    ''' <summary>
    ''' Blocks the calling thread. Called from the UI thread, as AcercaDe and drarotixLogAdd do, the
    ''' window does not respond for that time.
    ''' </summary>
    Public Sub Sleep(milisegundos As Integer)
        System.Threading.Thread.Sleep(milisegundos)
    End Sub

    ''' <summary>
    ''' Splits s into days, hours, minutes and seconds with integer division and Mod, builds the
    ''' full Spanish phrase, then removes zero parts and fixes singulars. Example: 3725 gives minT
    ''' 62, restoS 5, hourT 1, restoM 2 and days 0, so the phrase becomes " 1 hora, 2 minutos, 5
    ''' segundos", or " 1 h 2 m 5 s" when abbreviated. The leading space is left from the removed
    ''' days part.
    ''' </summary>
    Public Function formatSegundos(s As Integer, Optional abreviado As Boolean = True) As String
        Dim m As Integer = 60
        Dim t As String
        Dim minT As Integer = s \ m
        Dim restoS As Integer = s Mod m
        Dim hourT As Integer = minT \ m
        Dim restoM As Integer = minT Mod 60
        Dim days As Integer = hourT \ 24
        Dim restoH As Integer = hourT Mod 24
        '
        t = days & " dias, " & restoH & " horas, " & restoM & " minutos, " & restoS & " segundos"
        '
        If days > 0 Then
            ' With at least one day, the seconds are dropped. pos is the 1-based start of
            ' "minutos,", so Substring(0, pos + 6) ends on the "s" of "minutos" and drops its
            ' comma. Example: 90061 gives "1 dias, 1 horas, 1 minutos", which ends up as "1 d 1 h
            ' 1 m".
            Dim pos As Integer = InStr(t, "minutos,")
            If pos > 0 Then
                t = t.Substring(0, pos + 6).Trim
            End If
        End If
        '
        If days = 0 Then t = Replace(t, "0 dias,", "")
        If days = 1 Then t = Replace(t, "1 dias,", "1 dia,")
        ' The leading space in these patterns stops values like 10 or 20 from matching: " 10
        ' horas," does not contain " 0 horas,". The same holds for " 21 minutos," against " 1
        ' minutos,".
        t = Replace(t, " 0 horas,", "")
        t = Replace(t, " 0 minutos,", "")
        '
        t = Replace(t, " 1 minutos,", " 1 minuto,")
        t = Replace(t, " 1 horas,", " 1 hora,")
        '
        If abreviado Then
            ' Order matters. "dias," goes before "dia,", and "minutos," before "minutos", so each
            ' plural is replaced whole. A comma-less "minutos" only remains when the day branch
            ' cut the text.
            t = Replace(t, "dias,", "d")
            t = Replace(t, "dia,", "d")
            t = Replace(t, "horas,", "h")
            t = Replace(t, "hora,", "h")
            t = Replace(t, "minutos,", "m")
            t = Replace(t, "minutos", "m")
            t = Replace(t, "minuto,", "m")
            t = Replace(t, "segundos", "s")
        End If
        '
        Return t
    End Function

    ''' <summary>
    ''' Product name and version always come from the running application. Only the time stamp comes
    ''' from file, which defaults to the running executable. A missing file uses Date.MinValue,
    ''' which formats as "010101-0000".
    ''' </summary>
    Public Function getVersion(Optional file As String = "") As String
        Dim fecha As Date
        Dim soloFile As String
        '
        If file.Trim = "" Then file = Application.ExecutablePath
        soloFile = GetSoloFile(file)
        If IO.File.Exists(file) Then
            fecha = IO.File.GetLastWriteTime(file)
        Else
            fecha = Date.MinValue
        End If
        Return Application.ProductName & " v" & Application.ProductVersion & " " & Format(fecha, "yyMMdd-HHmm")
    End Function

    ''' <summary>
    ''' Shows a Yes/No information box with product, executable, screen, memory, OS, machine, uptime
    ''' and admin details. Answering Yes writes the same text to a file in %TEMP% and opens it in
    ''' Notepad. frm is read only for its width and height.
    ''' </summary>
    Public Sub AcercaDe(ByRef frm As Form, Optional adicional As String = "", Optional url As String = "www.drarotix.es")
        Dim titulo As String
        Dim texto As String
        Dim isAdmin As Boolean
        Dim fecha As Date
        Dim version As String
        Dim file As String
        Dim soloFile As String
        Dim pre As String

        '
        If url = "" Then url = "http://drarotix.es"
        titulo = "About / Acerca de... " & Application.ProductName & " - " & Application.CompanyName & " - " & GetFH()
        ' pre is a hint line added at the very end of the dialog text. It is removed again before
        ' the text is saved to the file.
        pre = vbLf & vbTab & "(puedes copiar esta info con Control+C o pinchar boton 'Si')"
        ' Extra text gets a blank line and a tab so it sits indented below the company name.
        If adicional <> "" Then adicional = vbLf & vbLf & vbTab & adicional
        version = "--"
        file = Application.ExecutablePath
        soloFile = GetSoloFile(file)
        If IO.File.Exists(file) Then
            fecha = IO.File.GetLastWriteTime(file)
        Else
            fecha = Date.MinValue
        End If
        '
        isAdmin = My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator)
        '
        Dim strIsAdmin As String = SiNo(isAdmin).ToUpper

        ' Environment.TickCount is a signed 32-bit millisecond count since boot that turns
        ' negative after about 24.9 days. And &HFFFFFFFFL reads it as unsigned, 0 to 4294967295,
        ' so uptime is right up to about 49.7 days before dividing by 1000 for formatSegundos.
        ' Memory is divided by 1,000,000, so MB here are decimal megabytes.
        texto = "pName:" & vbTab & Application.ProductName &
            vbLf & "exe:" & vbTab & soloFile & "  Version " & Application.ProductVersion & ", " & version & "  (" & Format(fecha, "dd-MMM-yyyy HHmm") & ")" & vbLf &
            vbTab & Application.CompanyName & adicional &
            vbLf & vbLf & "dir:" & vbTab & GetSoloDir(file) &
            vbLf & "screen:" & vbTab & frm.Width & " x " & frm.Height & " px de " & Screen.PrimaryScreen.Bounds.Width & " x " & Screen.PrimaryScreen.Bounds.Height & "px" &
            vbLf & "mem: " & vbTab & Format(My.Computer.Info.AvailablePhysicalMemory / 1000000, "#,##0 MB") & " libres de " & Format(My.Computer.Info.TotalPhysicalMemory / 1000000, "#,##0 MB") &
            vbLf & "OS:" & vbTab & My.Computer.Info.OSFullName & ",  vers: " & My.Computer.Info.OSVersion & ", plat: " & My.Computer.Info.OSPlatform & ", " &
            vbLf & vbTab & "verst: " & Environment.OSVersion.ToString &
            vbLf & "pc:" & vbTab & My.Computer.Name & ", user:" & Environment.UserName & ", domain:" & Environment.UserDomainName &
            vbLf & "pc-On: " & vbTab & formatSegundos((Environment.TickCount And &HFFFFFFFFL) \ 1000) &
            vbLf & "admin:" & vbTab & strIsAdmin &
            vbLf & "64bit:" & vbTab & SiNo(Environment.Is64BitOperatingSystem).ToUpper
        '
        texto &= vbLf & vbLf & vbTab & url & "  :: (c) DRAROTIX Software  ::  www.drarotix.es  ::"
        ' Appended last and as one exact string, so the Replace after the dialog removes it
        ' cleanly.
        texto &= vbLf & pre

        '
        Dim resp As DialogResult = MessageBox.Show(texto, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2)
        '
        If resp = Windows.Forms.DialogResult.Yes Then
            ' The text uses bare vbLf. Splitting it and writing each part with PrintLine gives the
            ' file normal Windows line ends for Notepad.
            texto = Replace(texto, pre, "")
            Dim lineas() As String = Split(texto, vbLf)
            Dim ff As Integer
            ff = FreeFile()
            ' Named after the executable in %TEMP%. OpenMode.Output truncates the file, so each
            ' Yes answer overwrites the previous copy.
            Dim wfile As String = AddBarra(Environ("temp")) & soloFile & "_about_drarotix.txt"
            FileOpen(ff, wfile, OpenMode.Output)
            PrintLine(ff, titulo)
            PrintLine(ff, "")
            For x = 0 To lineas.Count - 1
                PrintLine(ff, lineas(x))
            Next
            FileClose(ff)
            Sleep(50)
            Shell("notepad.exe " & wfile, AppWinStyle.NormalFocus)
            Sleep(3000)
        End If
    End Sub

    ''' <summary>
    ''' Formats Now by a short mode code, ignoring case because modo is lowercased first. Known
    ''' codes map straight to a pattern. Any other code, including "", starts from "dd-MMM-yyyy
    ''' HH:mm" and is adjusted by substring flags in this order: "f" date only, "fh" time back, "2"
    ''' two-digit year, "mm" numeric month, "ss" seconds, "/" slashes. Example: "f2/" goes
    ''' "dd-MMM-yyyy", then "dd-MMM-yy", then "dd/MMM/yy".
    ''' </summary>
    Public Function GetFH(Optional modo As String = "") As String
        Dim fecha As String
        Dim formatodef As String
        modo = modo.ToLower
        '
        Select Case modo
            Case "dt"
                formatodef = "yyMMddHHmmss"
            '
            Case "dt-", "f-h", "d-t"
                formatodef = "yyMMdd-HHmmss"
            '
            Case "dt_", "f_h", "d_t"
                formatodef = "yyMMdd_HHmmss"
            '
            Case "dt4"
                formatodef = "yyyyMMddHHmmss"

            Case "dt4-"
                formatodef = "yyyyMMdd-HHmmss"

            Case "dt4_"
                formatodef = "yyyyMMdd_HHmmss"

            'hora(s)
            Case "t4"
                formatodef = "HHmm"
            Case "t5"
                formatodef = "HH:mm"
            Case "t6"
                formatodef = "HHmmss"
            Case "t8"
                formatodef = "HH:mm:ss"

            'dia-mes(s)
            Case "d4"
                formatodef = "ddMM"
            Case "md"
                formatodef = "MMdd"
            Case "d5"
                formatodef = "dd-MM"
            Case "d6"
                formatodef = "ddMMyy"
            Case "d8"
                formatodef = "ddMMyyyy"
            Case "d10", "f", "f4"
                formatodef = "dd-MM-yyyy"
            'fechas con el año primero
            Case "y6"
                formatodef = "yyMMdd"
            Case "ym"
                formatodef = "yyMM"
            Case "y8"
                formatodef = "yyyyMMdd"
            Case "y10"
                formatodef = "yyyy-MM-dd"
            Case Else
                formatodef = "dd-MMM-yyyy HH:mm"
                ' A plain substring test, so "fh" also matches here first. The next line then puts
                ' the time back.
                If InStr(modo, "f", CompareMethod.Text) > 0 Then formatodef = "dd-MMM-yyyy" 'solo fecha'
                If InStr(modo, "fh", CompareMethod.Text) > 0 Then formatodef = "dd-MMM-yyyy HH:mm"
                If InStr(modo, "2", CompareMethod.Binary) > 0 Then formatodef = Replace(formatodef, "yyyy", "yy")
                If InStr(modo, "mm", CompareMethod.Text) > 0 Then formatodef = Replace(formatodef, "MMM", "MM")
                ' Only patterns that still hold ":mm" gain seconds, so on a date-only mode "ss"
                ' changes nothing.
                If InStr(modo, "ss", CompareMethod.Text) > 0 Then formatodef = Replace(formatodef, ":mm", ":mm:ss")
                If InStr(modo, "/", CompareMethod.Binary) > 0 Then formatodef = Replace(formatodef, "-", "/")
        End Select
        '
        fecha = Format(Now, formatodef)
        '
        Mid(fecha, 4, 1) = Mid(fecha, 4, 1).ToUpper
        ' The step before uppercases the fourth character, which is the first letter of the month
        ' name in the dd-MMM patterns and a digit or separator in the others. Dots are then
        ' stripped, including one a culture puts after an abbreviated month name.
        fecha = Replace(fecha, ".", "")
        Return fecha
    End Function

    ''' <summary>
    ''' Any exception from Process.Start turns into False, so callers test the result instead of
    ''' catching.
    ''' </summary>
    Public Function OpenUrl(url As String) As Boolean
        Try
            Process.Start(url)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the pattern the other routines follow. On Error jumps to ManageError, which passes the
    ''' error number, description, a reference string and the current method name to ShowError.
    ''' </summary>
    Public Sub EjemploOnError_ShowError()
        Dim ref As String
        Dim ret As Integer
        On Error GoTo ManageError
        ref = "¿?"
        ' Without this Exit Sub, normal flow would fall into the handler and show an error box
        ' with Err empty.
        Exit Sub
ManageError:
        'muestro error
        ret = ShowError(Err.Number.ToString & vbLf & Err.Description, ref, New StackFrame().GetMethod().Name)
        ' ShowError returns a DialogResult as Integer. Retry continues after the failing statement,
        ' while Cancel leaves the method.
        If ret = MsgBoxResult.Retry Then Resume Next
    End Sub

    ''' <summary>
    ''' Builds a Retry/Cancel warning box with time, machine, user, product, startup path, mode,
    ''' reference and message. It returns the DialogResult as Integer, and Retry is 4 both there and
    ''' in MsgBoxResult, which callers compare against. esteModulo records the last step reached, so
    ''' an error inside this routine names its step.
    ''' </summary>
    Public Function ShowError(texto As String, Optional referencia As String = "", Optional modo As String = "") As Integer
        On Error GoTo ManageError
        Dim esteModulo As String = "showErr-0"
        '
        Dim file As String
        Dim producto As String
        Dim pText As String
        Dim pTitulo As String
        Dim ret As Integer
        '
        If referencia.Trim = "" Then referencia = "-(noref)-"
        ' An empty reference still shows as "Ref: -(noref)-", so the box always has a reference
        ' line.
        referencia = "Ref: " & referencia
        If modo.Trim = "" Then modo = "(nomode)"

        esteModulo = "showErr-1"
        file = Application.ExecutablePath
        esteModulo = "showErr-2"
        producto = Application.ProductName & " (v " & Application.ProductVersion & " " & Application.CompanyName & ")"
        esteModulo = "showErr-3"
        pText = "ERROR drarotixShEr - " & GetFH() & "  pc:" & My.Computer.Name & "  usr:" & My.User.Name & vbLf &
        "prn: " & producto & vbLf & "stp: " & Application.StartupPath & vbLf & "::m:" & modo & "::" & vbLf & vbLf & vbLf &
        GetString(50, "-") & vbLf &
        referencia &
        vbLf & "ERROR: " & texto &
        vbLf & GetString(60, "_") &
        vbLf & "(puedes usar ControlC para copiar este mensaje)"
        esteModulo = "showErr-4"
        pTitulo = "ERROR - " & Application.ProductName & " - " & Application.CompanyName & " - " & Format(Now, "dd-MMM HH:mm")
        esteModulo = "showErr-5"
        ret = MessageBox.Show(pText, pTitulo, MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

        ShowError = ret
        Exit Function

ManageError:
        'muestro error
        Dim ret2 As Integer
        ' A failure while building the box is reported by calling ShowError again with the step
        ' name as the reference. Retry in that inner box resumes after the statement that failed.
        ret2 = ShowError(Err.Number.ToString & vbLf & Err.Description, esteModulo, New StackFrame().GetMethod().Name)
        If ret2 = MsgBoxResult.Retry Then Resume Next
    End Function

    ''' <summary>
    ''' Shows a message box configured by short codes and returns the button pressed as Integer.
    ''' "||" in the texts and the title becomes a line break, and "&amp;pc" in text2 or text3
    ''' becomes the user, machine and runtime version. Unless the title code already carries the
    ''' time, GetFH() becomes the first line of the body. Any runtime error goes to ShowError with
    ''' the current step.
    ''' </summary>
    Public Function ShowMsg(text1 As String, Optional text2 As String = "", Optional text3 As String = "", Optional titulo As String = "pnt", Optional icono As String = "i", Optional botones As String = "ok", Optional sonido As Integer = 40) As Integer
        On Error GoTo ManageError
        Dim esteModulo As String = "showMsg-0"

        '
        Dim pUser As String
        Dim pMachine As String
        Dim pVersion As String
        Dim pDevice As String
        '
        Dim ret As Integer
        Dim bttns As MessageBoxButtons
        Dim Text As String
        Dim ShowHelp As System.Windows.Forms.MessageBoxDefaultButton
        Dim icon As MessageBoxIcon
        '
        Dim showFhTitulo As Boolean

        '
        pUser = Environment.UserName
        pMachine = Environment.MachineName
        pVersion = Environment.Version.ToString
        pDevice = "winUser:" & pUser & " pc:" & pMachine & " winVer:" & pVersion
        '
        showFhTitulo = True
        text1 = Replace(text1, "||", vbLf)
        text2 = Replace(text2, "||", vbLf)
        text3 = Replace(text3, "||", vbLf)
        ' CompareMethod.Text makes "&PC" match as well as "&pc".
        text2 = Replace(text2, "&pc", " " & pDevice, , , CompareMethod.Text)
        text3 = Replace(text3, "&pc", " " & pDevice, , , CompareMethod.Text)
        titulo = Replace(titulo, "||", vbLf)

        esteModulo = "showMsg-1"
        'si el titulo empieza por + se antepone nombre, version y fecha-hora
        If GetLeft(titulo, 1) = "+" Then
            ' A title starting with "+" keeps the rest of its text after product, version and
            ' time. showFhTitulo is cleared so the time is not repeated in the body.
            titulo = Application.ProductName & " - v" & Application.ProductVersion & " - " & GetFH() & " - " & titulo.Substring(1)
            showFhTitulo = False
        End If

        ' pn, p      pname v vers
        ' pnt...     pname v vers fh
        esteModulo = "showMsg-2"
        ' Titles that are not one of these codes are shown as given.
        Select Case titulo.Trim.ToLower
            Case "pn", "p"
                titulo = Application.ProductName & " - v" & Application.ProductVersion
            Case "pnt", "tpn", "pnf", "fpn"
                titulo = Application.ProductName & " - v" & Application.ProductVersion & " - " & GetFH()
                showFhTitulo = False 'para que no salga en el contenido'
        End Select
        '
        esteModulo = "showMsg-3"
        If showFhTitulo Then
            Text = GetFH() & vbLf & vbLf & text1
        Else
            Text = text1
        End If
        '
        If Not IsNothing(text2) Then
            If text2.Length > 0 Then Text &= vbLf & vbLf & text2
        End If
        If Not IsNothing(text3) Then
            If text3.Length > 0 Then Text &= vbLf & vbLf & text3
        End If

        ' Every body ends with a rule line of 60 underscores and the copy hint.
        Text &= vbLf & vbLf & GetString(60, "_") & vbLf & "(puedes usar Control+C para copiar esta info de drarotixShM)"

        '
        If sonido > 0 And sonido < 37 Then sonido = 37
        ' Console.Beep accepts 37 to 32767 Hz. Values from 1 to 36 are raised to 37, values above
        ' 32767 drop to 19999, and zero or a negative value skips the beep. The default of 40
        ' beeps at 40 Hz for 50 ms.
        If sonido > 32767 Then sonido = 19999
        esteModulo = "showMsg-4"
        If sonido > 0 Then Console.Beep(sonido, 50)
        '
        Dim defaultButton As String
        Dim posDefBtn As Integer
        esteModulo = "showMsg-5"
        defaultButton = ""
        ShowHelp = MessageBoxDefaultButton.Button1
        ' A "*" goes right before the letter of the default button, and that letter stays in the
        ' code. Example: "ok*c" gives pos 3, default letter "c" and code "okc", which is OKCancel
        ' with Button2 as default. A star placed elsewhere changes the code and can fall through
        ' to OK.
        posDefBtn = InStr(botones, "*")
        If posDefBtn > 0 Then
            defaultButton = botones.Substring(posDefBtn, 1).ToLower
            Mid(botones, posDefBtn, 1) = " "
            botones = Replace(botones, " ", "")
        End If
        '
        esteModulo = "showMsg-6"
        ' Unrecognised button codes give a plain OK box. ShowHelp holds the default button, and
        ' Button1 stays in force unless a case below changes it.
        bttns = MessageBoxButtons.OK
        '
        Select Case botones.Trim.ToLower
            Case "ok", "o", "k"
                bttns = MessageBoxButtons.OK
            Case "okc", "oc", "kc", "cok", "co", "ck"
                bttns = MessageBoxButtons.OKCancel
                If defaultButton = "c" Then ShowHelp = MessageBoxDefaultButton.Button2
            Case "rc", "cr"
                bttns = MessageBoxButtons.RetryCancel
                If defaultButton = "c" Then ShowHelp = MessageBoxDefaultButton.Button2
            Case "ari", "air", "iar", "ira", "rai", "ria"
                bttns = MessageBoxButtons.AbortRetryIgnore
                If defaultButton = "r" Then ShowHelp = MessageBoxDefaultButton.Button2
                If defaultButton = "i" Then ShowHelp = MessageBoxDefaultButton.Button3
            Case "ync", "ycn", "nyc", "ncy", "cny", "cyn"
                bttns = MessageBoxButtons.YesNoCancel
                If defaultButton = "n" Then ShowHelp = MessageBoxDefaultButton.Button2
                If defaultButton = "c" Then ShowHelp = MessageBoxDefaultButton.Button3
            Case "yn", "ny", "sn"
                bttns = MessageBoxButtons.YesNo
                If defaultButton = "n" Then ShowHelp = MessageBoxDefaultButton.Button2
        End Select
        '
        esteModulo = "showMsg-7"
        icon = MessageBoxIcon.None
        ' Unknown icon codes give no icon. "i" and "a" both give Asterisk, the information icon,
        ' and "s", "err" and "h" all give Hand.
        Select Case icono.Trim.ToLower
            Case "i", "info", "in", "inf"
                icon = MessageBoxIcon.Asterisk
            Case "q", "question"
                icon = MessageBoxIcon.Question
            Case "a", "asterisk"
                icon = MessageBoxIcon.Asterisk
            Case "s", "stop"
                icon = MessageBoxIcon.Hand
            Case "e", "ex", "exclamation"
                icon = MessageBoxIcon.Exclamation
            Case "err", "error"
                icon = MessageBoxIcon.Hand
            Case "w", "warning"
                icon = MessageBoxIcon.Exclamation
            Case "h", "hand", "mano", "manita"
                icon = MessageBoxIcon.Hand
            Case "n", "no", "none"
                icon = MessageBoxIcon.None
        End Select

        esteModulo = "showMsg-9"
        ret = MessageBox.Show(Text, titulo, bttns, icon, ShowHelp)
        ShowMsg = ret
        Exit Function
ManageError:
        'muestro error
        Dim errTexto As String
        Dim ret2 As Integer
        errTexto = Err.Number.ToString & vbLf & Err.Description
        ret2 = ShowError(errTexto, esteModulo, New StackFrame().GetMethod().Name)
        ' Retry resumes after the failing statement, with esteModulo showing which step broke.
        If ret2 = MsgBoxResult.Retry Then Resume Next
    End Function

    ''' <summary>
    ''' Trims the path and ensures exactly one trailing backslash: "C:\tmp" becomes "C:\tmp\" and
    ''' "C:\tmp\\" becomes "C:\tmp\". Blank input returns "", so callers get "" rather than "\".
    ''' </summary>
    Public Function AddBarra(path As String) As String
        If path.Trim = "" Then Return ""
        path = path.Trim
        If path.Substring(path.Length - 1, 1) <> "\" Then
            path &= "\"
        Else
            If path.Substring(path.Length - 2, 2) = "\\" Then path = Left(path, Len(path) - 1)
        End If
        Return path.Trim()
    End Function


    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when there is none. Because
    ''' the test is pos &gt; 0, a backslash at index 0 alone leaves the string unchanged.
    ''' </summary>
    Public Function GetSoloFile(fichero As String) As String
        Dim pos As Integer = fichero.LastIndexOf("\")
        If pos > 0 Then
            Return fichero.Substring(pos + 1)
        Else
            Return fichero
        End If
    End Function

    ''' <summary>
    ''' Drops only the last extension: "C:\d\a.tar.gz" gives "a.tar". A name starting with its only
    ''' dot, like ".ini", gives "".
    ''' </summary>
    Public Function GetSoloFileSinExt(fichero As String) As String
        Dim res As String
        Dim pos As Integer
        '
        res = GetSoloFile(fichero)
        pos = InStrRev(res, ".")
        If pos > 0 Then
            res = res.Substring(0, pos - 1).Trim
        End If
        Return res
    End Function

    ''' <summary>
    ''' Keeps everything through the last backslash: "C:\d\a.txt" gives "C:\d\". Input with no
    ''' backslash gives "". GetIniFile relies on the trailing backslash when creating the folder.
    ''' </summary>
    Public Function GetSoloDir(fichero As String) As String
        Dim pos As Integer = InStrRev(fichero, "\")

        If pos > 0 Then
            Return fichero.Substring(0, pos)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the lowercased text after the last dot, without the dot: "A.TXT" gives "txt". No dot
    ''' gives "".
    ''' </summary>
    Public Function GetSoloExt(ByVal fichero As String) As String
        fichero = fichero.Trim
        Dim pos As Integer = InStrRev(fichero, ".")
        If pos > 0 Then
            Return fichero.Substring(pos).ToLower
        Else
            Return ""
        End If
    End Function

    Public Function Base64To(data As Byte()) As String
        If data Is Nothing Then
            Throw New ArgumentNullException("data")
        End If
        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Convert.FromBase64String throws FormatException for text that is not valid Base64.
    ''' </summary>
    Public Function Base64From(base64 As String) As Byte()
        If base64 Is Nothing Then
            Throw New ArgumentNullException("base64")
        End If
        Return Convert.FromBase64String(base64)
    End Function

    ''' <summary>
    ''' Depth-first file walk. The files directly in dir are added first, then each subfolder is
    ''' walked the same way, always into the same list, which is returned. Each Try swallows its
    ''' error, so an unreadable folder adds nothing and the walk goes on.
    ''' </summary>
    Public Function TreeList(dir As String, resultlist As List(Of String)) As List(Of String)
        Dim fol As MyServices.FileSystemProxy
        '
        fol = My.Computer.FileSystem
        '
        ' add directories content
        Try
            For Each foldr As String In fol.GetFiles(dir)
                resultlist.Add(foldr)
            Next
        Catch ex As Exception
        End Try

        Try
            ' call recursively for each subfolder
            For Each folder As String In fol.GetDirectories(dir)
                resultlist = TreeList(folder, resultlist)
            Next
        Catch ex As Exception
        End Try

        'liberar recursos
        fol = Nothing
        Return resultlist
    End Function

    Public Sub drarotixBeep1(ByRef sonidos As String, Optional espera As Integer = 50)
        '   sonidos separados por comas; en cada uno frecuencia-duracion, p.ej. drarotixBeep1("500-100,300,1000-50")
        '   si falta la duracion se usa la del primero (100 por defecto)
        Dim arr() As String
        Dim t() As String
        Dim t1 As Integer
        Dim f As Integer
        Dim b As Integer
        arr = Split(sonidos, ",")
        For x = 0 To UBound(arr)
            t = Split(arr(x), "-")
            ' Only the first tone sets the fallback duration. Example: "800,300-20" plays 800 Hz
            ' for the default 100 ms, then 300 Hz for 20 ms.
            If x = 0 Then
                If UBound(t) = 1 Then
                    t1 = Val(t(1))
                Else
                    t1 = 100
                End If
            End If
            f = Val(t(0))
            If UBound(t) = 1 Then
                b = Val(t(1))
            Else
                b = t1
            End If
            ' Values are clamped to 37 to 32766 Hz and 10 to 9000 ms. A non-numeric part reads as
            ' 0 through Val and plays at 37 Hz.
            If f < 37 Then f = 37
            If f > 32766 Then f = 32766
            If b < 10 Then b = 10
            If b > 9000 Then b = 9000
            Console.Beep(f, b)
            Sleep(espera)

        Next
    End Sub

    ''' <summary>
    ''' Input is lowercased and split on commas, and each part is "tone/duration" with 500 ms as the
    ''' default. The tone is a number in Hz or a note name. English or solfège names are accepted,
    ''' with "s" for sharp and "b" for flat, each mapped to the octave around 440 Hz. Example:
    ''' "a+/200" plays 880 Hz for 200 ms.
    ''' </summary>
    Public Sub drarotixBeep(Frecuencia_o_Nota_BARRA_Tiempo As String)
        'sin argumento beep estandar'
        'con barra separamos frecuencia o nota y duracion'
        'con comas separamos varias llamadas'
        'si pones + detras se dobla la frecuencia'
        'si pones - detras se divide por dos la frecuencia'
        '
        Dim arrs() As String
        Dim t() As String
        Dim toneDHz As Integer
        Dim Base As String = ""
        Dim muliplicarFrecu As Boolean
        Dim dividirFrecu As Boolean
        Dim frecu As UInteger = 0
        Dim arr2 As String
        Dim partes As Integer

        arr2 = Frecuencia_o_Nota_BARRA_Tiempo


        If Trim(arr2) = "" Then Console.Beep(440, 200) : Exit Sub
        arrs = Split(LCase(arr2), ",")
        For x = 0 To UBound(arrs)
            t = Split(arrs(x), "/")
            partes = UBound(t) + 1
            If partes >= 2 Then
                Base = Trim(t(0))
                toneDHz = Val(t(1))
            End If
            If partes = 1 Then
                Base = Trim(t(0))
                toneDHz = 500
            End If
            If partes < 1 Then Base = Trim(arrs(x)) : toneDHz = 500
            ' frecu is declared outside the loop, so a part whose base is neither numeric nor a
            ' known note keeps the frequency of the previous part.
            If IsNumeric(Base) Then frecu = Val(Base)
            ' Durations of 9 or less count as seconds: "la/2" plays 440 Hz for 2000 ms.
            If toneDHz <= 9 Then toneDHz = toneDHz * 1000
            ' manejo + y - al final
            muliplicarFrecu = False
            dividirFrecu = False
            ' The suffix is removed before the note lookup, so "c-" matches "C" and then halves
            ' 262 to 131.
            If Right(Base, 1) = "+" Then muliplicarFrecu = True : Base = Mid(Base, 1, Len(Base) - 1)
            If Right(Base, 1) = "-" Then dividirFrecu = True : Base = Mid(Base, 1, Len(Base) - 1)
            Select Case UCase(Base)
                Case "C", "DO"
                    frecu = 262
                Case "CS", "DOS", "DB", "REB"
                    frecu = 277
                Case "D", "RE"
                    frecu = 294
                Case "DS", "EB", "RES", "MIB"
                    frecu = 311
                Case "E", "MI"
                    frecu = 330
                Case "F", "FA"
                    frecu = 349
                Case "FS", "GB", "FAS", "SOLB"
                    frecu = 370
                Case "G", "SOL"
                    frecu = 392
                Case "GS", "AB", "SOLS", "LAB"
                    frecu = 415
                Case "A", "LA"
                    frecu = 440
                Case "AS", "BB", "LAS", "SIB"
                    frecu = 466
                Case "B", "SI"
                    frecu = 494
            End Select
            If muliplicarFrecu Then frecu = frecu * 2
            If dividirFrecu Then frecu = frecu / 2
            Console.Beep(frecu, toneDHz)
        Next

    End Sub

    Public Function SiNo(valor As Boolean) As String
        If valor Then Return "si"
        Return "no"
    End Function

    Public Function GetFile(wfile As String) As String
        'leer archivo y salir'
        Return FileIO.FileSystem.ReadAllText(wfile)
    End Function

    ''' <summary>
    ''' Cuts the string at its first Chr(0), as in a null-terminated buffer from a Windows API:
    ''' "abc" &amp; Chr(0) &amp; "xx" gives "abc". Empty input is returned as is.
    ''' </summary>
    Public Function CortaCadena(cadena As String) As String
        Dim l As Integer
        Dim i As Integer
        '
        Dim ascii As Integer
        '
        l = Len(cadena)
        '
        If l = 0 Then Return cadena
        '
        ascii = Asc(Left(cadena, 1))
        If ascii = 0 Then
            cadena = "" : Return cadena
        End If
        '
        For i = 1 To l
            ascii = Asc(Mid(cadena, i, 1))
            If ascii = 0 Then
                cadena = Left(cadena, i - 1)
                Return cadena
            End If
        Next
        Return cadena
    End Function

    Public Function ExisteFile(F As String) As Boolean
        Return IO.File.Exists(F)
    End Function

    ''' <summary>
    ''' Returns the text after the first occurrence of parametro, up to the next space, or "" when
    ''' it is absent. Example: GetParam("/a /out:c:\t.txt /v", "/out:") gives "c:\t.txt". The match
    ''' is a plain substring, so it can also hit inside a longer token.
    ''' </summary>
    Public Function GetParam(donde As String, parametro As String) As String
        'si no encuentra param, retorna ''
        GetParam = ""
        Dim pos As Integer = InStr(donde, parametro)
        '
        If pos <= 0 Then Return ""
        '
        GetParam = Mid(donde, pos + Len(parametro))
        '
        pos = InStr(GetParam, " ")
        If pos > 0 Then GetParam = Left(GetParam, pos - 1)
        '
        Return GetParam
    End Function


    ''' <summary>
    ''' Returns the first longitud characters, or the whole string when it is shorter. Len(Nothing)
    ''' is 0, so Nothing gives "".
    ''' </summary>
    Public Function GetLeft(cadena As String, longitud As Integer) As String
        Dim largo As Integer
        If Len(cadena) = 0 Then Return ""
        largo = cadena.Length
        If largo = 0 Then Return ""
        If largo >= longitud Then Return cadena.Substring(0, longitud)
        Return cadena
    End Function

    ''' <summary>
    ''' Returns the last longitud characters, or the whole string when it is shorter.
    ''' </summary>
    Public Function GetRight(cadena As String, longitud As Integer) As String
        Dim largo As Integer
        largo = cadena.Length
        If largo = 0 Then Return ""
        If largo >= longitud Then Return cadena.Substring(largo - longitud, longitud)
        Return cadena
    End Function

    ''' <summary>
    ''' Repeats caracter numero times by concatenation. Zero or a negative count gives "".
    ''' </summary>
    Public Function GetString(numero As Integer, caracter As String) As String
        GetString = ""
        For y As Integer = 1 To numero
            GetString &= caracter
        Next
        Return GetString
    End Function

    ''' <summary>
    ''' Filled only by drarotixSplit, and replaced on every call.
    ''' </summary>
    Public drarotixArray() As String

    ''' <summary>
    ''' Splits cadena into drarotixArray and returns the element count. A separator inside a pair of
    ''' single quotes is swapped for Chr(130) so Split does not break that field there. The
    ''' placeholder stays in the returned elements. An unpaired quote ends the scan.
    ''' </summary>
    Public Function drarotixSplit(cadena As String, Optional separador As String = ",", Optional quitarQuotes As Boolean = False) As Integer

        Dim Comillas As String = "'"
        Dim Coma As String = Chr(130)
        Dim comilla1 As Integer
        Dim comilla2 As Integer
        Dim comas As Integer
        '
        Dim NuevaCadena As String
        Dim unQuote As String
        '
        NuevaCadena = cadena
        comilla1 = 0
        ' Walks quote pairs left to right. comilla1 finds the next quote after the previous pair
        ' and comilla2 the one after it. Example: "a,'b,c',d" with quitarQuotes False pairs
        ' positions 3 and 7, turns the inner comma into Chr(130) and splits into "a", the quoted
        ' field and "d", returning 3. With quitarQuotes True, the quotes become spaces instead.
        Do
            ' Starting one past the last closing quote keeps a closing quote from being read as
            ' the next opening one.
            comilla1 = comilla1 + 1
            comilla1 = InStr(comilla1, NuevaCadena, Comillas)
            If comilla1 <= 0 Then Exit Do
            comilla2 = InStr(comilla1 + 1, NuevaCadena, Comillas)
            If comilla2 <= 0 Then Exit Do
            '
            If quitarQuotes Then
                Mid(NuevaCadena, comilla1, 1) = " "
                Mid(NuevaCadena, comilla2, 1) = " "
                unQuote = Mid(NuevaCadena, comilla1 + 1, comilla2 - comilla1 - 1)
            Else
                unQuote = Mid(NuevaCadena, comilla1, comilla2 - comilla1 + 1)
            End If
            comas = InStr(unQuote, separador)
            If comas > 0 Then
                drarotixLogAdd("error csv-sep: " & unQuote & " <---- " & cadena)
                unQuote = Replace(unQuote, separador, Coma)
                ' Mid overwrites in place without changing the string's length, so positions found
                ' so far stay valid when the replacement is as long as the text it replaces.
                Mid(NuevaCadena, If(quitarQuotes, comilla1 + 1, comilla1)) = unQuote
                comilla1 = comilla2
            Else
                comilla1 = comilla2
            End If
        Loop
        '
        drarotixArray = Split(NuevaCadena, separador)
        Return drarotixArray.Length
    End Function

    'vs-awk'
    Public vsAwk1 As String
    Public vsAwk1_F() As String
    Public vsAwk1_n As Integer
    Public vsAwk1_PosAt() As UInteger
    'vsAwk1_n         numero de palabras'
    'vsAwk1_F(#)      cada palabra, F(0) la cadena original'
    'vsAwk1_PosAt(#)  posicion en la linea del principio de la palabra, 1 = 1er caracter'

    Public Sub drarotixVsAwk(cadena As String, Optional separador As String = ",")
        ' Reset first, so an empty line leaves vsAwk1_n at 0 and vsAwk1_F as Nothing.
        vsAwk1_n = 0
        vsAwk1_F = Nothing
        If cadena = "" Then Exit Sub
        '
        Dim cadena2 As String
        ' The sentinel adds one more element. That gives room to
        ' shift the fields up one slot, so F(1) is the first field and F(0) the whole line. For
        ' example, "a,b" gives n = 2, F(1) "a", F(2) "b".
        cadena2 = cadena.Trim & separador & "clavo"
        vsAwk1_F = Split(cadena2, separador)
        vsAwk1_n = UBound(vsAwk1_F)
        'recolocar cadena original en F(0)
        Dim Tam As Integer
        ' Copies from the top down so no field is overwritten before it moves. The sentinel in the
        ' top slot is the one overwritten.
        For x As Integer = vsAwk1_n - 1 To 0 Step -1
            vsAwk1_F(x + 1) = vsAwk1_F(x)
        Next
        ' F(0) gets the untrimmed line, while the fields come from the trimmed copy.
        vsAwk1_F(0) = cadena
        '
        If vsAwk1_n > 0 Then
            Dim np As Integer = 1
            ' PosAt(1) is always 1. Each separator found at 0-based index x sets the next field
            ' start to x + 2, the 1-based position just past a one-character separator. Example:
            ' "a,b" has its comma at x = 1, so PosAt(2) is 3. Positions are measured on the
            ' untrimmed line.
            ReDim vsAwk1_PosAt(vsAwk1_n + 1)
            vsAwk1_PosAt(1) = 1
            Dim Largo As Integer = Len(separador)
            For x As Integer = 0 To Len(cadena) - 1
                If cadena.Substring(x, Largo) = separador Then
                    np += 1
                    vsAwk1_PosAt(np) = x + 2
                End If
            Next
        End If
        ' With fewer than 99 fields, the array grows to Tam + 80 so callers can index past the
        ' last field. Only slots Tam to Tam + 9 that hold Nothing or "" become "". Example: n = 2
        ' gives upper bound 82, F(3) to F(11) set to "", and the rest left Nothing.
        Tam = UBound(vsAwk1_F)
        If Tam < 99 Then
            Dim nuevoTam As Integer = Tam + 50
            ReDim Preserve vsAwk1_F(nuevoTam + 30)
            For x As Integer = Tam To Tam + 9
                If vsAwk1_F(x) = Nothing Then vsAwk1_F(x) = ""
            Next
        End If
    End Sub

    Public Function IsFileLocked(ByVal strFileName As String) As Boolean
        ' If the file does not exist, the file cannot be locked.
        If IO.File.Exists(strFileName) = False Then
            IsFileLocked = False
        Else
            ' If the file cannot be opened, it is already locked.
            On Error Resume Next

            Dim iFilenum As Integer = FreeFile()
            FileOpen(iFilenum, strFileName, OpenMode.Binary)

            ' Close the file if it was successfully opened.
            FileClose(iFilenum)

            ' Any error raised by the open or the close leaves Err.Number nonzero. A file that
            ' opened and closed cleanly keeps the default False.
            If Err.Number <> 0 Then
                Err.Clear()
                IsFileLocked = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts the program, updates infoLabel before and after, and returns the elapsed time as
    ''' seconds with three decimals plus "s". Example: 2.5 s gives "2.500s", with the culture's
    ''' decimal separator. Errors go to ShowError with the step code and file name, and Retry
    ''' resumes after the failing statement.
    ''' </summary>
    Public Function ExecCmd2(fileName As String, argumentos As String, opciones As String, infoLabel As Label, titulo As String, Optional panel As ToolStripStatusLabel = Nothing, Optional Wait As Boolean = True) As String
        'devuelve el tiempo de ejecucion en segundos
        'opciones: "*shellexecute" lanza con ShellExecute y no espera
        On Error GoTo ManageError
        Dim esteModulo2 As String = "exe2-0"
        Dim error1 As String
        Dim ret2 As Integer
        Dim psi As ProcessStartInfo
        Dim p As Process
        Dim t0 As Date
        Dim t1 As Date
        Dim tiempo As TimeSpan
        Dim t As String
        t0 = Now
        '
        esteModulo2 = "exe2-1"
        infoLabel.Text = "wait " & titulo & "..."

        esteModulo2 = "exe2-2"
        psi = New ProcessStartInfo
        esteModulo2 = "exe2-3"
        psi.FileName = fileName
        psi.Arguments = argumentos
        esteModulo2 = "exe2-4"

        ' opciones is lowercased first, so the flag matches in any case.
        If InStr(opciones.ToLower, "*shellexecute") > 0 Then psi.UseShellExecute = True
        esteModulo2 = "exe2-5"

        p = Process.Start(psi)
        '
        esteModulo2 = "exe2-6a"
        ' The routine waits only when UseShellExecute is False. With "*shellexecute" it returns at
        ' once, and the time then covers only the launch.
        If Not psi.UseShellExecute Then

            esteModulo2 = "exe2-6c"
            ' A program with no window has no input to wait for, and says so with an error.
            On Error Resume Next
            p.WaitForInputIdle()
            On Error GoTo ManageError
            esteModulo2 = "exe2-7"
            ' Blocks the calling thread until the child process exits.
            p.WaitForExit()
        End If

        esteModulo2 = "exe2-8"
        t1 = Now
        tiempo = t1.Subtract(t0)
        t = tiempo.TotalSeconds.ToString("0.000") & "s"
        esteModulo2 = "exe2-9"
        infoLabel.Text = "end " & titulo & ". (" & t & ")"

        ExecCmd2 = t
        Exit Function
        '
ManageError:
        'muestro error
        error1 = Err.Number.ToString & vbLf & Err.Description
        ret2 = ShowError(error1, esteModulo2 & vbLf & fileName, New StackFrame().GetMethod().Name)
        If ret2 = MsgBoxResult.Retry Then Resume Next
    End Function

    ''' <summary>
    ''' The default log is %TEMP%\&lt;AssemblyName&gt;-&lt;two-digit year&gt;.log, so a new file
    ''' starts each year. A name without a backslash goes to %TEMP%. The error log is the same name
    ''' with ".log" replaced by "-error.log", case-insensitively. "show" or "*show" opens both logs
    ''' in Notepad instead of writing.
    ''' </summary>
    Public Sub drarotixLogAdd(cadenaLog As String, Optional fileLog As String = "")
        'log normal y log de errores: las lineas con ERROR se graban en los dos
        '
        Dim salida As Boolean = False
        Dim añoHoy As String
        Dim ahora As String
        Dim fileErrorLog As String
        Dim esError As Boolean

        añoHoy = Now.ToString("yy")
        If fileLog = "" Then fileLog = AddBarra(Environ("TEMP")) & My.Application.Info.AssemblyName & "-" & añoHoy & ".log"
        '
        'si no hay ruta, uso el temporal'
        If InStr(fileLog, "\") < 1 Then fileLog = AddBarra(Environ("TEMP")) & fileLog
        '
        fileErrorLog = Replace(fileLog, ".log", "-error.log", , , CompareMethod.Text)

        If cadenaLog.Trim.ToLower = "*show" Or cadenaLog.Trim.ToLower = "show" Then
            MsgBox("pueden existir dos logs, uno normal y otro de errores, se intentan visualizar los dos.", MsgBoxStyle.OkOnly)
            If IO.File.Exists(fileErrorLog) Then Shell("notepad.exe " & fileErrorLog, AppWinStyle.NormalFocus)
            If IO.File.Exists(fileLog) Then Shell("notepad.exe " & fileLog, AppWinStyle.NormalFocus)
            Sleep(2000)
        Else

            ' Line feeds become " - " so each entry stays on one line in the file.
            cadenaLog = Replace(cadenaLog, vbLf, " - ")
            If cadenaLog = vbNullString Then cadenaLog = ""
            '
            Static tope As UInteger
            tope += 1
            Do
                Dim fichero As Integer
                fichero = FreeFile()
                ' salida is not reset between the two passes. The "NEW" header goes into the
                ' normal log only when that file was new, and into the error log when either file
                ' was new during this call.
                If Not IO.File.Exists(fileLog) Then
                    salida = True
                End If
                FileOpen(fichero, fileLog, OpenMode.Append)
                ahora = Format(Now, "ddMM HH:mm:ss")
                If salida Then
                    PrintLine(fichero, ahora & " NEW " & Environ("COMPUTERNAME"))
                End If

                '
                Select Case cadenaLog.Trim
                    ' A blank or whitespace-only entry writes an empty line without a time stamp.
                    Case ""
                        PrintLine(fichero, "")
                    Case Else
                        PrintLine(fichero, ahora & " " & cadenaLog)
                End Select
                FileClose(fichero)
                ' Each pass also writes the entry to My.Application.Log, so an error entry reaches
                ' that log twice.
                My.Application.Log.WriteEntry(cadenaLog)

                ' A second pass into the error file runs only when the text contains "ERROR" in
                ' any case. esError ends the loop after that pass.
                If InStr(cadenaLog, "ERROR", CompareMethod.Text) <= 0 Then Exit Do
                If esError = True Then
                    Exit Do
                Else
                    fileLog = fileErrorLog
                    esError = True
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Sets the default printer by running rundll32 printui /y /n with the name quoted. Double
    ''' quotes are removed from the name so it cannot break the quoted argument. Shell returns the
    ''' new process id, so a nonzero value only means rundll32 started, and the name is returned
    ''' without waiting for the change.
    ''' </summary>
    Public Function PrinterSet(ponerPrinterComoDefault As String) As String
        PrinterSet = ""
        If ponerPrinterComoDefault.Trim = "" Then Return ""
        '
        Dim ret As Integer = Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""",
                                                    Replace(ponerPrinterComoDefault, """", "")), AppWinStyle.MinimizedFocus)
        If ret > 0 Then
            Return ponerPrinterComoDefault
        Else
            Return ""
        End If
    End Function

    Public Function PrinterGet(quePrinter As String) As String
        'sin parametro (blanco, default, omision) devuelve la impresora por defecto
        'si no, la primera instalada cuyo nombre contiene quePrinter
        Dim objPrinter As Printing.PrinterSettings
        Dim ret As String = ""

        Dim quePrinterLow As String
        quePrinterLow = quePrinter.Trim.ToLower
        Select Case quePrinterLow
            Case "default", "omision", ""
                ' A new PrinterSettings holds the system default printer, and any exception
                ' reading its name returns "".
                objPrinter = New Printing.PrinterSettings
                Dim nombre As String
                Try
                    nombre = objPrinter.PrinterName
                Catch ex As Exception
                    nombre = ""
                Finally
                    objPrinter = Nothing
                End Try
                ret = nombre
                Return ret
        End Select

        For Each printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            ' Case-insensitive substring match. The first installed printer in enumeration order
            ' wins, and no match returns "".
            If InStr(1, printer, quePrinter, CompareMethod.Text) <> 0 Then Return printer
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Maps a short name to %APPDATA%\drarotix\&lt;name&gt;.ini. On first use it writes CrtDate in
    ''' section "create". A blank name returns "".
    ''' </summary>
    Public Function GetIniFile(FileCorto As String) As String
        GetIniFile = ""
        If FileCorto.Trim = "" Then Exit Function
        GetIniFile = AddBarra(Environ("appdata")) & "drarotix\" & FileCorto.Trim & ".ini"
        ' An existing file is left untouched, so CrtDate keeps the stamp of the first call that
        ' created it.
        If Not ExisteFile(GetIniFile) Then
            ' The profile API does not create folders.
            IO.Directory.CreateDirectory(GetSoloDir(GetIniFile))
            ' GetFH with no mode gives the "dd-MMM-yyyy HH:mm" form.
            WriteIni(GetIniFile, "create", "CrtDate", GetFH)
        End If
    End Function

    Public Function isWindowsAdministrator() As Boolean
        ' Binds My.User to the current Windows identity before the role check, so the check does
        ' not depend on how My.User was set up elsewhere.
        My.User.InitializeWithWindowsUser()
        'Retrieve windows identity information.
        If My.User.IsAuthenticated Then
            'Check whether this user is member of the administrators group'
            If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
                Return True
            End If
        End If
        Return False
    End Function

End Module
