' Shared helper routines for a Windows Forms program: INI file access through the Win32 profile
' API, duration and timestamp formatting, message and error dialogs, path string slicing, console
' beeps, awk-style and quote-aware field splitting, a text log in the TEMP folder, process
' launching and printer selection. Several routines build on one another. The dialogs and the
' about box call GetFH and GetString. The error handlers in ShowMsg, ShowError and ExecCmd2 route
' back into ShowError, drarotixSplit logs through drarotixLogAdd, and GetIniFile combines
' AddBarra, GetSoloDir and WriteIni. The splitting routines publish their results in module-level
' fields that later calls overwrite, so a caller must read them before splitting again.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.IO

Imports System.Drawing.Printing
Imports System.Math

Imports GemBox

''' <summary>
''' Module members are shared program-wide, so the public fields below are global state, not
''' per-caller results.
''' </summary>
Module drarotixModGen
    ''' <summary>
    ''' These hold the results of drarotixVsAwk and drarotixSplit, and each call overwrites them for
    ''' every caller.
    ''' </summary>
    Public vsAwk1 As String
    ''' <summary>
    ''' After drarotixVsAwk, index 0 holds the whole input line and indexes 1 to vsAwk1_n hold the
    ''' fields, like awk's $0 and $1..$n. It is Nothing when the input was empty.
    ''' </summary>
    Public vsAwk1_F() As String
    ''' <summary>
    ''' Field count set by drarotixVsAwk; 0 for an empty input.
    ''' </summary>
    Public vsAwk1_n As Integer
    ''' <summary>
    ''' 1-based character position in the input where each field starts, indexed like vsAwk1_F.
    ''' </summary>
    Public vsAwk1_PosAt() As UInteger
    ''' <summary>
    ''' Elements produced by the last drarotixSplit call.
    ''' </summary>
    Public drarotixArray() As String

    ''' <summary>
    ''' The ANSI entry points marshal VB Strings as ANSI buffers. For reading, the caller must pass
    ''' a buffer already filled to the wanted size, as GetIni does.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads one key through a buffer of 1024 spaces that the API overwrites. The API returns the
    ''' count of characters copied, so Left$ cuts off the unused padding.
    ''' </summary>
    Public Function GetIni(ByVal iniFile As String, ByVal iniSection As String, ByVal iniKey As String, Optional ByVal iniDefault As String = "") As String
        Dim iniValue As String, iniLon As Integer

        iniValue = Space(1024)
        iniLon = GetPrivateProfileString(iniSection, iniKey, iniDefault, iniValue, iniValue.Length, iniFile)
        ' A count of 0 means nothing was copied. This covers a missing key, a missing file and a
        ' key present with an empty value, and all of them give iniDefault.
        If iniLon = 0 Then
            GetIni = iniDefault
        Else
            GetIni = Left$(iniValue, iniLon)
        End If
    End Function
    Public Function WriteIni(ByVal iniFile As String, ByVal iniSection As String, ByVal iniKey As String, ByVal iniValue As String) As Boolean
        ' The API returns nonzero on success, so the result is True only when the write went
        ' through.
        WriteIni = WritePrivateProfileString(iniSection, iniKey, iniValue, iniFile) <> 0
    End Function
    ''' <summary>
    ''' Blocks the calling thread, so on the UI thread the forms stop responding for the whole wait.
    ''' </summary>
    Public Sub Sleep(milisegundos As Integer)
        System.Threading.Thread.Sleep(milisegundos)
    End Sub

    ''' <summary>
    ''' Splits a count of seconds into days, hours, minutes and seconds, then removes zero and
    ''' singular parts with text replacements. For 3725 it builds "0 dias, 1 horas, 2 minutos, 5
    ''' segundos", drops the day part and singularizes the hour. That gives " 1 hora, 2 minutos, 5
    ''' segundos", or " 1 h 2 m 5 s" when abreviado is True.
    ''' </summary>
    Public Function formatSegundos(s As Integer, Optional abreviado As Boolean = True) As String
        Dim cMin As Integer = 60
        Dim min, hor, dia, seg As Integer

        min = s \ cMin 'redondear para abajo
        seg = s - min * cMin
        hor = min \ cMin
        min = min - hor * 60
        dia = hor \ 24
        hor = hor - dia * 24

        formatSegundos = dia & " dias, " & hor & " horas, " & min & " minutos, " & seg & " segundos"

        ' With one or more days, the seconds are dropped by cutting the string right after the
        ' word "minutos", without its comma. For 90061 seconds this gives "1 dias, 1 horas, 1
        ' minutos", which the replacements turn into "1 dia, 1 hora, 1 minutos", or "1 d 1 h 1 m"
        ' abbreviated.
        If dia > 0 Then
            Dim p As Integer
            p = InStr(formatSegundos, "minutos,")
            If p > 0 Then
                ' p is 1-based from InStr while Substring counts from 0, so a length of p + 6 ends
                ' exactly on the last letter of "minutos".
                formatSegundos = formatSegundos.Substring(0, p + 6).Trim ' si hay dias solo mostramos hasta minutos
            End If
        End If

        If dia = 0 Then formatSegundos = Replace(formatSegundos, "0 dias,", "")
        If dia = 1 Then formatSegundos = Replace(formatSegundos, "1 dias,", "1 dia,")
        ' The leading space keeps these patterns from matching inside larger numbers, so " 10
        ' horas," is left alone.
        formatSegundos = Replace(formatSegundos, " 0 horas,", "")
        formatSegundos = Replace(formatSegundos, " 0 minutos,", "")
        formatSegundos = Replace(formatSegundos, " 1 minutos,", " 1 minuto,")
        formatSegundos = Replace(formatSegundos, " 1 horas,", " 1 hora,")

        If abreviado Then
            formatSegundos = Replace(formatSegundos, "dias,", "d")
            formatSegundos = Replace(formatSegundos, "dia,", "d")
            formatSegundos = Replace(formatSegundos, "horas,", "h")
            formatSegundos = Replace(formatSegundos, "hora,", "h")
            formatSegundos = Replace(formatSegundos, "minutos,", "m")
            ' This pattern catches "minutos" without a comma, which only appears at the end of the
            ' string cut for durations of a day or more.
            formatSegundos = Replace(formatSegundos, "minutos", "m")
            formatSegundos = Replace(formatSegundos, "minuto,", "m")
            formatSegundos = Replace(formatSegundos, "segundos", "s")
        End If

    End Function

    ''' <summary>
    ''' Builds "product vVersion yyMMdd-HHmm" from the application's product data. Only the
    ''' timestamp comes from file, which defaults to the running executable.
    ''' </summary>
    Public Function getVersion(Optional file As String = "") As String
        If file.Trim = "" Then
            file = Application.ExecutablePath
        End If
        Dim fname = GetSoloFile(file)
        Dim fdate1 As Date
        If IO.File.Exists(file) Then
            fdate1 = IO.File.GetLastWriteTime(file)
        Else
            ' Nothing for a Date is its minimum value, so a missing file shows as 010101-0000.
            fdate1 = Nothing
        End If
        getVersion = Application.ProductName & " v" & Application.ProductVersion & " " & Format(fdate1, "yyMMdd-HHmm")
    End Function

    ''' <summary>
    ''' Shows an information box with product, executable, screen, memory, OS, user and uptime
    ''' details. Answering Yes writes the same text to a file in TEMP and opens it in Notepad.
    ''' </summary>
    Public Sub AcercaDe(ByRef frm As Form, Optional adicional As String = "", Optional url As String = "www.ejemplo.example")
        Dim dataInfo As String
        Dim version As String, fhmodif As Date
        Dim msg2 As String = vbLf & vbTab & "(puedes copiar esta info con Control+C o pinchar boton 'Si')"

        If url = "" Then url = "http://ejemplo.example"

        Dim tit As String = "About / Acerca de... " + Application.ProductName + " - " + Application.CompanyName + " - " + GetFH()
        If adicional <> "" Then adicional = vbLf & vbLf & vbTab & adicional

        version = "--"
        Dim exeFile = Application.ExecutablePath
        Dim exeFile2 = GetSoloFile(exeFile)

        If IO.File.Exists(exeFile) Then
            fhmodif = IO.File.GetLastWriteTime(exeFile)
        Else
            fhmodif = Nothing
        End If
        ' The Administrator role check is shown as SI or NO.
        Dim esAdm = SiNo(My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator)).ToUpper()

        dataInfo = "pName:" & vbTab & Application.ProductName & vbLf _
            & "exe:" & vbTab & exeFile2 & "  Version " & Application.ProductVersion & ", " & version _
                & "  (" & Format(fhmodif, "dd-MMM-yyyy HHmm") & ")" & vbLf _
            & vbTab & Application.CompanyName & adicional

        ' Memory is divided by 1,000,000, so it is shown in decimal megabytes. For uptime,
        ' TickCount is a signed 32-bit millisecond count that turns negative after about 24.9
        ' days. Masking with &HFFFFFFFFL reads it as unsigned, so uptimes up to about 49.7 days
        ' still show correctly. Dividing by 1000 keeps the seconds within Integer range for
        ' formatSegundos.
        dataInfo = dataInfo & vbLf & vbLf & "dir:" & vbTab & GetSoloDir(exeFile) & vbLf _
        & "screen:" & vbTab & frm.Width & " x " & frm.Height & " px de " & Screen.PrimaryScreen.Bounds.Width & " x " & Screen.PrimaryScreen.Bounds.Height & "px" & vbLf _
        & "mem: " & vbTab & Format(My.Computer.Info.AvailablePhysicalMemory / 1000000, "#,##0 MB") & " libres de " & Format(My.Computer.Info.TotalPhysicalMemory / 1000000, "#,##0 MB") & vbLf _
        & "OS:" & vbTab & My.Computer.Info.OSFullName & ",  vers: " & My.Computer.Info.OSVersion & ", plat: " & My.Computer.Info.OSPlatform & ", " & vbLf _
            & vbTab & "verst: " & Environment.OSVersion.ToString & vbLf _
        & "pc:" & vbTab & My.Computer.Name & ", user:" & Environment.UserName & ", domain:" & Environment.UserDomainName & vbLf _
        & "pc-On: " & vbTab & formatSegundos((Environment.TickCount And &HFFFFFFFFL) \ 1000, True) & vbLf _
        & "admin:" & vbTab & esAdm & vbLf _
        & "64bit:" & vbTab & SiNo(Environment.Is64BitOperatingSystem).ToUpper

        dataInfo = dataInfo & vbLf & vbLf _
            & vbTab & url + "  :: (c) Ejemplo Sistemas  ::  www.ejemplo.example  ::"

        dataInfo = dataInfo & vbLf & msg2

        ' The No button is the default, so pressing Enter only closes the box.
        If MessageBox.Show(dataInfo, tit, MessageBoxButtons.YesNo, _
                            MessageBoxIcon.Information, _
                            MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' The copy hint is removed so the saved file holds only the data.
            dataInfo = Replace(dataInfo, msg2, "")
            Dim lineas() As String = Split(dataInfo, vbLf)

            Dim iNumFile As Integer
            Dim nomFileTemp As String

            iNumFile = FreeFile()
            ' The file name comes from the executable name, so each program overwrites its own
            ' file on every save.
            nomFileTemp = AddBarra(Environ("temp")) & exeFile2 & "_about_drarotix.txt"
            FileOpen(iNumFile, nomFileTemp, OpenMode.Output)
            PrintLine(iNumFile, tit)
            PrintLine(iNumFile, "")
            For ni As Integer = 0 To lineas.Count - 1 'partimos en ventanas de linea
                PrintLine(iNumFile, lineas(ni))
            Next
            FileClose(iNumFile)
            Sleep(50)
            Shell("notepad.exe " & nomFileTemp, AppWinStyle.NormalFocus)
            Sleep(3000)

        End If
    End Sub

    ''' <summary>
    ''' Formats Now with a pattern chosen by a short code. Unlisted codes, including the empty
    ''' string, build a pattern from letters found in modo. For example, "fh2ss" gives dd-MMM-yy
    ''' HH:mm:ss and "f/" gives dd/MMM/yyyy.
    ''' </summary>
    Public Function GetFH(Optional modo As String = "") As String
        ' returns formatted now datetime
        Dim fmt As String
        ' Lowercasing makes the Case labels case-insensitive, so "DT" and "dt" choose the same
        ' format.
        modo = modo.ToLower

        Select Case modo
            Case "dt"
                fmt = "yyMMddHHmmss"
            Case "dt-", "f-h", "d-t"
                fmt = "yyMMdd-HHmmss"
            Case "dt_", "f_h", "d_t"
                fmt = "yyMMdd_HHmmss"
            Case "dt4"
                fmt = "yyyyMMddHHmmss"
            Case "dt4-"
                fmt = "yyyyMMdd-HHmmss"
            Case "dt4_"
                fmt = "yyyyMMdd_HHmmss"
            Case "t4"
                fmt = "HHmm"
            Case "t5"
                fmt = "HH:mm"
            Case "t6"
                fmt = "HHmmss"
            Case "t8"
                fmt = "HH:mm:ss"
            Case "d4"
                fmt = "ddMM"
            Case "md"
                fmt = "MMdd"
            Case "d5"
                fmt = "dd-MM"
            Case "d6"
                fmt = "ddMMyy"
            Case "d8"
                fmt = "ddMMyyyy"
            Case "d10", "f", "f4"
                fmt = "dd-MM-yyyy"
            Case "y6"
                fmt = "yyMMdd"
            Case "ym"
                fmt = "yyMM"
            Case "y8"
                fmt = "yyyyMMdd"
            Case "y10"
                fmt = "yyyy-MM-dd"
            Case Else
                fmt = "dd-MMM-yyyy HH:mm"
                ' The checks run in order, and later ones refine earlier ones: "f" means date
                ' only, but "fh" restores the time.
                If InStr(modo, "f", vbTextCompare) > 0 Then
                    fmt = "dd-MMM-yyyy"
                End If
                If InStr(modo, "fh", vbTextCompare) > 0 Then
                    fmt = "dd-MMM-yyyy HH:mm"
                End If
                If InStr(modo, "2") > 0 Then 'caracter 2 en modo para sacar el año con solo 2 digitos
                    fmt = Replace(fmt, "yyyy", "yy")
                End If
                If InStr(modo, "mm", vbTextCompare) > 0 Then 'mm (o cualquier mayuscula/minus) en modo para poner mes NUMERICO
                    fmt = Replace(fmt, "MMM", "MM")
                End If
                If InStr(modo, "ss", vbTextCompare) > 0 Then 'ss (o cualquier mayuscula/minus) en modo para poner segundos
                    fmt = Replace(fmt, ":mm", ":mm:ss")
                End If
                If InStr(modo, "/") > 0 Then 'caracter / en modo para poner barras separadoras entre las fechas
                    fmt = Replace(fmt, "-", "/")
                End If
        End Select
        GetFH = Format(Now, fmt)
        ' In dd-MMM patterns the fourth character is the first letter of the month name, which is
        ' capitalized here. In numeric patterns it is a digit or separator and stays the same.
        ' Dots are then removed, since some cultures write abbreviated months with a trailing dot.
        Mid(GetFH, 4, 1) = Mid(GetFH, 4, 1).ToUpper
        GetFH = Replace(GetFH, ".", "")
    End Function
    ''' <summary>
    ''' Any exception from Process.Start is reported as False instead of being raised.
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
    ''' Template of the On Error pattern used by the routines below: the handler formats Err and
    ''' asks ShowError whether to retry.
    ''' </summary>
    Sub EjemploOnError_ShowError()
        On Error GoTo MyError
        Dim numerror As String = "¿?"
        ' Exit Sub keeps normal flow from falling into the handler label.
        Exit Sub
MyError:
        Dim cadena As String

        cadena = Err().Number.ToString + Chr(10) + Err().Description
        ' Retry resumes after the failing statement, and Cancel leaves the routine.
        Select Case ShowError(cadena, numerror, New System.Diagnostics.StackFrame().GetMethod().Name)
            Case MsgBoxResult.Retry
                Resume Next
        End Select
    End Sub
    ''' <summary>
    ''' Returns the MessageBox result, Retry or Cancel, as an Integer. Callers resume at the next
    ''' statement on Retry.
    ''' </summary>
    Public Function ShowError(texto As String, Optional referencia As String = "", Optional modo As String = "") As Integer
        ' Builds a report around texto with time, machine, user, product and startup path, and
        ' offers Retry preselected. Callers compare the result with MsgBoxResult.Retry, which
        ' works because DialogResult.Retry and MsgBoxResult.Retry share the value 4.
        On Error GoTo MyError
        ' awhere records the last step reached, so a failure inside this method reports where it
        ' happened when the handler calls ShowError again.
        Dim awhere As String = "showErr-0"
        If referencia.Trim = "" Then referencia = "-(noref)-"
        referencia = "Ref: " & referencia
        If modo.Trim = "" Then modo = "(nomode)"
        awhere = "showErr-1"
        Dim exeFile = Application.ExecutablePath

        awhere = "showErr-2"
        Dim prod = Application.ProductName + " (v " & Application.ProductVersion & " " & Application.CompanyName & ")"
        awhere = "showErr-3"
        Dim texto2 = "ERROR drarotixShEr - " & GetFH() & "  pc:" & My.Computer.Name & "  usr:" & My.User.Name & _
            vbLf & "prn: " & prod & vbLf & "stp: " & Application.StartupPath & vbLf & _
            "::m:" & modo & "::" & vbLf & vbLf & vbLf & GetString(50, "-") & vbLf & referencia & vbLf & "ERROR: " & texto & vbLf & _
            GetString(60, "_") & vbLf & "(puedes usar ControlC para copiar este mensaje)"

        awhere = "showErr-4"
        Dim tit = "ERROR - " & Application.ProductName & " - " & Application.CompanyName & " - " + Format(Now(), "dd-MMM HH:mm")
        awhere = "showErr-5"
        Dim r = MessageBox.Show(texto2, tit, MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Return r
        Exit Function
MyError:
        Dim cadena As String

        cadena = Err().Number.ToString & vbLf & Err().Description
        ' The handler calls ShowError recursively. Retry resumes after the failed statement, so
        ' the later steps run with whatever values were already set.
        Select Case ShowError(cadena, awhere, New System.Diagnostics.StackFrame().GetMethod().Name)
            Case MsgBoxResult.Retry
                Resume Next
        End Select

    End Function


    ''' <summary>
    ''' Shows a MessageBox whose title, buttons and icon are given as short letter codes. The body
    ''' is built from up to three texts, an optional timestamp prefix and a copy hint, with an
    ''' optional beep first. The DialogResult is returned as an Integer.
    ''' </summary>
    Function ShowMsg(text1 As String, Optional text2 As String = "", _
                        Optional text3 As String = "", Optional titulo As String = "pnt", _
                         Optional icono As String = "i", Optional botones As String = "ok", _
                         Optional sonido As Integer = 40) As Integer
        On Error GoTo MyError
        Dim awhere As String = "showMsg-0"
        Dim eqpUser As String = Environment.UserName
        Dim eqpName As String = Environment.MachineName
        Dim winVer As String = Environment.Version.ToString()
        Dim eqpPerfil As String = "winUser:" & eqpUser & " pc:" & eqpName & " winVer:" & winVer

        Dim pfn1 = True ' pon prefijo de fecha en mensaje texto

        text1 = Replace(text1, "||", vbLf) ' permite en el string usar el caracter || para hacer saltos de linea con un solo caracter
        text2 = Replace(text2, "||", vbLf)
        text3 = Replace(text3, "||", vbLf)
        ' In text2 and text3, only the first "&pc", matched in any case, becomes the user, machine
        ' and runtime version text.
        text2 = Replace(text2, "&pc", " winUser:" & eqpPerfil, 1, , CompareMethod.Text)
        text3 = Replace(text3, "&pc", " winUser:" & eqpPerfil, 1, , CompareMethod.Text)

        titulo = Replace(titulo, "||", vbLf)
        awhere = "showMsg-1"

        ' A title starting with "+" keeps its text after the "+" but gets product, version and
        ' current time in front of it. Since the time is then in the title, the body is not
        ' prefixed with it.
        If GetLeft(titulo, 1) = "+" Then
            titulo = Application.ProductName & " - v" & Application.ProductVersion & " - " & GetFH() & " - " & titulo.Substring(1)
            pfn1 = False
        End If


        awhere = "showMsg-2"

        ' "pn" and "p" give product and version. "pnt" and its variants also add the time and so
        ' drop the body timestamp. Any other title is shown as given.
        Select Case titulo.Trim.ToLower
            Case "pn", "p" : titulo = Application.ProductName & " - v" & Application.ProductVersion
            Case "pnt", "tpn", "pnf", "fpn"
                titulo = Application.ProductName & " - v" & Application.ProductVersion & " - " & GetFH()
                pfn1 = False
        End Select

        awhere = "showMsg-3"

        Dim msg As String
        If pfn1 Then
            msg = GetFH() & vbLf & vbLf & text1
        Else
            msg = text1
        End If
        If Not IsNothing(text2) Then
            If text2.Length > 0 Then
                msg = msg & vbLf & vbLf & text2
            End If
        End If
        If Not IsNothing(text3) Then
            If text3.Length > 0 Then
                msg = msg & vbLf & vbLf & text3
            End If
        End If
        msg = msg & vbLf & vbLf & GetString(60, "_") & vbLf & "(puedes usar Control+C para copiar esta info de drarotixShM)"

        ' Console.Beep accepts 37 to 32767 Hz, so small positive values are raised to 37 and
        ' larger ones lowered. 0 or a negative value means no beep.
        If sonido > 0 And sonido < 37 Then sonido = 37
        If sonido > 32767 Then sonido = 19999

        awhere = "showMsg-4"
        If sonido > 0 Then Console.Beep(sonido, 50)

        awhere = "showMsg-5"
        Dim butdef = ""
        Dim defBoton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
        ' A "*" marks the default button by the letter that follows it; the "*" is removed and
        ' that letter is kept. For "ok*c", butdef is "c" and botones becomes "okc", giving
        ' OKCancel with Cancel as default.
        Dim v = InStr(botones, "*")
        If v > 0 Then
            butdef = botones.Substring(v, 1).ToLower
            Mid(botones, v, 1) = " "
            botones = Replace(botones, " ", "")
        End If

        awhere = "showMsg-6"

        Dim but As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK
        ' Several orders of the same letters are accepted. An unrecognized code leaves the single
        ' OK button.
        Select Case botones.Trim.ToLower
            Case "ok", "o", "k" : but = MessageBoxButtons.OK
            Case "okc", "oc", "kc", "cok", "co", "ck" : but = MessageBoxButtons.OKCancel
                If butdef = "c" Then defBoton = MessageBoxDefaultButton.Button2
            Case "rc", "cr" : but = MessageBoxButtons.RetryCancel
                If butdef = "c" Then defBoton = MessageBoxDefaultButton.Button2
            Case "ari", "air", "iar", "ira", "rai", "ria" : but = MessageBoxButtons.AbortRetryIgnore
                If butdef = "r" Then defBoton = MessageBoxDefaultButton.Button2
                If butdef = "i" Then defBoton = MessageBoxDefaultButton.Button3
            Case "ync", "ycn", "nyc", "ncy", "cny", "cyn" : but = MessageBoxButtons.YesNoCancel
                If butdef = "n" Then defBoton = MessageBoxDefaultButton.Button2
                If butdef = "c" Then defBoton = MessageBoxDefaultButton.Button3
            Case "yn", "ny", "sn" : but = MessageBoxButtons.YesNo
                If butdef = "n" Then defBoton = MessageBoxDefaultButton.Button2
        End Select

        awhere = "showMsg-7"

        Dim ico As MessageBoxIcon = MessageBoxIcon.None
        ' An unrecognized code leaves no icon. "a" also maps to Information, and several codes
        ' share Hand.
        Select Case icono.Trim.ToLower
            Case "i", "info", "in", "inf" : ico = MessageBoxIcon.Information
            Case "q", "question" : ico = MessageBoxIcon.Question
            Case "a", "asterisk" : ico = MessageBoxIcon.Information
            Case "s", "stop" : ico = MessageBoxIcon.Hand
            Case "e", "ex", "exclamation" : ico = MessageBoxIcon.Exclamation
            Case "err", "error" : ico = MessageBoxIcon.Hand
            Case "w", "warning" : ico = MessageBoxIcon.Warning
            Case "h", "hand", "mano", "manita" : ico = MessageBoxIcon.Hand
            Case "n", "no", "none" : ico = MessageBoxIcon.None
        End Select

        awhere = "showMsg-9"

        Dim r = MessageBox.Show(msg, titulo, but, ico, defBoton)
        Return r
        Exit Function
