Public Class GlobalApplication
  Inherits System.Web.HttpApplication

  Protected Sub Application_Start(sender As Object, e As EventArgs)
    ' No license key ships, so Licensing stays disabled.
    Application("AppVarName_License") = New AutoprovLibs.ServerLicense.Lic()
  End Sub
End Class
