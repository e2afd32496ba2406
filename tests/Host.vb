Imports System.IO
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Runs requests through the site's real pipeline, in its own application domain, keeping the
''' session cookie from one request to the next.
''' </summary>
Public Class Host
  Inherits MarshalByRefObject

  ''' <summary>
  ''' The "name=value" part of the last Set-Cookie the site sent, or Nothing after SignOut; each
  ''' request sends it back as its Cookie header, so the session, and with it the signed-in agent,
  ''' carries over from one request to the next.
  ''' </summary>
  Private Cookie As String
  ''' <summary>
  ''' The license object that Application_Start put into application state, read once so that an
  ''' unlicensed run can restore it after a licensed run has replaced it.
  ''' </summary>
  Private Shipped As Object

  Public Shared Function Start() As Host
    Dim webRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"))
    ' Tests.dll is copied into the site's bin folder so the new application domain can load the
    ' Host type it is asked to create.
    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tests.dll"), Path.Combine(webRoot, "bin", "Tests.dll"), True)
    Return ApplicationHost.CreateApplicationHost(GetType(Host), "/", webRoot)
  End Function

  Public Sub SignOut()
    Cookie = Nothing
  End Sub

  ''' <summary>
  ''' status, Location and body of the request, under the license that Global.asax puts into
  ''' application state or, licensed, under one whose Licensing is enabled
  ''' </summary>
  Public Function Run(page As String, query As String, licensed As Boolean) As Object()
    ' A throwaway context whose Application property reaches the application state of the site's
    ' domain.
    Dim app As HttpApplicationState = New HttpContext(New SimpleWorkerRequest("", "", TextWriter.Null)).Application
    ' The first request starts the application, so Global.asax has stored its license before it is
    ' read; that request's response is ignored.
    If Shipped Is Nothing Then
      Send("editor/builder/error.aspx", "")
      Shipped = app("AppVarName_License")
    End If
    Dim lic As New AutoprovLibs.ServerLicense.Lic
    lic.Licensing.Enabled = True
    ' Set on every run, so each request sees only its own call's choice; the shipped license keeps
    ' Licensing.Enabled at its default False.
    app("AppVarName_License") = If(licensed, lic, Shipped)
    Return Send(page, query)
  End Function

  Private Function Send(page As String, query As String) As Object()
    Dim r As New Request(page, query, Me)
    HttpRuntime.ProcessRequest(r)
    ' Location stays Nothing when the response sends no redirect.
    Return {r.Status, r.Location, r.Body.ToArray()}
  End Function

  Public Sub Sql(sql As String, ParamArray values() As Object)
    HelpersObnorelPublic.SQL2.GetDataTable(sql, values)
  End Sub

  Private Class Request
    Inherits SimpleWorkerRequest

    ''' <summary>
    ''' Status stays 200 unless the runtime calls SendStatus.
    ''' </summary>
    Public Status As Integer = 200, Location As String, Body As New MemoryStream
    Private ReadOnly Site As Host, Page As String

    Public Sub New(page As String, query As String, site As Host)
      MyBase.New(page, query, TextWriter.Null)
      Me.Site = site
      Me.Page = "/" & page
    End Sub

    ' Mono's SimpleWorkerRequest takes what follows the page's first "/" as path info.
    Public Overrides Function GetUriPath() As String
      Return Page
    End Function

    Public Overrides Function GetFilePath() As String
      Return Page
    End Function

    Public Overrides Function GetPathInfo() As String
      Return ""
    End Function

    Public Overrides Function GetFilePathTranslated() As String
      Return GetAppPathTranslated() & Page
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
      ' Only the Cookie header comes from the shared Host; every other header uses the base
      ' request.
      Return If(index = HeaderCookie, Site.Cookie, MyBase.GetKnownRequestHeader(index))
    End Function

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
      ' Known headers go through the same name checks, so Set-Cookie and Location are caught
      ' however the runtime sends them.
      SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
      ' Attributes after the first ";", such as path, are dropped, since only the name and value
      ' are sent back.
      If name = "Set-Cookie" Then Site.Cookie = value.Split(";"c)(0)
      If name = "Location" Then Location = value
    End Sub

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
      Status = statusCode
    End Sub

    Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
      Body.Write(data, 0, length)
    End Sub
  End Class
End Class
