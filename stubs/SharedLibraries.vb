' Stands in for the maker's library SharedLibraries: only the members that this project calls.
Namespace SharedLibraries

  Public Class SessionVars
    Public agent As New AgentInfo

    Public Class AgentInfo
      Public GUID As String = ""
      Public AgentType As String = ""
      Public Rights As New List(Of Integer)
    End Class
  End Class

  Public Class Enums
    Public Enum ServiceRequestType
      [New] = 1
      Renewal = 2
      Upgrade = 3
    End Enum
  End Class

  Public Class Consts
    Public Class URLs
      Public Class Images
        Public Class Icons
          Public Class x48
            Public Const pdf As String = "~/images/icons/x48/pdf.png"
          End Class
        End Class
      End Class
    End Class
  End Class

End Namespace
