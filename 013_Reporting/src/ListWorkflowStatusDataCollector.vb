' Records, for one list, each workflow instance whose status matches one of eight SPWorkflowStatus
' values, writing rows into the ReportListWorkflowStatus table under the manager's job ID.
' CollectReportData first gathers the list's workflow status columns and stops if there are none;
' it then runs one pass per status, and each pass queries the list's items, checks every workflow
' on each item with the Boolean GetWorkFlowStatus and writes one row per task, or a single row
' when the workflow has no tasks. Rows go through an insert command built by SqlCommandBuilder,
' one Update per row. Cancel requests are checked at every loop level.
Imports Pelvera.DockitSPMgrService.Reporting
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListWorkflowStatusDataCollector
    Implements ICollectReport

#Region "Global Variables"
    Dim _manager As IReportManager
    Dim _listWorkflowStatusDT As New DataTable()
    Dim _listWorkflowStatusDA As New SqlDataAdapter()

#End Region

    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        Dim _con As New SqlConnection(_manager.ConnectionString)

        _listWorkflowStatusDT = New DataTable
        _listWorkflowStatusDA = New SqlDataAdapter("Select * from ReportListWorkflowStatus", _manager.ConnectionString)

        Dim listWorkflowStatusCB As New SqlCommandBuilder(_listWorkflowStatusDA)
        _listWorkflowStatusDA.InsertCommand = listWorkflowStatusCB.GetInsertCommand
        ' Fill supplies the table's columns; loaded rows stay Unchanged and are never re-inserted,
        ' and the first Rows.Clear discards them. Only an insert command is set, which matches how
        ' each Update sends only newly added rows.
        _listWorkflowStatusDA.Fill(_listWorkflowStatusDT)

    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        ' Assigned in every branch of the Select below, since index only runs from 0 to 7.
        Dim WfStatus As SPWorkflowStatus
        Try
            ' A cancel request here leaves the job with no rows for this list.
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub

            Dim sPStatusColumnCollection As New Hashtable

            ' Fills the Hashtable with internal name to title for each WorkflowStatus field; on a
            ' cancel request or an error it may be left partly filled.
            GetWorkflowStatusColumns(list, sPStatusColumnCollection)

            ' Lists with no workflow status column are skipped before any query runs.
            If sPStatusColumnCollection.Count = 0 Then Exit Sub

            ' Passes run in this order: Completed, InProgress, NotStarted, FailedOnStartRetrying,
            ' ErrorOccurredRetrying, StoppedByUser, ErrorOccurred, FailedOnStart. Each pass
            ' queries the list again, and errors inside one pass are caught in
            ' WriteListWorkflowStatusInfoIntoDB, so the next pass still runs.
            For index As Integer = 0 To 7
                Select Case index
                    Case 0
                        WfStatus = SPWorkflowStatus.Completed
                    Case 1
                        WfStatus = SPWorkflowStatus.InProgress
                    Case 2
                        WfStatus = SPWorkflowStatus.NotStarted
                    Case 3
                        WfStatus = SPWorkflowStatus.FailedOnStartRetrying
                    Case 4
                        WfStatus = SPWorkflowStatus.ErrorOccurredRetrying
                    Case 5
                        WfStatus = SPWorkflowStatus.StoppedByUser
                    Case 6
                        WfStatus = SPWorkflowStatus.ErrorOccurred
                    Case 7
                        WfStatus = SPWorkflowStatus.FailedOnStart
                End Select
                ' This label is what lands in workflow_Status, for example StoppedByUser becomes
                ' "Canceled" and FailedOnStart becomes "Failed".
                Dim strWfStatus As String = GetWorkFlowStatus(WfStatus)

                WriteListWorkflowStatusInfoIntoDB(web, list, WfStatus, sPStatusColumnCollection, strWfStatus)
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "CollectReportData()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hashtable.Add throws on a repeated internal name; the catch then logs it and keeps the
    ''' columns added before it.
    ''' </summary>
    Private Sub GetWorkflowStatusColumns(ByVal list As SPList, ByRef sPStatusColumnCollection As Hashtable)
        Try
            For Each field As SPField In list.Fields
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                If field IsNot Nothing Then
                    If field.Type = SPFieldType.WorkflowStatus Then
                        sPStatusColumnCollection.Add(field.InternalName, field.Title)
                    End If
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "GetWorkflowStatusColumns()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a status to its display label. A value outside the eight cases, a cancel request or an
    ''' error returns the empty string, which is then stored as the status text.
    ''' </summary>
    Private Function GetWorkFlowStatus(ByVal status As SPWorkflowStatus) As String
        Dim strStatus As String = ""

        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return strStatus
            Select Case status
                Case SPWorkflowStatus.Completed
                    strStatus = "Completed"
                Case SPWorkflowStatus.InProgress
                    strStatus = "In Progress"
                Case SPWorkflowStatus.NotStarted
                    strStatus = "Not Started"
                Case SPWorkflowStatus.FailedOnStart
                    strStatus = "Failed"
                Case SPWorkflowStatus.FailedOnStartRetrying
                    strStatus = "Failed on Start (retrying)"
                Case SPWorkflowStatus.ErrorOccurredRetrying
                    strStatus = "Error Occurred (retrying)"
                Case SPWorkflowStatus.ErrorOccurred
                    strStatus = "Error Occurred"
                Case SPWorkflowStatus.StoppedByUser
                    strStatus = "Canceled"
            End Select

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "GetWorkFlowStatus()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
        Return strStatus
    End Function

    ''' <summary>
    ''' One status pass: selects the list's items with a CAML query for WfStatus, then writes rows
    ''' for each workflow on those items that GetWorkFlowStatus accepts. Exceptions are logged here
    ''' and end only this pass.
    ''' </summary>
    Private Sub WriteListWorkflowStatusInfoIntoDB(ByVal web As SPWeb, ByVal list As SPList, ByRef WfStatus As SPWorkflowStatus, ByVal sPStatusColumnCollection As Hashtable, Optional ByVal strWfStatus As String = "")
        Try
            Dim listItems As SPListItemCollection
            Dim splQuery As New SPQuery()
            Dim isLibrary As Boolean = False
            Dim baseTemplate As String = ""
            Dim strQuery As String = ""

            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub

            Dim webUrl As String = web.Url
            Dim webTitle As String = web.Title
            Dim listTemplateName As SPListTemplateType = list.BaseTemplate
            baseTemplate = listTemplateName.ToString()
            Dim listTitle As String = list.Title
            Dim listUrl As String
            If web.IsRootWeb Then
                listUrl = web.Url
            Else
                listUrl = web.Site.RootWeb.Url
            End If

            Dim objCommon As New CommonFunctions()
            ' The library check is made once per pass and decides how item names are taken for
            ' task rows.
            isLibrary = objCommon.IsLibrary(list)
            Dim subFolders As SPFolderCollection = list.RootFolder.SubFolders
            strQuery = Pelvera.DockitSPMgrService.Reporting.CommonFunctions.MakeCAMLQuery(sPStatusColumnCollection, WfStatus)
            splQuery.Query = strQuery
            ' RecursiveAll returns items inside subfolders as well as the folder items themselves,
            ' which is why the rows below handle both File and Folder objects.
            splQuery.ViewAttributes = "Scope=""RecursiveAll"""
            listItems = list.GetItems(splQuery)
            Dim itemCount As Integer = listItems.Count
            For Each listItem As SPListItem In listItems
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                ' Items with no workflows are skipped before their collection is walked.
                If listItem.Workflows.Count > 0 Then
                    Dim workflowCollection As SPWorkflowCollection = listItem.Workflows
                    For Each workflow As SPWorkflow In workflowCollection
                        If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub

                        ' The query selects items, but one item may run several workflows in
                        ' different states, so each workflow is checked on its own against this
                        ' pass's status.
                        If GetWorkFlowStatus(WfStatus, listItem, workflow) Then

                            Dim wrkflowTaskCollection As SPWorkflowTaskCollection = workflow.Tasks

                            ' With tasks, each task gets its own row carrying the task columns;
                            ' without tasks, one row is written with those columns left unset.
                            If wrkflowTaskCollection.Count > 0 Then
                                For Each wrkflwTask As SPWorkflowTask In wrkflowTaskCollection
                                    If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                                    Dim dr As DataRow = _listWorkflowStatusDT.NewRow
                                    dr("base_Template") = baseTemplate
                                    ' Library rows use the item's Name; other lists use Title for
                                    ' files and Name for folders, and any other object type leaves
                                    ' item_Name unset.
                                    If isLibrary Then
                                        dr("item_Url") = webUrl & "/" & listItem.Url
                                        dr("item_Name") = listItem.Name
                                    Else
                                        dr("item_Url") = webUrl & "/" & listItem.Url
                                        If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                            dr("item_Name") = listItem.Title
                                        ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                            dr("item_Name") = listItem.Name
                                        End If
                                    End If

                                    dr("workflow_Status") = strWfStatus
                                    dr("workflow_Name") = workflow.ParentAssociation.Name
                                    ' Keeps the text after the first "#": "7;#Reviewer" gives
                                    ' InStr 3 and Mid from 4, so "Reviewer". With no "#" InStr is
                                    ' 0 and Mid from 1 keeps the whole string.
                                    dr("initiator") = Mid(workflow.AuthorUser.ToString, InStr(workflow.AuthorUser.ToString, "#") + 1)
                                    ' Created and Modified are treated as UTC and converted to the
                                    ' web's regional time zone.
                                    dr("started_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                    dr("last_Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                                    dr("JobID") = _manager.JobID

                                    ' Each task field is copied only when present; a missing field
                                    ' leaves that column unset in the new row. The assignee text
                                    ' is cut after the first "#" in the same way as the initiator.
                                    If wrkflwTask("ows_AssignedTo") IsNot Nothing Then
                                        dr("task_Assigned_To") = Mid(wrkflwTask("ows_AssignedTo").ToString, InStr(wrkflwTask("ows_AssignedTo").ToString, "#") + 1)
                                    End If
                                    If wrkflwTask("ows_Title") IsNot Nothing Then
                                        dr("task_Title") = wrkflwTask("ows_Title").ToString()
                                    End If
                                    If wrkflwTask("ows_DueDate") IsNot Nothing Then
                                        ' The due date is parsed from its string with CDate, which
                                        ' follows the current culture, then converted from UTC to
                                        ' the web's time zone.
                                        dr("due_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(CDate(wrkflwTask("ows_DueDate").ToString()))
                                    End If
                                    If wrkflwTask("ows_Status") IsNot Nothing Then
                                        dr("task_Status") = wrkflwTask("ows_Status").ToString()
                                    End If
                                    If wrkflwTask("ows_WorkflowOutcome") IsNot Nothing Then
                                        dr("out_come") = wrkflwTask("ows_WorkflowOutcome").ToString()
                                    End If

                                    _listWorkflowStatusDT.Rows.Add(dr)
                                    If dr IsNot Nothing Then dr = Nothing

                                    Try
                                        ' One insert per row; Finally clears the table even when
                                        ' the insert fails, so the row is not resent with the next
                                        ' task.
                                        _listWorkflowStatusDA.Update(_listWorkflowStatusDT)
                                    Finally
                                        _listWorkflowStatusDT.Rows.Clear()
                                    End Try
                                Next
                                wrkflowTaskCollection = Nothing
                            Else
                                ' Row for a workflow without tasks: the same item and workflow
                                ' columns, no task columns.
                                Dim dr As DataRow = _listWorkflowStatusDT.NewRow
                                dr("base_Template") = baseTemplate
                                ' Library rows take the URL from the item's file, or from the
                                ' item URL when there is no file. Other lists take it from the
                                ' item URL.
                                If objCommon.IsLibrary(list) = True Then
                                    If listItem.File IsNot Nothing Then
                                        dr("item_URL") = web.Url & "/" & listItem.File.Url
                                    Else
                                        dr("item_URL") = web.Url & "/" & listItem.Url
                                    End If
                                    dr("item_Name") = listItem.Name
                                Else
                                    dr("item_URL") = web.Url & "/" & listItem.Url
                                    If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        dr("item_Name") = listItem.Title
                                    ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                        dr("item_Name") = listItem.Name
                                    End If

                                End If
                                dr("workflow_Status") = strWfStatus
                                dr("workflow_Name") = workflow.ParentAssociation.Name
                                dr("initiator") = Mid(workflow.AuthorUser.ToString, InStr(workflow.AuthorUser.ToString, "#") + 1)
                                dr("started_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                                dr("last_Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                                dr("JobID") = _manager.JobID
                                _listWorkflowStatusDT.Rows.Add(dr)
                                If dr IsNot Nothing Then dr = Nothing

                                Try
                                    _listWorkflowStatusDA.Update(_listWorkflowStatusDT)
                                Finally
                                    _listWorkflowStatusDT.Rows.Clear()
                                End Try
                            End If
                        End If
                    Next
                End If
            Next
            listItems = Nothing
        Catch ex As Exception
            ' Any failure ends this status pass only; CollectReportData goes on to the next
            ' status.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "WriteListWorkflowStatusInfoIntoDB()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when this workflow on this item belongs to the given status pass. The
    ''' Completed pass uses IsCompleted and skips cancelled or terminated workflows. The other
    ''' passes read the item's status column whose
    ''' title matches the association name, ignoring case. An exception makes the result False,
    ''' so only this workflow is skipped.
    ''' </summary>
    Public Function GetWorkFlowStatus(ByRef inputWorkflowStatus As SPWorkflowStatus, ByRef listItem As SPListItem, ByRef workflow As SPWorkflow) As Boolean
        Try
            Dim workflowStatus As SPWorkflowStatus
            Dim canWrite As Boolean = False
            ' A cancel request returns False, so nothing is written for this workflow.
            If _manager.IsCancelRequested(_manager.JobID) Then Return canWrite
            ' Statuses are compared by enum name here and below.
            If inputWorkflowStatus.ToString = SPWorkflowStatus.Completed.ToString Then
                ' InternalState is a set of flags: masking Cancelled, Faulting and Terminated must
                ' leave None, so a completed workflow that also carries any of those flags,
                ' including Faulting, is left out.
                If workflow.IsCompleted AndAlso (workflow.InternalState And (SPWorkflowState.Cancelled Or SPWorkflowState.Faulting Or SPWorkflowState.Terminated)) = SPWorkflowState.None Then
                    canWrite = True
                Else
                    canWrite = False
                End If
            Else
                For Each field As SPField In listItem.Fields
                    If _manager.IsCancelRequested(_manager.JobID) Then Return canWrite
                    ' Both conditions are evaluated with And rather than AndAlso; when no column
                    ' passes them the loop ends with canWrite still False.
                    If field.Type.ToString = SPFieldType.WorkflowStatus.ToString And field.Title.ToLower = workflow.ParentAssociation.Name.ToLower Then
                        ' The column value is converted to the enum through its numeric text; an
                        ' empty value or non-numeric text throws, and the catch then returns
                        ' False.
                        workflowStatus = CType(listItem(field.Id).ToString, SPWorkflowStatus)
                        If inputWorkflowStatus.ToString = workflowStatus.ToString Then
                            canWrite = True
                            Exit For
                        ElseIf inputWorkflowStatus = SPWorkflowStatus.FailedOnStartRetrying Then
                            If workflowStatus = SPWorkflowStatus.FailedOnStartRetrying Then
                                canWrite = True
                                Exit For
                            End If
                        ElseIf inputWorkflowStatus = SPWorkflowStatus.ErrorOccurredRetrying Then
                            If workflowStatus = SPWorkflowStatus.ErrorOccurredRetrying Then
                                canWrite = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            Return canWrite
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "GetWorkflowStatus()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
        Return False
    End Function


End Class
