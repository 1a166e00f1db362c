Namespace My

    ' The start: frmMulti is the main window.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JPEGtoPDF.frmMulti
        End Sub

    End Class

End Namespace
