Partial Class frmStampe
    Inherits System.Windows.Forms.Form

End Class
