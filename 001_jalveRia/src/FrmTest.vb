''' <summary>
''' A plain test window; Main names it after End, so it is never shown.
''' </summary>
Public Class FrmTest
    Inherits System.Windows.Forms.Form
End Class
