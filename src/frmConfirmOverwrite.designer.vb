Partial Class frmConfirmOverwrite
    Inherits Windows.Forms.Form

    Private _checkedList As CheckedListBox

End Class
