Imports iAService
'********************************************************************
'   STAND-IN for the configuration server's store (see Program.vb): the
'   User, License, Device and PushServer tables from the data file, the
'   browser lists kept in memory by ChannelID.
'********************************************************************
Public Class ConfigStore
    Inherits MarshalByRefObject
    Implements IConfig

    Private mdsData As New DataSet
    Private mdicLists As New Dictionary(Of String, BrowserList)

    Public Sub New(ByVal strDataFile As String)
        mdsData.ReadXml(strDataFile)
        With mdsData.Tables
            .Item("User").PrimaryKey = New DataColumn() {.Item("User").Columns("SMTP")}
            .Item("License").PrimaryKey = New DataColumn() {.Item("License").Columns("LicenseID")}
            .Item("DistributionList").PrimaryKey = New DataColumn() {.Item("DistributionList").Columns("SMTP")}
        End With
    End Sub

    ' Published for the life of the process
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function GetSingleObject(Of T)(ByVal strID As String, ByVal strTypeName As String) As T Implements IConfig.GetSingleObject
        SyncLock mdicLists
            ' Only browser lists are looked up here, so an ID of any other type gives Nothing,
            ' even when its row is in the data file tables.
            If strTypeName = IConfig.iAType.BrowserList.ToString AndAlso mdicLists.ContainsKey(strID) Then Return CType(CObj(mdicLists(strID)), T)
        End SyncLock
        Return Nothing
    End Function

    Public Function GetTable(ByVal strTypeName As String) As DataTable Implements IConfig.GetTable
        If strTypeName <> IConfig.iAType.BrowserList.ToString Then Return mdsData.Tables(strTypeName)
        Dim tblLists As New DataTable(strTypeName)
        For Each strColumn As String In {"ChannelID", "ContentUrl", "Name", "Title", "Type"}
            tblLists.Columns.Add(strColumn)
        Next
        SyncLock mdicLists
            For Each objList As BrowserList In mdicLists.Values
                tblLists.Rows.Add(objList.ChannelID, objList.ContentURL, objList.Name, objList.Title, objList.PushType)
            Next
        End SyncLock
        Return tblLists
    End Function

    Public Function ExpandAddressList(ByVal strName As String, ByVal arrAddresses() As String) As DataTable Implements IConfig.ExpandAddressList
        Dim tblList As New DataTable(strName)
        tblList.Columns.Add("SMTP")
        tblList.Columns.Add("DisplayName")
        tblList.Columns.Add("DL", GetType(Boolean))
        For Each strAddress As String In arrAddresses
            Dim strSMTP As String = Trim(strAddress)
            If Len(strSMTP) = 0 Then Continue For
            Dim drDL As DataRow = mdsData.Tables("DistributionList").Rows.Find(strSMTP)
            Dim drKnown As DataRow = If(drDL, mdsData.Tables("User").Rows.Find(strSMTP))
            tblList.Rows.Add(strSMTP, If(drKnown Is Nothing, strSMTP, drKnown.Item("DisplayName")), Not drDL Is Nothing)
        Next
        Return tblList
    End Function

    Public Function AddObject(Of T)(ByVal objNew As T) As T Implements IConfig.AddObject
        Return StoreList(objNew)
    End Function

    Public Function UpdateObject(Of T)(ByVal objUpdate As T) As T Implements IConfig.UpdateObject
        Return StoreList(objUpdate)
    End Function

    ' Store or replace a browser list by its ChannelID
    Private Function StoreList(Of T)(ByVal objList As T) As T
        ' Every stored object must be a BrowserList; anything else fails this cast with
        ' InvalidCastException.
        Dim objBrowserList As BrowserList = CType(CObj(objList), BrowserList)
        SyncLock mdicLists
            mdicLists(objBrowserList.ChannelID) = objBrowserList
        End SyncLock
        Return objList
    End Function
End Class
