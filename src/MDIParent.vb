Public Class MDIParent

    Private Sub MDIParent_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RefreshCaption()
    End Sub

    ' The counts follow what the HTTP API writes while the window is open.
    Private Sub tmrRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRefresh.Tick
        RefreshCaption()
    End Sub

End Class
