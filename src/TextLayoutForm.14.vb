Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form

    Private Sub GOSUBWIDE()
    End Sub

    Private Sub GOSUBZUKEI()
    End Sub

End Class
