''' <summary>
''' The apiWord main window. Main shows it with the command line in comando, so the script named by
''' *FP= runs while it loads.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        paramFP = GetParam(comando, "*FP=")
        If paramFP = "" OrElse Not IO.File.Exists(paramFP) Then
            ShowError("ERROR NO FILE *FP=" & paramFP & vbLf & comando, "frmMain-FP", "")
            Return
        End If
        lblPie.Text = GetSoloFile(paramFP)
        UpdateWord(paramFP)
    End Sub
End Class
