Public Class frmInicio
    Inherits Form
End Class
