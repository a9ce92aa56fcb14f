Imports System
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.DockitSPMgrService.Logging


Public Class ListInventoryDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Private data As DataTable = New DataTable()
    'Declaring SQL Adapter
    Private adapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
    'Connection for SqlConnection
    Private objConn As SqlClient.SqlConnection
    Private objCommonFunctions As New CommonFunctions

#Region "Constructor"
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' Constructing this collector sets the shared manager's Category to "List".
        _reportManager.Category = "List"

        'initializing the connection string using ReportManager.connectionstring which was created while initializing the Manager with Web Application ID.
        objConn = New SqlClient.SqlConnection(_reportManager.ConnectionString)
        data = New DataTable()
        'Initializing SQL Adapter
        adapter = New SqlClient.SqlDataAdapter("Select * from ReportListInventory", _reportManager.ConnectionString)
        Dim ddl As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(adapter)
        ' The builder only derives commands from the select, so only inserts are set up here. Rows
        ' loaded by Fill stay Unchanged, so Update sends none of them back.
        adapter.InsertCommand = ddl.GetInsertCommand()
        'Filling data table with adapter
        adapter.Fill(data)
    End Sub
#End Region

#Region "Implements ICollectReportCommand"

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' A call without a list fails on list.SchemaXml inside GetListInventoryInfo, where it
            ' is logged and no rows are written.
            GetListInventoryInfo(web, list)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "CollectReportData()", New String(1) {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
        End Try

    End Sub
#End Region

#Region "Private Definition"


    ''' <summary>
    ''' Write the List Inventory details such as ListProperty and Security Access in DB
    ''' </summary>
    ''' <param name="CurrentWeb">Current web from all lists should be retrieved</param>
    ''' <param name="list">Any list from current web whose metadata & file details should be retrieved</param>
    ''' <remarks></remarks>
    Private Sub GetListInventoryInfo(ByVal CurrentWeb As SPWeb, ByVal list As SPList)

        Dim startTime As DateTime = Now
        ' Int16 means a combined column count above 32767 raises an overflow, which the outer
        ' catch logs, and no rows are written for the list.
        Dim count As Int16
        Dim files As String
        Dim templateName As String
        ' Starts as "" so the row-level error log has a value even before the default view URL is
        ' read.
        Dim listDefaultView As String = ""

        Try

            ' A cancelled job returns before any parsing or database work for this list.
            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Return

            'Get the count of columns (metadata) appear on the list creation page which are non-hidden
            count = 0
            ' Retrieve the list schema and parse it as xml
            Dim listXml As XElement = XElement.Parse(list.SchemaXml)


            ' Get the xml data that can be inserted in to the list's schema
            'Below code checks the nonhidden fields from visible & hidden fields
            Dim nonhiddenFields = (From fields In listXml.Elements("Fields").Elements() _
                   Where Not (CStr(fields.Attribute("SourceID").Value).Contains("http://schemas.microsoft.com/sharepoint"))
                   Select fields).ToList().Where(Function(fields) fields.Attribute("Hidden") Is Nothing Or (fields.Attribute("Hidden") IsNot Nothing AndAlso Not String.Equals(fields.Attribute("Hidden").Value, "TRUE"))) _
                       .Select(Function(fields) fields)


            'Below code checks the visible & hidden fields if they are read only
            Dim readOnashiddenFields = (From fields In listXml.Element("Fields").Elements() _
                Where (CStr(fields.Attribute("SourceID").Value).Contains("http://schemas.microsoft.com/sharepoint")) AndAlso (fields.Attribute("ReadOnly") Is Nothing Or (fields.Attribute("FieldRef") IsNot Nothing AndAlso Not String.Equals(fields.Attribute("FieldRef").Value, "ID")))
                Select fields).ToList()

            'Below code gets whether fields are hidden

            Dim hiddenFields = (From fields In readOnashiddenFields _
                 Where (fields.Attribute("FieldRef") Is Nothing Or (fields.Attribute("FieldRef") IsNot Nothing AndAlso Not String.Equals(fields.Attribute("FieldRef").Value, "ID")))
                 Select fields).ToList().Where(Function(fields) fields.Attribute("Group") Is Nothing Or (fields.Attribute("Group") IsNot Nothing AndAlso Not String.Equals(fields.Attribute("Group").Value, "_Hidden") AndAlso (fields.Attribute("Hidden") Is Nothing Or (fields.Attribute("Hidden") IsNot Nothing AndAlso String.Equals(fields.Attribute("Hidden").Value, "FALSE"))))) _
                  .Select(Function(fields) fields)

            'Below code gets non hidden fields

            Dim nonhiddenFieldLists = (From fields In hiddenFields.ToList() _
                Where (fields.Attribute("Hidden") Is Nothing Or (fields.Attribute("Hidden") IsNot Nothing AndAlso Not String.Equals(fields.Attribute("Hidden").Value, "TRUE")))
                Select fields)

            'Get the count of columns (metadata) 
            count += nonhiddenFields.Count
            ' The column count is the custom fields whose Hidden is not exactly "TRUE", plus the
            ' built-in fields that pass the ReadOnly, FieldRef, Group and Hidden filters. For
            ' example, 3 custom and 5 built-in fields give 8. The attribute comparisons are
            ' case-sensitive, so "true" does not count as hidden. Every Field element needs a
            ' SourceID attribute, or reading its Value throws and the outer catch ends this list.
            count += nonhiddenFieldLists.Count

            'Get the view's url
            listDefaultView = list.DefaultViewUrl

            'Get the list template name
            templateName = GetListTemplateName(CInt(list.BaseTemplate))

            'Get File Types
            files = GetListItemFileTypes(list.Items, listDefaultView)

            ' Get the object of each list's permission
            Dim dicsecurity As New Dictionary(Of String, List(Of String))()
            Dim lstSecurity As New List(Of String)
            Dim lstGroup As New List(Of String)
            Dim user As String = String.Empty
            Dim groupname As String = String.Empty
            ' For a list that inherits permissions these are still reported per assignment, and
            ' PermissionType records "Inherited".
            Dim roleAssignments As SPRoleAssignmentCollection = list.RoleAssignments

            ' The cancel check is repeated after the file-type scan, which walks every item twice,
            ' and before any row is sent.
            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Return
            ' Use for loop to add the current web's each list's permission to list_table 
            For Each roleAssignment As SPRoleAssignment In roleAssignments
                ' An error while enumerating one assignment's bindings is logged, and the loop
                ' moves on to the next assignment.
                Try
                    For Each roleDefinition As SPRoleDefinition In roleAssignment.RoleDefinitionBindings
                        'Insert all informations into report table
                        Try
                            ' Return leaves the whole method, not just this loop. Rows already
                            ' sent by Update stay in the table.
                            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Return
                            ' NewRow takes the schema loaded by Fill in the constructor.
                            Dim myNewRow As DataRow = Nothing
                            myNewRow = data.NewRow()
                            'Adding JobID to data row
                            myNewRow.Item("JobID") = _reportManager.JobID
                            'Adding ListTitle to data row
                            myNewRow.Item("ListTitle") = list.Title
                            'Adding ListURL to data row
                            myNewRow.Item("ListURL") = New Uri(CurrentWeb.Url).GetLeftPart(UriPartial.Authority) + list.DefaultViewUrl
                            'Adding CreatedDate to data row
                            myNewRow.Item("CreatedDate") = list.Created
                            'Adding ModifiedDate to data row
                            myNewRow.Item("ModifiedDate") = list.LastItemModifiedDate
                            'Adding Description to data row
                            myNewRow.Item("Description") = list.Description
                            'Adding ListTemplate to data row
                            myNewRow.Item("ListTemplate") = templateName
                            'Adding BaseType to data row
                            myNewRow.Item("BaseType") = list.BaseType
                            'Adding NumberofListItems to data row
                            myNewRow.Item("NumberofListItems") = list.ItemCount
                            'checking list have permission levels
                            If (list.HasUniqueRoleAssignments) Then
                                'Adding PermissionType to data row
                                myNewRow.Item("PermissionType") = "Unique"
                            Else
                                'Adding PermissionType to data row
                                myNewRow.Item("PermissionType") = "Inherited"
                            End If
                            'Adding PermissionLevels to data row
                            myNewRow.Item("PermissionLevels") = roleDefinition.Name
                            'Adding GroupsOrUsers to data row
                            myNewRow.Item("GroupsOrUsers") = roleAssignment.Member.LoginName
                            'Adding NumberofColumns to data row
                            myNewRow.Item("NumberofColumns") = count
                            'Adding DisplayName to data row
                            myNewRow.Item("DisplayName") = roleAssignment.Member.Name
                            'checking FileType is not  nothing
                            If (files IsNot Nothing) Then
                                'Adding FileType to data row
                                myNewRow.Item("FileType") = files
                            Else
                                'Adding empty value for FileType to data row
                                myNewRow.Item("FileType") = "  "
                            End If
                            ' One row is written per (assignment, permission level) pair. For
                            ' example, a group bound to Read and Contribute gives two rows with
                            ' the same list data.
                            data.Rows.Add(myNewRow)
                            'Updating the adpater
                            adapter.Update(data)
                            'Clears data table rows
                            data.Rows.Clear()
                        Catch ex As Exception
                            data.Rows.Clear()
                            'Logging Exception - Writing Exception Details into the ULS and Event Viewer, if a system fails to make connection to database
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "WriteListInventoryInfoIntoDB()- Adding to Database", New String(1) {(ex.Message).ToString(), listDefaultView})
                            ' Each failed row is logged to both the XRCGen log and the job's
                            ' report log, and the loop carries on with the next permission level.
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
                        End Try
                    Next roleDefinition
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "WriteListInventoryInfoIntoDB()", New String(0) {ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
                End Try
            Next roleAssignment
            'Clearing list values
            dicsecurity.Clear()
            lstSecurity.Clear()
        Catch ex As Exception
            'Logging Exception - Writing Exception Details into the ULS and Event Viewer, if a system fails to make connection to database
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "WriteListInventoryInfoIntoDB()", New String(0) {ex.Message})
            ' Any failure before the permission loop ends the whole list with no rows written.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
        End Try

    End Sub

    ''' <summary>
    ''' This method is to return The List/Library (Template) Name
    ''' </summary>
    ''' <param name="bt">List template Id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetListTemplateName(ByVal bt As Integer) As String

        ' Template IDs matched by no case below return this empty string.
        Dim listProperty As [String] = ""

        Try

            'Use Basetemplate id to retrieve Listtemplate's Name

            Select Case bt
                ' Enum members and literal IDs are matched in one Select Case. A value must appear
                ' only once, or the first matching case wins.
                Case SPListTemplateType.InvalidType
                    listProperty = "InvalidType"
                Case SPListTemplateType.NoListTemplate
                    listProperty = "NoListTemplate"
                Case SPListTemplateType.GenericList
                    listProperty = "GenericList"
                Case SPListTemplateType.DocumentLibrary
                    listProperty = "DocumentLibrary"
                Case SPListTemplateType.Survey
                    listProperty = "Survey"
                Case SPListTemplateType.Links
                    listProperty = "Links"
                Case SPListTemplateType.Announcements
                    listProperty = "Announcements"
                Case SPListTemplateType.Contacts
                    listProperty = "Contacts"
                Case SPListTemplateType.Events
                    listProperty = "Events"
                Case SPListTemplateType.Tasks
                    listProperty = "Tasks"
                Case SPListTemplateType.DiscussionBoard
                    listProperty = "DiscussionBoard"
                Case SPListTemplateType.PictureLibrary
                    listProperty = "PictureLibrary"
                Case SPListTemplateType.DataSources
                    listProperty = "DataSources"
                Case SPListTemplateType.WebTemplateCatalog
                    listProperty = "WebTemplateCatalog"
                Case SPListTemplateType.UserInformation
                    listProperty = "UserInformation"
                Case SPListTemplateType.WebPartCatalog
                    listProperty = "WebPartCatalog"
                Case SPListTemplateType.ListTemplateCatalog
                    listProperty = "ListTemplateCatalog"
                Case SPListTemplateType.XMLForm
                    listProperty = "XMLForm"
                Case SPListTemplateType.MasterPageCatalog
                    listProperty = "MasterPageCatalog"
                Case SPListTemplateType.NoCodeWorkflows
                    listProperty = "NoCodeWorkflows"
                Case SPListTemplateType.WorkflowProcess
                    listProperty = "WorkflowProcess"
                Case SPListTemplateType.WebPageLibrary
                    listProperty = "WebPageLibrary"
                Case SPListTemplateType.CustomGrid
                    listProperty = "CustomGrid"
                Case SPListTemplateType.SolutionCatalog
                    listProperty = "SolutionCatalog"
                Case SPListTemplateType.NoCodePublic
                    listProperty = "NoCodePublic"
                Case SPListTemplateType.ThemeCatalog
                    listProperty = "ThemeCatalog"
                Case SPListTemplateType.DesignCatalog
                    listProperty = "DesignCatalog"
                Case SPListTemplateType.AppDataCatalog
                    listProperty = "AppDataCatalog"
                Case SPListTemplateType.DataConnectionLibrary
                    listProperty = "DataConnectionLibrary"
                Case SPListTemplateType.WorkflowHistory
                    listProperty = "WorkflowHistory"
                Case SPListTemplateType.GanttTasks
                    listProperty = "GanttTasks"
                Case 151
                    listProperty = "Product Help"
                Case SPListTemplateType.AccessRequest
                    listProperty = "AccessRequest"
                Case SPListTemplateType.TasksWithTimelineAndHierarchy
                    listProperty = "TasksWithTimelineAndHierarchy"
                Case SPListTemplateType.MaintenanceLogs
                    listProperty = "MaintenanceLogs"
                Case SPListTemplateType.Meetings
                    listProperty = "Meetings"
                Case SPListTemplateType.Agenda
                    listProperty = "Agenda"
                Case SPListTemplateType.MeetingUser
                    listProperty = "MeetingUser"
                Case SPListTemplateType.Decision
                    listProperty = "Decision"
                Case SPListTemplateType.MeetingObjective
                    listProperty = "MeetingObjective"
                Case SPListTemplateType.TextBox
                    listProperty = "TextBox"
                Case SPListTemplateType.ThingsToBring
                    listProperty = "ThingsToBring"
                Case SPListTemplateType.HomePageLibrary
                    listProperty = "HomePageLibrary"
                Case 300
                    listProperty = "Sites"
                Case SPListTemplateType.Posts
                    listProperty = "Posts"
                Case SPListTemplateType.Comments
                    listProperty = "Comments"
                Case SPListTemplateType.Categories
                    listProperty = "Categories"
                Case 398
                    listProperty = "Access Services Application Log"
                Case 399
                    listProperty = "Access Services System Objects"
                Case 402
                    listProperty = "Facility"
                Case 403
                    listProperty = "Whereabouts"
                Case 404
                    listProperty = "CallTrack"
                Case 405
                    listProperty = "Circulation"
                Case 420
                    listProperty = "Timecard"
                Case 421
                    listProperty = "Holidays"
                Case 432
                    listProperty = "Sample KPIs"
                Case 433
                    listProperty = "Reports Library"
                Case 434
                    listProperty = "Reference Library"
                Case 480
                    listProperty = "Dashboard"
                Case 499
                    listProperty = "IMEDic"
                Case 600
                    listProperty = "ExternalList"
                Case 700
                    listProperty = "MySiteDocumentLibrary"
                Case 850
                    listProperty = "Pages"
                Case 851
                    listProperty = "Asset Libary"
                Case 1100
                    listProperty = "IssueTracking"
                Case 1200
                    listProperty = "AdminTasks"
                Case 1220
                    listProperty = "HealthRules"
                Case 1221
                    listProperty = "HealthReports"
                Case 1300
                    listProperty = "Translation Management Library"
                Case 1301
                    listProperty = "Languages & Translations"
                Case 2100
                    listProperty = "PowerPoint Slide Library"
                Case 10102
                    listProperty = "Converted Forms"
                ' Unknown template IDs fall through with no name and are not logged.
                Case Else
            End Select
        Catch ex As Exception
            'Logging Exception - Writing Exception Details into the ULS and Event Viewer, if a system fails 
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "getListTemplateName()", New String(0) {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
        End Try

        Return listProperty
    End Function

    ''' <summary>
    ''' Returns list of unique file types of all items in a document library
    ''' </summary>
    ''' <param name="listItems">Item Collection of the specified document library</param>
    ''' <returns>Unique document library item file types with their counts</returns>
    ''' <remarks></remarks>
    Private Function GetListItemFileTypes(ByVal listItems As Microsoft.SharePoint.SPListItemCollection, ByVal listUrl As String) As String
        ' An empty list returns "", and the caller stores it in FileType as it is.
        Dim fileTypes As String = ""
        Dim accounted As Integer
        Try
            accounted = 0
            ' The first pass collects the distinct, non-empty File Type values in first-seen
            ' order. Matching is case-sensitive, so "PDF" and "pdf" are counted as separate types.
            Dim types As New List(Of String)()
            For Each item As SPListItem In listItems
                If item("File_x0020_Type") IsNot Nothing Then
                    If item("File_x0020_Type").ToString() <> "" Then
                        If Not types.Contains(item("File_x0020_Type").ToString()) Then
                            types.Add(item("File_x0020_Type").ToString())
                        End If
                    End If
                End If
            Next item
            If types.Count <> 0 Then
                For Each listItemType As String In types
                    Try
                        If listItemType IsNot Nothing Then
                            Dim typeCount As Integer = 0
                            If listItems IsNot Nothing Then
                                ' The second pass counts each type over the full collection, so
                                ' the work grows as types × items.
                                For Each item As SPListItem In listItems
                                    If item("File_x0020_Type") IsNot Nothing AndAlso item("File_x0020_Type").ToString() = listItemType Then
                                        typeCount += 1
                                    End If
                                Next item
                            End If
                            ' Builds entries such as "docx: 3; pdf: 1; ". The trailing "; " stays
                            ' when there is no Others entry.
                            fileTypes += listItemType + ": " + typeCount.ToString() + "; "
                            ' Only typed items are summed here. Items with a missing or empty File
                            ' Type are left for the Others total.
                            accounted += typeCount
                            typeCount = 0
                        End If
                    Catch ex As Exception
                        'Logging Exception - Writing Exception Details into the ULS and Event viewer, if a system fails
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "getListItemFileTypes()", New String(1) {"Enumerate Types", ex.Message})
                        ' A failure while counting one type is logged and the remaining types are
                        ' still counted.
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
                    End Try
                Next
            End If
            If listItems.Count <> 0 Then
                If (listItems.Count - accounted) <> 0 Then
                    ' For example, 6 items with 4 typed gives "docx: 3; pdf: 1; Others: 2".
                    fileTypes += "Others: " + (listItems.Count - accounted).ToString()
                End If
            End If
        Catch ex As Exception
            'Logging Exception - Writing Exception Details into the ULS and Event viewer, if a system fails
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListInventoryDataCollector", "getListItemFileTypes()", New String(0) {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String(1) {"", ex.Message})
        End Try
        ' After a failure partway through, the entries built so far are still returned.
        Return fileTypes
    End Function

#End Region

End Class
