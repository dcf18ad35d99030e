Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents CheckBox1 As CheckBox
End Class
