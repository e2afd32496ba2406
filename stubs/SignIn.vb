' Stands in for the sign-in, which is not rebuilt: signin.axd?guid=…&rights=131,132 puts that agent,
' with those rights, into Session("SessionVariables") and goes to the license calculation page.
Imports System.Web

Public Class SignIn
  Implements IHttpHandler, SessionState.IRequiresSessionState

  Public ReadOnly Property IsReusable As Boolean = False Implements IHttpHandler.IsReusable

  Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
    Dim vars As New SharedLibraries.SessionVars
    vars.agent.GUID = context.Request("guid")
    For Each r In (context.Request("rights") & "").Split(","c)
      If r <> "" Then vars.agent.Rights.Add(CInt(r))
    Next
    context.Session("SessionVariables") = vars
    context.Response.Redirect("~/editor/licensing/licenseCalculationBIS.aspx")
  End Sub
End Class
