Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Every Dac call uses the provider named in the settings, so it is set before the main form
        ''' loads.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            AEDataAccessLayer.Dac.ProviderName = My.Settings.ProviderName
        End Sub

    End Class

End Namespace
