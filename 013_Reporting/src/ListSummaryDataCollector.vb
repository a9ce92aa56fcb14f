' Writes one summary row per list into ReportListSummary, tagged with the job ID. The row holds
' the list's URL, template, title, counts of columns, users, folders and items, its size, its
' author and its dates. The constructor loads the table so the DataTable has its columns and the
' adapter has an insert command. CollectReportData finds the list's root folder and asks
' CommonFunctions for the folder count and size. It then fills the row, inserts it and clears the
' table. GetColCount and GetUserCount catch their own errors and return a count, so a failure in
' either still lets the row be written.
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListSummaryDataCollector
    Implements ICollectReport
    Private webUrl As String
    Private sharedObj As New CommonFunctions
    Dim dt As New DataTable
    Dim dad As New SqlDataAdapter
    Private _manager As IReportManager
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        Me._manager.Category = "List"
        ' The URL is taken from the manager when the collector is built, not from the web passed
        ' to each call.
        webUrl = Me._manager.Url
        Dim conn As New SqlConnection(_manager.ConnectionString)
        dt = New DataTable()
        dad = New SqlDataAdapter("Select * from ReportListSummary", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(dad)
        dad.InsertCommand = cb.GetInsertCommand
        dad.Fill(dt)
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            
            Dim siteUrl As String = webUrl
            Dim listTitle As String = list.Title()
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            Dim oFolder As SPFolder
            If (sharedObj.IsLibrary(list)) Then
                ' Libraries are addressed by internal name directly under the web, and other lists
                ' under "lists/". The folder found here feeds both GetFolderCount and GetListSize.
                oFolder = web.GetFolder(sharedObj.GetListInternalName(list))
            Else
                oFolder = web.GetFolder("lists/" + sharedObj.GetListInternalName(list))
            End If

            Dim folderCount As Long = 0
            ' These helpers write their results into the variables passed in, which start at zero.
            sharedObj.GetFolderCount(oFolder, folderCount)
            Dim folderSize As Long = 0
            Dim listSize As Double = 0.0
            sharedObj.GetListSize(oFolder, folderSize, listSize)
            Dim dr As DataRow
            dr = dt.NewRow()
            dr("List_URL") = web.Url + "/" + list.RootFolder.Url
            dr("base_Template") = list.BaseTemplate.ToString()
            dr("list_Name") = listTitle
            dr("number_Of_Columns") = GetColCount(list)
            dr("number_Of_Users") = GetUserCount(web, list)
            If (sharedObj.IsLibrary(list)) Then
                ' One is taken off the folder count, so 5 gives 4, and a count of 1 or 0 gives 0.
                ' Only libraries report folders and size; other lists get 0 for both, even though
                ' the counts were gathered above.
                dr("number_of_Folders") = IIf(folderCount > 1, folderCount - 1, 0)
                ' Divides by 1024 and rounds to two decimals, so 2560 gives 2.5.
                dr("list_Size") = CDbl(Format(listSize / 1024, "#.00"))
            Else
                dr("number_of_Folders") = 0
                dr("list_Size") = 0.0
            End If
            dr("number_Of_Items") = list.Items.Count()
            dr("author") = list.Author.Name()
            ' Dates are converted from UTC to the time zone set in the parent web's regional
            ' settings.
            dr("created_Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.Created)
            dr("last_Modified_Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.LastItemModifiedDate)
            dr("last_Item_Deleted_Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.LastItemDeletedDate)
            dr("JobID") = _manager.JobID
            dt.Rows.Add(dr)
            ' Update inserts only the new row. Clearing afterwards stops a later call on this
            ' instance from sending it again.
            dad.Update(dt)
            dt.Rows.Clear()
            If Not (dr Is Nothing) Then
                dr = Nothing
            End If
        Catch ex As Exception
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListSummaryDataCollector", "CollectReportData()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    Private Function GetColCount(ByVal oList As SPList) As Integer
        Try
            Dim column As Integer = 0
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return column
            End If
            column = oList.Fields.Count()
            ' A list with no fields returns 0 at once. Otherwise the loop recounts only the fields
            ' that IsProperField accepts, so the result can be lower than Fields.Count.
            If column <> 0 Then
                column = 0
                For Each field As SPField In oList.Fields
                    If sharedObj.IsProperField(field) Then
                        column += 1
                    End If
                Next
            End If
            Return column
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListSummaryDataCollector", "GetColCount()", oList.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ' On error the method logs and returns 0, so CollectReportData still writes its row.
            Return 0
        End Try
    End Function

    Private Function GetUserCount(ByVal web As SPWeb, ByVal list As SPList) As Long
        Dim userCount As Long = 0
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return userCount
            End If


            ' Compares each user of the web with each role assignment on the list by ID. A user is
            ' counted once for every assignment whose member has the same ID, and the work grows
            ' with users times assignments.
            For Each user As SPUser In web.Users
                For Each role As SPRoleAssignment In list.RoleAssignments

                    If user.ID = role.Member.ID Then
                        userCount += 1
                    End If
                Next

            Next

        Catch ex As Exception
            ' On error the count gathered so far is kept and returned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListSummaryDataCollector", "GetUserCount()", web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
        Return userCount
    End Function


End Class
