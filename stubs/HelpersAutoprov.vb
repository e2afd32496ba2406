' Stands in for the maker's library HelpersAutoprov: only the members that this project calls.
Imports System.Web

Namespace HelpersAutoprov

  Public Class Application
    Public Shared Function GetApplicationGlobalVariable(name As String) As Object
      Return HttpContext.Current.Application(name)
    End Function
  End Class

  Public Class Common
    ''' <summary>
    ''' a super admin on a license that belongs to no customer
    ''' </summary>
    Public Shared Function IsGlobalAldeVanSuperAdmin(customerGUID As String, agentType As String) As Boolean
      Return customerGUID = "" AndAlso agentType = "SuperAdmin"
    End Function
  End Class

  Public Class AutoprovConsts
    Public Enum dbTables
      NinjaKeysLicenseHistory
    End Enum
  End Class

  Public Class DB
    Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
      Return {"ninja_keys_request_license_history"}(table)
    End Function
  End Class

End Namespace
