Partial Class frmAutentificare
    Inherits Windows.Forms.Form

    Private _txtUtilizator As Windows.Forms.TextBox
    Private _txtParola As Windows.Forms.TextBox
    Private _lblMesaj As Windows.Forms.Label
    Private _btnOk As Windows.Forms.Button

End Class
