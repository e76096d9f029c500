Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The application framework calls this at startup to choose the form shown first.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.quadeNo.frmMain
        End Sub
    End Class
End Namespace