MyError:
        Dim cadena As String

        cadena = Err().Number.ToString & vbLf & Err().Description
        Select Case ShowError(cadena, awhere, New System.Diagnostics.StackFrame().GetMethod().Name)
            Case MsgBoxResult.Retry
                Resume Next
        End Select

    End Function

    ''' <summary>
    ''' Returns path trimmed and ending in a backslash, with a doubled final backslash reduced by
    ''' one. "C:\tmp" gives "C:\tmp\" and "C:\tmp\\" gives "C:\tmp\". A blank path stays empty
    ''' rather than becoming "\".
    ''' </summary>
    Public Function AddBarra(path As String) As String
        If path.Trim = "" Then Return ""
        path = path.Trim
        If path.Substring(path.Length - 1, 1) = "\" Then ' evita error con 2 o mas barras al final
            If path.Substring(path.Length - 2, 2) = "\\" Then
                path = Left(path, Len(path) - 1)
            End If
        Else
            path = path & "\"
        End If
        Return path.Trim
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when there is none, so
    ''' "C:\a\b.txt" gives "b.txt".
    ''' </summary>
    Public Function GetSoloFile(fichero As String) As String
        Dim x = fichero.LastIndexOf("\")
        If x > 0 Then
            Return fichero.Substring(x + 1)
        End If
        Return fichero
    End Function
    ''' <summary>
    ''' Cuts the file name at its last dot and trims it, so "C:\a\b.tar.gz" gives "b.tar". Names
    ''' without a dot come back unchanged.
    ''' </summary>
    Public Function GetSoloFileSinExt(fichero As String) As String
        GetSoloFileSinExt = GetSoloFile(fichero)
        Dim x = InStrRev(GetSoloFileSinExt, ".")
        If x > 0 Then
            GetSoloFileSinExt = GetSoloFileSinExt.Substring(0, x - 1).Trim
        End If
    End Function

    ''' <summary>
    ''' Keeps everything up to and including the last backslash, so "C:\a\b.txt" gives "C:\a\". A
    ''' bare name gives "", which the Word routines treat as a missing folder.
    ''' </summary>
    Public Function GetSoloDir(fichero As String) As String
        Dim x = InStrRev(fichero, "\")
        If x > 0 Then
            Return fichero.Substring(0, x)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' InStrRev is 1-based and Substring is 0-based, so Substring(x) starts just after the dot:
    ''' "Doc.TXT" gives "txt", lowercased and without the dot.
    ''' </summary>
    Public Function GetSoloExt(fichero As String) As String
        fichero = fichero.Trim
        Dim x As Integer = InStrRev(fichero, ".")
        If x > 0 Then
            Return fichero.Substring(x).ToLower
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
    ''' Text that is not valid Base64 makes Convert.FromBase64String throw a FormatException.
    ''' </summary>
    Public Function Base64From(base64 As String) As Byte()
        If base64 Is Nothing Then
            Throw New ArgumentNullException("base64")
        End If

        Return Convert.FromBase64String(base64)
    End Function

    ''' <summary>
    ''' Appends the full paths of files under dir to resultlist, depth-first, so a folder's own
    ''' files come before those of its subfolders. A folder that cannot be listed is skipped
    ''' silently. The same list object is filled and returned, so the caller must pass an existing
    ''' list.
    ''' </summary>
    Public Function TreeList(dir As String, resultlist As List(Of String)) As List(Of String)
        With My.Computer.FileSystem
            Try
                For Each subarchivo As String In .GetFiles(dir)
                    resultlist.Add(subarchivo)
                Next
            Catch ex As Exception
            End Try

            Try
                For Each subdir As String In .GetDirectories(dir)
                    resultlist = TreeList(subdir, resultlist)
                Next
            Catch ex As Exception
            End Try

        End With
        Return resultlist
    End Function

    ''' <summary>
    ''' Plays comma-separated "frequency-duration" tones, pausing espera ms after each. The first
    ''' item's duration becomes the default for later items without one, or 100 ms if the first has
    ''' none. So "440-200,880" plays both tones for 200 ms.
    ''' </summary>
    Public Sub drarotixBeep1(ByRef sonidos As String, Optional espera As Integer = 50)
        Dim baa = Split(sonidos, ",")
        Dim b1() As String, frecuencia, duracion, duracion_general As Integer
        For i As Integer = 0 To UBound(baa)
            b1 = Split(baa(i), "-")
            If i = 0 Then
                If UBound(b1) = 1 Then
                    duracion_general = Val(b1(1))
                Else
                    duracion_general = 100
                End If
            End If
            frecuencia = Val(b1(0))
            If UBound(b1) = 1 Then
                duracion = Val(b1(1))
            Else
                duracion = duracion_general
            End If
            ' Values are clamped to the range Console.Beep accepts and to durations of 10 ms to 9
            ' s. Val gives 0 for non-numeric text, which becomes 37 Hz.
            If frecuencia < 37 Then frecuencia = 37
            If frecuencia > 32766 Then frecuencia = 32766
            If duracion < 10 Then duracion = 10
            If duracion > 9000 Then duracion = 9000
            Console.Beep(frecuencia, duracion)
            Sleep(espera)
        Next
    End Sub

    ''' <summary>
    ''' Plays comma-separated tones written as a note or frequency with an optional "/time", in any
    ''' case; an empty argument plays one 440 Hz beep for 200 ms. Time defaults to 500 ms, and
    ''' values up to 9 are read as seconds. So "a/2,c+" plays 440 Hz for 2 s, then 524 Hz for 0.5 s.
    ''' </summary>
    Public Sub drarotixBeep(Frecuencia_o_Nota_BARRA_Tiempo As String)
        Dim freqNote = ""
        Dim freqNum As UInteger = 0
        Dim tiempo As Integer
        Dim f1(), nota() As String
        Dim fi As String
        fi = Frecuencia_o_Nota_BARRA_Tiempo
        If Trim(fi) = "" Then Console.Beep(440, 200) : Exit Sub
        f1 = Split(LCase(fi), ",")
        Dim conv As Boolean

        For i = 0 To UBound(f1)
            nota = Split(f1(i), "/")
            Dim c As Integer = UBound(nota) + 1
            If c >= 2 Then
                freqNote = Trim(nota(0))
                tiempo = Val(nota(1))
            End If
            If c = 1 Then
                freqNote = Trim(nota(0))
                tiempo = 500
            End If
            If c < 1 Then
                freqNote = Trim(f1(i))
                tiempo = 500
            End If
            ' A numeric entry sets the frequency directly; it then reaches Case Else, which keeps
            ' that value.
            If IsNumeric(freqNote) Then freqNum = Val(freqNote)

            If tiempo <= 9 Then
                tiempo = tiempo * 1000
            End If

            conv = False
            Dim esMas As Boolean = False ' si nota con '+' quiere decir subir un octava
            Dim esMenos As Boolean = False ' si nota con '-' quiere decir bajar un octava
            ' A trailing "+" doubles the frequency and a trailing "-" halves it, moving one octave
            ' up or down.
            If Right(freqNote, 1) = "+" Then
                esMas = True
                freqNote = Mid(freqNote, 1, Len(freqNote) - 1)
            End If
            If Right(freqNote, 1) = "-" Then
                esMenos = True
                freqNote = Mid(freqNote, 1, Len(freqNote) - 1)
            End If
            ' English or Spanish note names, with S for sharp and B for flat, map to fourth-octave
            ' equal-temperament frequencies rounded to whole hertz, with A at 440. An unknown name
            ' keeps the frequency from the previous entry.
            Select Case UCase(freqNote)
                Case "C", "DO" : freqNum = 262
                Case "CS", "DOS", "DB", "REB" : freqNum = 277
                Case "D", "RE" : freqNum = 294
                Case "DS", "EB", "RES", "MIB" : freqNum = 311
                Case "E", "MI" : freqNum = 330
                Case "F", "FA" : freqNum = 349
                Case "FS", "GB", "FAS", "SOLB" : freqNum = 370
                Case "G", "SOL" : freqNum = 392
                Case "GS", "AB", "SOLS", "LAB" : freqNum = 415
                Case "A", "LA" : freqNum = 440
                Case "AS", "BB", "LAS", "SIB" : freqNum = 466
                Case "B", "SI" : freqNum = 494
                Case Else : conv = True
            End Select
            If esMas Then freqNum = freqNum * 2
            If esMenos Then freqNum = freqNum / 2
            Console.Beep(freqNum, tiempo)
        Next
        Exit Sub

    End Sub

    Function SiNo(valor As Boolean) As String
        If valor Then Return "si"
        Return "no"
    End Function

    ''' <summary>
    ''' ReadAllText detects the encoding from a byte order mark and otherwise reads the file as
    ''' UTF-8.
    ''' </summary>
    Function GetFile(wfile As String) As String
        ' reads asii file wfile
        GetFile = FileIO.FileSystem.ReadAllText(wfile)

    End Function
    ''' <summary>
    ''' Cuts at the first Chr(0), as in buffers filled by API calls. "ab" &amp; Chr(0) &amp; "cd"
    ''' gives "ab", and a string starting with Chr(0) gives "".
    ''' </summary>
    Function CortaCadena(cadena As String) As String
        'devuelve una cadena hasta encontrar un car đ 0

        If Len(cadena) = 0 Then
            CortaCadena = cadena
        ElseIf Asc(Left(cadena, 1)) = 0 Then
            cadena = ""
            CortaCadena = cadena
        Else
            For i = 1 To Len(cadena)
                If Asc(Mid(cadena, i, 1)) = 0 Then
                    cadena = Left(cadena, i - 1)
                    CortaCadena = cadena
                    Exit Function
                End If
            Next i
            CortaCadena = cadena
        End If
    End Function

    Public Function ExisteFile(F As String) As Boolean
        Return IO.File.Exists(F)
    End Function

    ''' <summary>
    ''' Returns the text right after parametro up to the next space, or "" when parametro is absent.
    ''' For example, GetParam("/u:ana /p:1", "/u:") gives "ana".
    ''' </summary>
    Function GetParam(donde As String, parametro As String) As String
        GetParam = ""
        Dim z As Integer = InStr(donde, parametro)
        If z > 0 Then
            GetParam = Mid(donde, z + Len(parametro))
            z = InStr(GetParam, " ")
            If z > 0 Then
                GetParam = Left(GetParam, z - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns at most longitud characters from the start. A shorter string comes back whole, and
    ''' Len lets Nothing give "".
    ''' </summary>
    Function GetLeft(cadena As String, longitud As Integer) As String
        If Len(cadena) = 0 Then Return ""
        Dim lc As Integer = cadena.Length
        If lc = 0 Then
            Return ""
        ElseIf lc >= longitud Then
            Return cadena.Substring(0, longitud)
        Else
            Return cadena
        End If
    End Function

    ''' <summary>
    ''' Same from the end: GetRight("report.txt", 3) gives "txt".
    ''' </summary>
    Function GetRight(cadena As String, longitud As Integer) As String
        Dim lc As Integer = cadena.Length
        If lc = 0 Then
            Return ""
        ElseIf lc >= longitud Then
            Return cadena.Substring(lc - longitud, longitud)
        Else
            Return cadena
        End If
    End Function

    ''' <summary>
    ''' Concatenates caracter numero times; a numero of 0 or less gives "".
    ''' </summary>
    Public Function GetString(numero As Integer, caracter As String) As String
        Dim cadenares As String = ""
        For i As Integer = 1 To numero
            cadenares = cadenares + caracter
        Next
        Return cadenares
    End Function

    ''' <summary>
    ''' Splits cadena into the shared drarotixArray and returns its element count. A separator
    ''' inside a pair of single quotes is first replaced with Chr(130), so that quoted field is not
    ''' split, and the Chr(130) stays in the element. With quitarQuotes, "a,'b,c',d" gives 3
    ''' elements, the middle one being " b" &amp; Chr(130) &amp; "c ".
    ''' </summary>
    Public Function drarotixSplit(cadena As String, Optional separador As String = ",", Optional quitarQuotes As Boolean = False) As Integer
        Dim q As String = Chr(39) ' '
        Dim qq As String = Chr(130)
        Dim i1 As Integer, i2 As Integer, ps As Integer
        Dim t As String
        Dim cad As String = cadena
        ' Each pass finds the next pair of single quotes, starting one character past the previous
        ' closing quote. An unmatched quote ends the scan and stays in the text.
        While True
            i1 = i1 + 1
            i1 = InStr(i1, cad, q)
            If i1 <= 0 Then Exit While
            i2 = InStr(i1 + 1, cad, q)
            If i2 <= 0 Then Exit While
            ' With quitarQuotes the quotes become spaces, which keeps every position in cad
            ' unchanged and leaves those spaces in the element.
            If quitarQuotes Then
                Mid(cad, i1, 1) = " "
                Mid(cad, i2, 1) = " "
                t = Mid(cad, i1 + 1, i2 - i1 - 1)
            Else
                t = Mid(cad, i1, i2 - i1 + 1)
            End If
            ' The field is logged with the word "error", which drarotixLogAdd matches in any case,
            ' so it also reaches the error log. Its separators are then replaced with Chr(130) and
            ' written back over the same span, so the final Split passes over them.
            ps = InStr(t, separador)
            If ps > 0 Then
                drarotixLogAdd("error csv-sep: " & t & " <---- " & cadena)
                t = Replace(t, separador, qq)
                Mid(cad, If(quitarQuotes, i1 + 1, i1)) = t
                i1 = i2
            Else
                i1 = i2
            End If

        End While
        ' Split yields at least one element, so an empty cadena gives a count of 1.
        drarotixArray = Split(cad, separador)
        Return drarotixArray.Length
    End Function
    ''' <summary>
    ''' Splits a line into awk-like fields held in the module fields. An empty line sets the count
    ''' to 0 and vsAwk1_F to Nothing, but leaves vsAwk1_PosAt as the previous call set it.
    ''' </summary>
    Public Sub drarotixVsAwk(cadena As String, Optional separador As String = ",")
        vsAwk1_n = 0 ' no hay parametros
        vsAwk1_F = Nothing
        If cadena <> "" Then
            ' The separator and "clavo" add one slot so the shift below can move every
            ' field up by one, and the sentinel itself is overwritten. For example, "a,b" gives
            ' vsAwk1_n 2, F(1) "a" and F(2) "b".
            vsAwk1_F = Split(cadena.Trim & separador & "clavo", separador) ' ponemos separador final para añadir el ultimo valor
            ' The sentinel adds one element beyond the real fields, so UBound equals the field
            ' count.
            vsAwk1_n = UBound(vsAwk1_F)
            ' Fields move up one index, from the top down, so none is overwritten before it is
            ' copied.
            For i = vsAwk1_n - 1 To 0 Step -1
                vsAwk1_F(i + 1) = vsAwk1_F(i)
            Next
            vsAwk1_F(0) = cadena    ' el valor total vsAwk1_n el $0 del awk
            If vsAwk1_n > 0 Then    ' si solo hay 1 campo, no hay p1 ni p2
                Dim vsAwk1_contaP1p2 = 1
                ReDim vsAwk1_PosAt(vsAwk1_n + 1)
                vsAwk1_PosAt(1) = 1 ' aproximado: porque con ' será 1, con comilla 2. no controlado
                Dim lsep = Len(separador)
                ' A separator at 0-based index i marks a field starting at 1-based position i + 2,
                ' for a one-character separator. In "ab,c" the comma is at index 2, so PosAt(2) is
                ' 4, where "c" starts. Positions count in cadena as passed, before the trim used
                ' for the fields.
                For i = 0 To Len(cadena) - 1
                    If cadena.Substring(i, lsep) = separador Then
                        vsAwk1_contaP1p2 = vsAwk1_contaP1p2 + 1
                        vsAwk1_PosAt(vsAwk1_contaP1p2) = i + 2 ' de momento todos los separadores los consideramos de 1 caracter.. si 'hola X', la X esta en la posicion 7 awk y 6 vbasic
                    End If
                Next
            End If
            ' Short arrays grow to an upper bound of n + 80, so reading past the last field stays
            ' in range. Indexes n + 1 to n + 9 get "". For "a,b" the upper bound becomes 82 and
            ' F(3) to F(11) are "".
            Dim anterior = UBound(vsAwk1_F)
            If anterior < 99 Then
                Dim grande As Integer = anterior + 50
                ReDim Preserve vsAwk1_F(grande + 30)
                Dim otro = anterior + 9
                For i = anterior To otro
                    If vsAwk1_F(i) = Nothing Then vsAwk1_F(i) = ""
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Missing files give False. Otherwise any error raised while opening in Binary mode or closing
    ''' gives True. The answer only reflects the moment of the call.
    ''' </summary>
    Public Function IsFileLocked(strFileName As String) As Boolean
        If Not IO.File.Exists(strFileName) Then Return False
        On Error Resume Next 'Disable error checking.
        Dim myFile = FreeFile() 'Request an unused file number.
        'Open deh file (will throw an error if open by another process.)
        FileOpen(myFile, strFileName, OpenMode.Binary) 'FileOpen is the vb6 syntax.
        FileClose(myFile) 'Close file.
        Dim errorValue = Err.Number() 'Save the error number that occurred
        If errorValue = 0 Then Return False 'File is not locked
        Err.Clear() 'Reset Err object (just to be sure).
        Return True
    End Function
    ''' <summary>
    ''' Starts fileName with argumentos, showing "wait titulo..." and then "end titulo. (n.nnns)" in
    ''' infoLabel. Returns the elapsed time as text with three decimals and an "s".
    ''' </summary>
    Function ExecCmd2(fileName As String, argumentos As String, opciones As String, infoLabel As Label, _
                      titulo As String, Optional panel As ToolStripStatusLabel = Nothing, Optional Wait As Boolean = True) As String
        On Error GoTo MyError
        Dim awhere As String = "exe2-0"
        Dim start As Date = Now
        awhere = "exe2-1"
        infoLabel.Text = "wait " & titulo & "..."
        awhere = "exe2-2"
        Dim psi = New System.Diagnostics.ProcessStartInfo()
        awhere = "exe2-3"
        psi.FileName = fileName
        psi.Arguments = argumentos
        awhere = "exe2-4"
        ' "*shellexecute" anywhere in opciones, in any case, starts through the shell. The waits
        ' below run only when UseShellExecute is False; otherwise the time covers only the launch.
        If InStr(opciones.ToLower, "*shellexecute") > 0 Then
            psi.UseShellExecute = True
        End If
        awhere = "exe2-5"
        Dim p As System.Diagnostics.Process
        p = System.Diagnostics.Process.Start(psi)
        awhere = "exe2-6a"
        If psi.UseShellExecute = False Then
            awhere = "exe2-6c"
            ' A program with no window has no input to wait for, and says so with an error.
            On Error Resume Next
            p.WaitForInputIdle()
            On Error GoTo MyError
            awhere = "exe2-7"
            ' WaitForExit blocks the calling thread until the started program ends.
            p.WaitForExit()
        End If
        awhere = "exe2-8"
        Dim endfin As TimeSpan = Now().Subtract(start)
        Dim tt As String = endfin.TotalSeconds.ToString("0.000") & "s"
        awhere = "exe2-9"
        infoLabel.Text = "end " & titulo & ". (" & tt & ")"
        ExecCmd2 = tt
        Exit Function
MyError:
        Dim cadena As String

        cadena = Err().Number.ToString & vbLf & Err().Description
        ' The error reference adds fileName to the step marker, and Retry resumes after the failed
        ' statement.
        Select Case ShowError(cadena, awhere & vbLf & fileName, New System.Diagnostics.StackFrame().GetMethod().Name)
            Case MsgBoxResult.Retry
                Resume Next
        End Select
    End Function
    ''' <summary>
    ''' Appends a timestamped line to a text log, by default in TEMP and named after the assembly
    ''' and two-digit year, and also writes it to My.Application.Log. A bare file name is placed in
    ''' TEMP; a name containing a backslash is used as given.
    ''' </summary>
    Public Sub drarotixLogAdd(cadenaLog As String, Optional fileLog As String = "")
        Static vez As UInteger
        Dim vez_log_error As Boolean

        Dim vez2 = False
        Dim anno_2d = DateAndTime.Now.ToString("yy")
        If fileLog = "" Then fileLog = AddBarra(Environ("TEMP")) & My.Application.Info.AssemblyName & "-" & anno_2d & ".log"
        If InStr(fileLog, "\") < 1 Then fileLog = AddBarra(Environ("TEMP")) & fileLog
        Dim fileLogError = Replace(fileLog, ".log", "-error.log", Compare:=CompareMethod.Text)

        ' "show" or "*show" opens the error log and the normal log in Notepad, where they exist,
        ' instead of writing anything.
        If cadenaLog.Trim.ToLower = "*show" Or cadenaLog.Trim.ToLower = "show" Then
            MsgBox("pueden existir dos logs, uno normal y otro de errores, se intentan visualizar los dos.")
            If IO.File.Exists(fileLogError) Then Shell("notepad.exe " & fileLogError, AppWinStyle.NormalFocus)
            If IO.File.Exists(fileLog) Then Shell("notepad.exe " & fileLog, AppWinStyle.NormalFocus)
            Sleep(2000)
            Exit Sub
        End If
        ' Line feeds become " - " so each entry stays on one line.
        cadenaLog = Replace(cadenaLog, vbLf, " - ")
        If cadenaLog = Nothing Then cadenaLog = ""
        vez = vez + 1

loop1:
        Dim fnumero = FreeFile()
        ' A new file gets a first line with the time, "NEW" and the computer name.
        If Not IO.File.Exists(fileLog) Then
            vez2 = True
        End If
        FileOpen(fnumero, fileLog, OpenMode.Append)
        Dim tiempo As String
        tiempo = Format(Now, "ddMM HH:mm:ss")
        If vez2 Then
            PrintLine(fnumero, tiempo & " NEW " & Environ("COMPUTERNAME"))
        End If
        Dim c = cadenaLog.Trim
        ' A blank message writes an empty line without a timestamp.
        If c = "" Then
            PrintLine(fnumero, "")
        Else
            PrintLine(fnumero, tiempo & " " & cadenaLog)
        End If

        FileClose(fnumero)
        My.Application.Log.WriteEntry(cadenaLog)

        ' A message containing "ERROR", in any case, is written again to the "-error.log" file and
        ' to My.Application.Log by jumping back to loop1. vez_log_error stops a third pass. vez2
        ' keeps its value, so when the main log was just created, the error log also gets the NEW
        ' line.
        If InStr(cadenaLog, "ERROR", CompareMethod.Text) > 0 Then
            If vez_log_error Then
                Exit Sub
            End If
            fileLog = fileLogError
            vez_log_error = True
            GoTo loop1
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Makes the named printer the Windows default by running printui through rundll32, with double
    ''' quotes stripped from the name. Shell returns a process ID as soon as the command starts, so
    ''' a returned name only shows that the command was launched.
    ''' </summary>
    Function PrinterSet(ponerPrinterComoDefault As String) As String
        If ponerPrinterComoDefault.Trim = "" Then
            Return ""
        End If
        PrinterSet = ""
        Dim r As Integer = Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", _
                                               ponerPrinterComoDefault.Replace("""", "")), _
                AppWinStyle.MinimizedFocus)
        If r > 0 Then PrinterSet = ponerPrinterComoDefault
        Exit Function


    End Function

    Function PrinterGet(quePrinter As String) As String
        ' quePrinter: " ", "omision"  o "default"   o  nombre-completo-impresora
        '                  0                1                   2
        Dim t As Integer = 0
        Dim impre_def As String = ""
        ' Blank, "default" or "omision" give the default printer name. Other text gives the first
        ' installed printer whose name contains it, in any case, or "" when none does.
        Select Case quePrinter.Trim.ToLower
            Case "default", "omision", ""
                t = 1
            Case Else
                t = 2
        End Select

        If t = 1 Then
            ' A new PrinterSettings refers to the system default printer.
            Dim PrinterSettings As New Printing.PrinterSettings
            Try
                Return PrinterSettings.PrinterName
            Catch ex As Exception
                Return ""
            Finally
                PrinterSettings = Nothing
            End Try
        Else
            Dim printername As String
            For Each printername In System.Drawing.Printing.PrinterSettings.InstalledPrinters()
                If InStr(1, printername, quePrinter, CompareMethod.Text) Then
                    Return printername
                End If

            Next
        End If
        Return "" ' no encuentra la impresora
    End Function
    ''' <summary>
    ''' Returns the path of FileCorto.ini for use with GetIni and WriteIni. A blank name gives ""
    ''' without touching the disk.
    ''' </summary>
    Public Function GetIniFile(FileCorto As String) As String
        If FileCorto.Trim = "" Then Return ""
        ' The file lives under the drarotix folder in APPDATA. A new one is created by writing its
        ' creation time as CrtDate under [create], and the path is returned either way.
        Dim file As String = AddBarra(Environ("appdata")) & "drarotix\" & FileCorto.Trim & ".ini"
        If Not ExisteFile(file) Then
            ' The profile API does not create folders.
            IO.Directory.CreateDirectory(GetSoloDir(file))
            WriteIni(file, "create", "CrtDate", GetFH())
        End If
        Return file

    End Function
    ''' <summary>
    ''' Loads the Windows identity into My.User before checking, and returns True only for an
    ''' authenticated user in the built-in Administrators role.
    ''' </summary>
    Function isWindowsAdministrator() As Boolean
        My.User.InitializeWithWindowsUser()
        If My.User.IsAuthenticated AndAlso My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
            Return True
        End If
        Return False
    End Function

End Module
