' Stands in for the maker's library AutoprovLibs: only the members that this project calls.
Namespace AutoprovLibs

  Public Class ServerLicense
    Public Class Lic
      Public customerGUID As String = ""
      Public Licensing As New Feature
    End Class

    Public Class Feature
      Public Enabled As Boolean
    End Class
  End Class

  Namespace v2
    Public Class Structures
      Public Class ExternSchemesDefinition
        Public Customers As New List(Of Customer)
      End Class

      Public Class Customer
        Public CustomerGUID As String
        Public ExternSchemes As New List(Of ExternScheme)
      End Class

      Public Class ExternScheme
        Public SchemeGUID As String
        Public Description As String
      End Class
    End Class

    Public Class Queries
      Public Class Licensing
        ''' <summary>
        ''' the customers (GUID, Company) that have license requests
        ''' </summary>
        Public Shared Function GetRequestCustomers() As DataTable
          Return HelpersObnorelPublic.SQL2.GetDataTable("SELECT GUID, Company FROM customers WHERE GUID IN (SELECT CustomerGUID FROM ninja_keys_request_license_history) ORDER BY Company")
        End Function
      End Class
    End Class
  End Namespace

End Namespace
