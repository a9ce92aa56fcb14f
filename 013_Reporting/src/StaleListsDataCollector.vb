' Builds a stale-lists report for one web. Each list is checked against the job's list-hits usage
' table. A list with no usage rows is inserted into ReportStaleLists, with its size and author,
' only when both its LastItemModifiedDate and its last web change lie outside the reporting
' window. The constructor loads ReportStaleLists and derives an insert command, CollectReportData
' feeds every list of the web to FindStaleLists, and GetListSize finds the list's folder and
' totals it through CommonFunctions.
Imports System.Data.OleDb
Imports Pelvera.DockitSPMgrService.Reporting
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Public Class StaleListsDataCollector
    Implements ICollectReport
    Private _Manager As IReportManager
    Dim dt As New DataTable
    Dim da As New SqlDataAdapter
    Dim myConnection As SqlConnection

    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions

    Public Sub New(manager As IReportManager, list As List(Of String))
        _Manager = manager
        _Manager.Category = "Site"
        myConnection = New SqlConnection(_Manager.ConnectionString)
        Me.dt = New DataTable
        ' Fill supplies the column order that FindStaleLists relies on when it writes columns 1 to
        ' 5 by index. It also loads existing rows as Unchanged, so Update does not insert them
        ' again.
        da = New SqlDataAdapter("Select * from ReportStaleLists", _Manager.ConnectionString)

        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
        da.InsertCommand = cb.GetInsertCommand()
        da.Fill(dt)
        ListOfUrlToCalculateData = list
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub
            ' Each list runs in its own Try, so a failure is logged with that list's root URL and
            ' the loop moves on. Cancellation is checked before every list.
            For Each l As SPList In web.Lists
                Try
                    If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub
                    FindStaleLists(web, l)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleListsDataCollector", "CollectReportData()", New String() {l.RootFolder.ServerRelativeUrl, ex.Message})
                    _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
                End Try
            Next
        Catch ex1 As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleListsDataCollector", "CollectReportData()", New String() {web.Url, ex1.Message})
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex1.Message})
        End Try

    End Sub

    Private Sub FindStaleLists(web As SPWeb, list As SPList)
        Try
            ' Used only for GetWebChanges, which is the second staleness test.
            Dim staleLib As New StaleSitesDataCollector(_Manager, ListOfUrlToCalculateData)
            Using connection As New SqlClient.SqlConnection(_Manager.ConnectionString)
                connection.Open()
                Dim countList As Integer = 0
                Dim newWebUrl As String = web.ServerRelativeUrl
                Dim newItemUrl As String = list.RootFolder.ServerRelativeUrl
                ' Prefix match on the list's root folder, so usage rows for anything under it are
                ' counted; for example, /Lists/Tasks% also covers /Lists/Tasks/Item1.
                Using countCommand As New SqlCommand("Select count([URL]) from ReportUsageStaleListHitsTable" & _Manager.JobID & " where URL like @url", connection)
                    countCommand.Parameters.AddWithValue("@url", newItemUrl & "%")
                    countList = countCommand.ExecuteScalar
                End Using
                ' Checked after the count, so a cancelled job leaves any matching usage rows in
                ' place.
                If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub
                If countList > 0 Then
                    Using deleteCommand As New SqlCommand("Delete from ReportUsageStaleListHitsTable" & _Manager.JobID & " where URL like @url", connection)
                        deleteCommand.Parameters.AddWithValue("@url", newItemUrl & "%")
                        deleteCommand.ExecuteNonQuery()
                    End Using
                Else
                    Dim changeEventType As ReportScopeExecutor.ChangeEventType = ReportScopeExecutor.ChangeEventType.Modified

                    Dim startDate As DateTime
                    Dim endDate As DateTime
                    objCommonFunctions.FindStartAndEndDate(_Manager, startDate, endDate)

                    ' The LastItemModifiedDate test runs first. GetWebChanges is consulted only
                    ' when that date already lies outside the window.
                    If Not (list.LastItemModifiedDate >= startDate And list.LastItemModifiedDate <= endDate) Then
                        'Lastly calls to webchanges need to be checked
                        Dim lastmodified As Date = staleLib.GetWebChanges(web, changeEventType, list)
                        If Not (lastmodified >= startDate And lastmodified <= endDate) Then
                            Dim itmSize As Long = GetListSize(web, list)
                            Dim items As DataRow = Me.dt.NewRow
                            Dim userid As String = list.Author.Name.TrimStart("\")
                            items("JobID") = _Manager.JobID
                            items(1) = web.Url + "/" + list.RootFolder.Url
                            items(2) = list.Title
                            ' Divides by 1024 and keeps two decimals; for example, 3072 gives
                            ' 3.00, stored as 3.
                            items(3) = CDbl(Format(itmSize / 1024, "#.00"))
                            items(4) = list.Author.Name
                            items(5) = list.LastItemModifiedDate
                            dt.Rows.Add(items)
                            ' Inserts only this row. The clear below keeps the next Update from
                            ' sending it again.
                            da.Update(dt)

                            dt.Rows.Clear()
                        End If
                    End If
                End If
                connection.Close()
            End Using
        Catch ex As Exception
            ' Removes a row whose insert failed, so a later Update does not try it again.
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleListsDataCollector", "WriteUnmodifiedListDetailsIntoDB()", New String() {"Retrieving List Details based on Content Modified Failed", ex.Message, web.Url})
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Function GetListSize(web As SPWeb, list As SPList) As Long
        Dim itemCount As Long = 0
        Dim countFolder As Long
        Dim ItemSize As Double = 0
        Dim fol As SPFolder
        If objCommonFunctions.IsLibrary(list) Then
            ' Libraries are addressed by internal name at the web root, and other lists under
            ' lists/.
            fol = web.GetFolder(objCommonFunctions.GetListInternalName(list))
        Else
            fol = web.GetFolder("lists/" & objCommonFunctions.GetListInternalName(list))
        End If
        objCommonFunctions.GetFolderCount(fol, countFolder)
        objCommonFunctions.GetListSize(fol, itemCount, ItemSize)

        ' Math.Round rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        Return Math.Round(ItemSize)
    End Function
End Class
