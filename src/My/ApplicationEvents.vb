Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The first command-line argument, when given, names the language whose translation is
        ''' loaded. Without one, translation stays off.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            If e.CommandLine.Count > 0 Then
                Localization.CurrentLanguage = e.CommandLine(0)
                Localization.LoadTranslations(Localization.CurrentLanguage)
            End If
        End Sub
    End Class
End Namespace
