''' <summary>
''' Declares what a connector provides: Import from a file name and Store with database connection
''' and identifier strings, each returning a Boolean with a ByRef message, plus AsString returning
''' text.
''' </summary>
Public Interface IConnector

    Function Import(ByVal pStrFileName As String, ByRef pStrMsg As String) As Boolean

    Function Store(ByVal pStrDBServer As String, ByVal pStrDBPort As String, _
                      ByVal pStrDBUser As String, ByVal pStrDBPass As String, _
                      ByVal pStrCompanyId As String, ByVal pStrId_Pers As String, _
                      ByVal pStrId_Devi As String, ByVal pStrProjectCode As String, _
                      ByVal pStrProjectDate As String, ByRef pStrMsg As String) As Boolean
    Function AsString() As String

End Interface
