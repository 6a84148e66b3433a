Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.MRSA.frmIFP
        End Sub
    End Class
End Namespace
