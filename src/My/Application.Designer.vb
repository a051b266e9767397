Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.To_Mp4a_Converter.frmMain
        End Sub
    End Class
End Namespace
