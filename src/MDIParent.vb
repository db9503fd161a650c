Public Class MDIParent

End Class
