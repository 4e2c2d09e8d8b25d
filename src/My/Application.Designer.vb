Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ConfigurePrinterSettings.PrinterSettings
        End Sub

    End Class

End Namespace
