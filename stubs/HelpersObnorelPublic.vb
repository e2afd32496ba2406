' Stands in for the maker's library HelpersObnorelPublic: only the members that this project calls.
Imports System.Web
Imports MySqlConnector
Imports SharedLibraries

Namespace HelpersObnorelPublic

  Public Class PageRights
    Public Shared Function HasRight(agent As SessionVars.AgentInfo, id As Integer) As Boolean
      Return agent.Rights.Contains(id)
    End Function

    ''' <summary>
    ''' ends the request with the message when the agent may not see the page
    ''' </summary>
    Public Shared Sub HasPageRights(agent As SessionVars.AgentInfo, show As Boolean, edit As Boolean, message As String, unused As Object)
      If show Then Exit Sub
      HttpContext.Current.Response.Write(message)
      HttpContext.Current.Response.End()
    End Sub
  End Class

  Public Class SQL2
    Public Enum OrderBY
      ASC
      DESC
    End Enum

    ''' <summary>
    ''' limit 0 for no limit
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE(table As String, fields As String, orderBy As String, direction As OrderBY, where As String, limit As Integer) As DataTable
      Dim sql As String = String.Format("SELECT {0} FROM {1} WHERE {2} ORDER BY {3} {4}", fields, table, where, orderBy, direction)
      If limit > 0 Then sql += " LIMIT " & limit
      Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' runs the SQL on the connection string "db"; values go in as parameters @p0, @p1, …
    ''' </summary>
    Public Shared Function GetDataTable(sql As String, ParamArray values() As Object) As DataTable
      Dim dt As New DataTable
      Using con As New MySqlConnection(Configuration.WebConfigurationManager.ConnectionStrings("db").ConnectionString), cmd As New MySqlCommand(sql, con)
        For i = 0 To values.Length - 1
          cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Call New MySqlDataAdapter(cmd).Fill(dt)
      End Using
      Return dt
    End Function
  End Class

  Public Class Data
    ''' <summary>
    ''' one T a row, each column into the property of the same name
    ''' </summary>
    Public Shared Function DataTableToList(Of T As New)(dt As DataTable) As List(Of T)
      Dim list As New List(Of T)
      For Each row As DataRow In dt.Rows
        Dim item As New T
        For Each col As DataColumn In dt.Columns
          Dim p = GetType(T).GetProperty(col.ColumnName)
          If p Is Nothing OrElse IsDBNull(row(col)) Then Continue For
          p.SetValue(item, If(p.PropertyType.IsEnum, [Enum].ToObject(p.PropertyType, row(col)), Convert.ChangeType(row(col), p.PropertyType)))
        Next
        list.Add(item)
      Next
      Return list
    End Function

    Public Shared Function XMLtoGeneric(Of T)(xml As String, rootElementName As String, defaultNamespace As String) As T
      Dim root As New Xml.Serialization.XmlRootAttribute(rootElementName) With {.Namespace = defaultNamespace}
      Return New Xml.Serialization.XmlSerializer(GetType(T), root).Deserialize(New IO.StringReader(xml))
    End Function
  End Class

  Public Class InOut
    ''' <summary>
    ''' the file's text; on failure "" with ex set
    ''' </summary>
    Public Shared Function ReadTextData(path As String, ByRef ex As Exception) As String
      Try
        Return IO.File.ReadAllText(path)
      Catch e As Exception
        ex = e
        Return ""
      End Try
    End Function
  End Class

  Public Class jQuery
    ''' <summary>
    ''' script of a GET $.ajax call whose success function(data) runs successScript, then onSuccess
    ''' </summary>
    Public Shared Function jQueryAjax(url As String, timeoutSeconds As Integer, dataObjectBody As String, successScript As String, onSuccess As String, onError As String) As String
      Return String.Format("$.ajax({{ type:'GET', url:'{0}', timeout:{1}, data:{{ {2} }}, success:function(data){{ {3}{4} }}, error:function(){{ {5} }} }});",
        url, timeoutSeconds * 1000, dataObjectBody, successScript, onSuccess, onError)
    End Function
  End Class

End Namespace
