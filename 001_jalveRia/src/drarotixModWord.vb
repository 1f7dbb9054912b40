Imports GemBox
Imports GemBox.Document
Imports GemBox.Document.Tables

Module drarotixModWord
    Public vsWord As DocumentModel

    ''' <summary>
    ''' The license call runs only while vsWord is Nothing, which is before the first load or after
    ''' drarotixWordClose. Any later load replaces the shared document.
    ''' </summary>
    Public Sub drarotixWordOpen(fichero As String, Optional visible As Boolean = True)
        If vsWord Is Nothing Then
            drarotixLicense(1)
        End If

        ' GetSoloDir looks only for "\", so a bare file name is rejected even if the file exists.
        Dim path = GetSoloDir(fichero)
        If path = "" Then
            Throw New ArgumentException("falta path fichero")
        End If
        If Not ExisteFile(fichero) Then
            Throw New ArgumentException("no existe fichero " & fichero)
        End If

        vsWord = DocumentModel.Load(fichero)
    End Sub

    Public Sub drarotixWordSave(fichero As String, Optional formato As String = "")
        If vsWord Is Nothing Then
            Throw New ArgumentException("Word No instanciado drarotixWordOpen()")
        End If
        If fichero.Trim = "" Then
            Throw New ArgumentException("falta fichero")
        End If
        Dim path = GetSoloDir(fichero)
        If path = "" Then
            Throw New ArgumentException("falta path fichero")
        End If

        vsWord.Save(fichero)
    End Sub

    ''' <summary>
    ''' Sets the library key of a component; 1 is GemBox.Document.
    ''' </summary>
    Public Sub drarotixLicense(componente As Integer)
        If componente = 1 Then
            GemBox.Document.ComponentInfo.SetLicense("YOUR-LICENSE-KEY")
        End If
    End Sub

    Public Sub drarotixWordClose()
        If vsWord Is Nothing Then
            Exit Sub
        End If

        vsWord = Nothing
    End Sub


End Module
