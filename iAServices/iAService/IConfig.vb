'********************************************************************
'   DESCRIPTION:        Configuration server interface, reached over .NET Remoting
'                       by the web services (PushService.GetConfigObject)
'********************************************************************
Public Interface IConfig
    ' Names of the configuration tables, used as typeName
    Enum iAType
        BrowserList
        License
        Device
        User
        PushServer
    End Enum

    ' The stored object with that id, or Nothing
    Function GetSingleObject(Of T)(ByVal strID As String, ByVal strTypeName As String) As T
    ' The configuration table of that name
    Function GetTable(ByVal strTypeName As String) As DataTable
    ' A row per address with SMTP, DisplayName and DL (a distribution list that is not expanded)
    Function ExpandAddressList(ByVal strName As String, ByVal arrAddresses() As String) As DataTable
    ' Store the object and return the stored object
    Function AddObject(Of T)(ByVal objNew As T) As T
    ' Replace the stored object and return it
    Function UpdateObject(Of T)(ByVal objUpdate As T) As T
End Interface
