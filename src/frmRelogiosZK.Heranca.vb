Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

End Class
