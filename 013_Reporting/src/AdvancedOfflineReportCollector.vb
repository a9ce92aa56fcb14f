' Walks every web application in the SharePoint farm's content service and writes report rows into
' three SQL Server tables, each row tagged with the current job ID. Each collector follows the
' same pattern. Its constructor fills a DataTable from the target table and builds an INSERT
' command with SqlCommandBuilder. For each row it then adds the row, calls Update and clears the
' table, so at most one new row is pending at a time. The features collector writes one row per
' activation dependency of each activated feature. The permissions and Web Part collectors write
' one row per web application and visit Central Administration separately after the loop.
' Cancellation is polled through the report manager before each unit of work, and errors are
' written to both the job log and the shared error log instead of being rethrown.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports System.Globalization
Imports Microsoft.SharePoint.Administration

''' <summary>
''' Stores the features activated on each web application in ReportWebApplicationFeatures, sending
''' each row to the database as soon as it is built.
''' </summary>
Public Class WebApplicationFeaturesDataCollector
    Implements ICollectReport

    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Gets its columns from the Fill in the constructor; once the first Rows.Clear has run, it
    ''' holds no more than the one row being sent.
    ''' </summary>
    Dim _SiteFeatures1Tble As New DataTable
    Dim _SiteFeatures1DataAdptr As New SqlDataAdapter
    Dim _SiteFeatures1Connection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
    ''' <summary>
    ''' Position passed to ProcessUpdater; it is incremented before each web application is
    ''' reported, so the first one is item 1.
    ''' </summary>
    Dim ItemProcessed As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"

        _SiteFeatures1Connection = New SqlConnection(_reportManager.ConnectionString)


        _SiteFeatures1Tble = New DataTable
        ' Select * makes Fill give the DataTable exactly the columns of the database table, and
        ' the command builder derives its INSERT from this same select, so the column names used
        ' later in newRow(...) must match that table.
        _SiteFeatures1DataAdptr = New SqlDataAdapter("Select * from ReportWebApplicationFeatures", _reportManager.ConnectionString)
        Dim _SiteFeatures1SqlCommandBuilder As New SqlCommandBuilder(_SiteFeatures1DataAdptr)
        _SiteFeatures1DataAdptr.InsertCommand = _SiteFeatures1SqlCommandBuilder.GetInsertCommand
        ' Fill also loads every existing row as Unchanged; Update sends no command for those rows,
        ' and the first Rows.Clear after a write removes them from memory.
        _SiteFeatures1DataAdptr.Fill(_SiteFeatures1Tble)

    End Sub

#Region "ICollectReport Members"

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim WebApps As SPWebApplicationCollection = Nothing
        Dim objWebApp As SPWebApplication = Nothing
        Try

            ' Checked before touching the farm, so a job cancelled before this collector starts
            ' writes nothing at all.
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Exit Sub
            End If

            ' The web, list, listItem and webApp arguments are ignored; the data always comes from
            ' the farm's content service, whatever the caller passes.
            WebApps = SPWebService.ContentService.WebApplications
            If Not WebApps Is Nothing Then
                ' GetWebApplicationFeatures catches its own errors, so this inner Catch sees
                ' failures from enumeration or ProcessUpdater; such a failure ends the loop for
                ' the remaining web applications but is logged with per-application context.
                Try
                    For Each objWebApp In WebApps
                        If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                            Exit Sub
                        End If
                        Me.ItemProcessed += 1
                        ' The total passed is Count + 1, so with three web applications the
                        ' updater is told items 1, 2 and 3 out of 4.
                        _reportManager.ProcessUpdater(objWebApp.Name, "", "", WebApps.Count + 1, Me.ItemProcessed, 0, 0, _reportManager.JobID)
                        GetWebApplicationFeatures(objWebApp)
                    Next
                Catch ex As Exception
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "GetWebApplicationFeaturesInformation()- Collect details for each web application", ex.Message)
                End Try
                WebApps = Nothing
            Else
                ' A missing collection is logged only to the shared error log, not to the job log.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "GetWebApplicationFeaturesInformation()", "Web application collection is nothing")
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "GetWebApplicationFeaturesInformation()", ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Resolves the name stored in Web_Application and hands the web application's own feature
    ''' collection to the writer with an empty site URL.
    ''' </summary>
    Private Sub GetWebApplicationFeatures(ByVal webApp As SPWebApplication)
        Dim siteFeatures As SPFeatureCollection
        Dim strLocalUrl As String = ""
        Dim urlzone As Administration.SPUrlZone

        If webApp Is Nothing Then
            Exit Sub
        End If

        If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
            Exit Sub
        End If

        ' The zone matching the report URL selects which response URI of Central Administration is
        ' used to build its display name.
        urlzone = CommonFunctions.FindUrlZone(_reportManager.Url)
        Try
            If webApp.IsAdministrationWebApplication = True Then
                strLocalUrl = objCommonFunctions.GetCentralAdminName(webApp.GetResponseUri(urlzone).ToString())
            Else

                strLocalUrl = webApp.Name
            End If
        Catch ex As Exception
            ' If the name lookup fails, strLocalUrl stays empty and the features are still
            ' written, with an empty Web_Application value.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "GetWebApplicationFeatures()- get web application name", ex.Message & vbTab & webApp.GetResponseUri(urlzone).ToString())
        End Try

        If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
            Exit Sub
        End If
        Try
            siteFeatures = webApp.Features

            WriteFeaturesInfoIntoDB(siteFeatures, strLocalUrl, String.Empty)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "GetWebApplicationFeatures()", ex.Message & vbTab & webApp.Name)
        End Try

    End Sub

    'Features
    Private Sub WriteFeaturesInfoIntoDB(ByVal siteFeatureCollection As SPFeatureCollection, ByRef localWebApp As String, Optional ByVal siteUrl As String = "")
        ' Writes one row per activation dependency of each feature, or a single row for a feature
        ' with none; titles and descriptions are read in the culture of the SharePoint locale.
        Dim SiteFeature As SPFeature
        Dim featureDefinition As SPFeatureDefinition
        Dim actionDependencies As SPFeatureDependencyCollection
        Dim actionDependency As SPFeatureDependency
        Dim intLCID As Integer
        Dim culture As CultureInfo
        Dim newRow As DataRow

        If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
            Exit Sub
        End If

        ' GetSharePointLocaleID fills intLCID through its argument and returns whether it
        ' succeeded; on failure no feature rows are written for this web application, only log
        ' entries.
        If (CommonFunctions.GetSharePointLocaleID(intLCID)) Then

            culture = New CultureInfo(intLCID)
            Try
                ' Nested Try blocks isolate failures at three levels. A failure in building or
                ' sending one row moves on to the next dependency. A failure in reading Definition
                ' or ActivationDependencies moves on to the next feature. The outermost Catch ends
                ' the loop only if enumerating the collection itself throws.
                For Each SiteFeature In siteFeatureCollection


                    ' Because each row was committed by its own Update, cancelling here leaves
                    ' every row written so far in the database.
                    If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                        Exit Sub
                    End If

                    Try
                        featureDefinition = SiteFeature.Definition
                        Try

                            ' A feature with two dependencies produces two rows that are identical
                            ' except for Action_Dependency_Feature.
                            If SiteFeature.Definition.ActivationDependencies.Count > 0 Then
                                actionDependencies = featureDefinition.ActivationDependencies
                                If actionDependencies IsNot Nothing Then
                                    For Each actionDependency In actionDependencies
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                                            Exit Sub
                                        End If
                                        Try
                                            newRow = _SiteFeatures1Tble.NewRow
                                            newRow("Web_Application") = localWebApp
                                            newRow("JobID") = _reportManager.JobID
                                            ' Site_URL is set only for a non-empty siteUrl;
                                            ' GetWebApplicationFeatures passes String.Empty, so
                                            ' for these rows the column is left unset.
                                            If (siteUrl <> "") Then
                                                newRow("Site_URL") = siteUrl
                                            End If
                                            newRow("Feature_Name") = SiteFeature.Definition.GetTitle(culture)
                                            newRow("Feature_Folder_Name") = SiteFeature.Definition.DisplayName
                                            newRow("Description") = SiteFeature.Definition.GetDescription(culture)
                                            Try
                                                ' The dependency's FeatureId is looked up in the
                                                ' farm's feature definitions to store its
                                                ' DisplayName; if that lookup throws, the error is
                                                ' logged and the row is still sent with this column
                                                ' unset.
                                                newRow("Action_Dependency_Feature") = SiteFeature.Definition.Farm.FeatureDefinitions(actionDependency.FeatureId).DisplayName
                                            Catch ex As Exception
                                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                            End Try
                                            newRow("Hidden") = SiteFeature.Definition.Hidden.ToString
                                            newRow("Scope") = SiteFeature.FeatureDefinitionScope.ToString
                                            newRow("Version") = SiteFeature.Version.Major & "." & SiteFeature.Version.Minor

                                            _SiteFeatures1Tble.Rows.Add(newRow)
                                            ' Each row is sent with its own Update and then
                                            ' cleared, so rows reach the database one at a time
                                            ' and stay there even if the job is cancelled later.
                                            ' If Update throws, the unsent row is cleared too,
                                            ' so the next Update sends only the new row.
                                            _SiteFeatures1DataAdptr.Update(_SiteFeatures1Tble)
                                        Catch ex As Exception
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                        Finally
                                            _SiteFeatures1Tble.Rows.Clear()
                                        End Try

                                    Next

                                    actionDependencies = Nothing
                                End If
                            Else
                                Try
                                    ' Features without dependencies get a shorter row:
                                    ' Action_Dependency_Feature, Scope and Version are not
                                    ' assigned here, unlike the dependency branch.
                                    newRow = _SiteFeatures1Tble.NewRow
                                    newRow("Web_Application") = localWebApp
                                    newRow("JobID") = _reportManager.JobID
                                    If (siteUrl <> "") Then
                                        newRow("Site_URL") = siteUrl
                                    End If
                                    newRow("Feature_Name") = SiteFeature.Definition.GetTitle(culture)
                                    newRow("Feature_Folder_Name") = SiteFeature.Definition.DisplayName
                                    newRow("Description") = SiteFeature.Definition.GetDescription(culture)
                                    newRow("Hidden") = SiteFeature.Definition.Hidden.ToString

                                    _SiteFeatures1Tble.Rows.Add(newRow)
                                    ' Same per-row Update and Finally Clear as the dependency
                                    ' branch, so a failed insert is not sent again with the next
                                    ' feature.
                                    _SiteFeatures1DataAdptr.Update(_SiteFeatures1Tble)
                                Catch ex As Exception
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- add feature details into DB ", ex.Message)
                                Finally
                                    _SiteFeatures1Tble.Rows.Clear()
                                End Try
                            End If
                        Catch ex As Exception
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get actionDependencies", ex.Message)
                        End Try

                    Catch ex As Exception
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get featureDefinition", ex.Message)
                    End Try

                Next
            Catch ex As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()", ex.Message)
            End Try
        Else
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", "Unable to get SharePoint locale id")
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationFeaturesDataCollector", "WriteFeaturesInfoIntoDB()", "Unable to get SharePoint locale id")
        End If

    End Sub


End Class

''' <summary>
''' Stores each web application's rights mask, including Central Administration's, in
''' ReportWebApplicationUserPermissions, one row per web application.
''' </summary>
Public Class WebApplicationUserPermissionsDataCollector
    Implements ICollectReport


    Dim _reportManager As IReportManager
    Dim _WebAppUserPrmsnTble As New DataTable
    Dim _WebAppUserPrmsnDtaAdptr As New SqlDataAdapter
    Dim _WebAppUserPrmsnConnection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
    Dim ItemProcessed As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager

        _reportManager.Category = "No Scope"
        _WebAppUserPrmsnConnection = New SqlConnection(_reportManager.ConnectionString)


        _WebAppUserPrmsnTble = New DataTable
        _WebAppUserPrmsnDtaAdptr = New SqlDataAdapter("Select * from ReportWebApplicationUserPermissions", _reportManager.ConnectionString)
        Dim _WebAppUserPrmsnSqlCommandBuilder As New SqlCommandBuilder(_WebAppUserPrmsnDtaAdptr)
        _WebAppUserPrmsnDtaAdptr.InsertCommand = _WebAppUserPrmsnSqlCommandBuilder.GetInsertCommand
        ' As in the features collector, Fill supplies the columns and any existing rows as
        ' Unchanged, so only rows added later are inserted.
        _WebAppUserPrmsnDtaAdptr.Fill(_WebAppUserPrmsnTble)

    End Sub


#Region "ICollectReport Members"

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim WebApps As SPWebApplicationCollection
        Dim objWebApp As SPWebApplication
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Exit Sub
            End If
            ' There is no inner Try here: the write method catches its own errors, so one failing
            ' web application does not stop the loop, but an enumeration error ends the whole
            ' collection.
            WebApps = SPWebService.ContentService.WebApplications
            If Not (WebApps Is Nothing) Then
                For Each objWebApp In WebApps
                    If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                        Exit Sub
                    End If
                    Me.ItemProcessed += 1
                    _reportManager.ProcessUpdater(objWebApp.Name, "", "", WebApps.Count + 1, Me.ItemProcessed, 0, 0, _reportManager.JobID)

                    WriteWebApplicationUserPermissionInfoIntoDB(objWebApp)
                Next

                'Central Administration does not exist in the WebApplications Collection
                objWebApp = Nothing
                If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                    Exit Sub
                End If
                ' Central Administration is handled after the loop, which is why the total is
                ' Count + 1; with three content web applications it is reported as item 4 of 4.
                objWebApp = SPAdministrationWebApplication.Local
                Me.ItemProcessed += 1
                _reportManager.ProcessUpdater(objWebApp.Name, "", "", WebApps.Count + 1, Me.ItemProcessed, 0, 0, _reportManager.JobID)

                WriteWebApplicationUserPermissionInfoIntoDB(objWebApp)
                WebApps = Nothing
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationUserPermissionsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds one row with the job ID, the display name and the rights mask, and sends it at once.
    ''' If Update throws, the Finally still clears the table and the exception reaches the outer
    ''' Catch to be logged.
    ''' </summary>
    Private Sub WriteWebApplicationUserPermissionInfoIntoDB(ByVal webApp As SPWebApplication)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Exit Sub

            End If
            If Not (webApp Is Nothing) Then
                Dim newRow As DataRow
                Dim urlzone As Administration.SPUrlZone
                urlzone = CommonFunctions.FindUrlZone(_reportManager.Url)
                newRow = _WebAppUserPrmsnTble.NewRow
                newRow("JobID") = _reportManager.JobID

                If webApp.IsAdministrationWebApplication = True Then
                    ' For Central Administration, the stored name is built from its response URI
                    ' in the report URL's zone instead of from its Name.
                    newRow("Web_Application") = objCommonFunctions.GetCentralAdminName(webApp.GetResponseUri(urlzone).ToString())
                Else
                    newRow("Web_Application") = webApp.Name

                End If

                ' RightsMask is a flags enumeration, so ToString stores the names of the set flags
                ' joined by commas rather than a number.
                newRow("User_Permissions") = webApp.RightsMask.ToString
                _WebAppUserPrmsnTble.Rows.Add(newRow)
                Try
                    _WebAppUserPrmsnDtaAdptr.Update(_WebAppUserPrmsnTble)
                Finally
                    _WebAppUserPrmsnTble.Rows.Clear()
                End Try
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationUserPermissionsDataCollector", "WriteWebApplicationUserPermissionInfoIntoDB()", ex.Message)
        End Try

    End Sub

End Class


''' <summary>
''' Stores three Web Part settings of each web application, including Central Administration, in
''' ReportWebPartPagesSecurity, one row per web application.
''' </summary>
Public Class WebPartPagesSecurityDataCollector
    Implements ICollectReport

    Dim _reportManager As IReportManager
    Dim _WebPartPgSecurityTble As New DataTable
    Dim _WebPartPgSecurityDtaAdptr As New SqlDataAdapter
    Dim _WebPartPgSecurityConnection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
    Dim ItemProcessed As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"
        _WebPartPgSecurityConnection = New SqlConnection(_reportManager.ConnectionString)


        _WebPartPgSecurityTble = New DataTable
        _WebPartPgSecurityDtaAdptr = New SqlDataAdapter("Select * from ReportWebPartPagesSecurity", _reportManager.ConnectionString)
        Dim _WebPartPgSecuritySqlCommandBuilder As New SqlCommandBuilder(_WebPartPgSecurityDtaAdptr)
        _WebPartPgSecurityDtaAdptr.InsertCommand = _WebPartPgSecuritySqlCommandBuilder.GetInsertCommand
        ' Fill gives the table its columns and their types, so the Boolean settings assigned later
        ' are converted to whatever those columns hold.
        _WebPartPgSecurityDtaAdptr.Fill(_WebPartPgSecurityTble)

    End Sub


#Region "ICollectReport Members"

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim WebApps As SPWebApplicationCollection
        Dim objWebApp As SPWebApplication
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Exit Sub
            End If
            WebApps = SPWebService.ContentService.WebApplications
            If Not (WebApps Is Nothing) Then
                ' Same order as the permissions collector: content web applications first, then
                ' Central Administration, each written as soon as it is reached.
                For Each objWebApp In WebApps
                    If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                        Exit Sub
                    End If
                    Me.ItemProcessed += 1
                    _reportManager.ProcessUpdater(objWebApp.Name, "", "", WebApps.Count + 1, Me.ItemProcessed, 0, 0, _reportManager.JobID)
                    WriteWebApplicationWebPartPagesSecurityInfoIntoDB(objWebApp)
                Next

                'Central Administration does not exist in the WebApplications Collection
                objWebApp = Nothing
                If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                    Exit Sub
                End If
                ' Central Administration is counted as the final item, matching the Count + 1
                ' total passed to ProcessUpdater.
                objWebApp = SPAdministrationWebApplication.Local
                Me.ItemProcessed += 1
                _reportManager.ProcessUpdater(objWebApp.Name, "", "", WebApps.Count + 1, Me.ItemProcessed, 0, 0, _reportManager.JobID)

                WriteWebApplicationWebPartPagesSecurityInfoIntoDB(objWebApp)
                WebApps = Nothing
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPartPagesSecurityDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Writes one row of Web Part settings for a web application; failures are logged with the web
    ''' application's name and do not stop the caller's loop.
    ''' </summary>
    Private Sub WriteWebApplicationWebPartPagesSecurityInfoIntoDB(ByVal webAppln As SPWebApplication)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Exit Sub
            End If

            If Not (webAppln Is Nothing) Then

                Dim newRow As DataRow
                Dim urlzone As Administration.SPUrlZone
                urlzone = CommonFunctions.FindUrlZone(_reportManager.Url)

                newRow = _WebPartPgSecurityTble.NewRow
                ' For Central Administration, the name comes from its response URI in the report
                ' URL's zone; other web applications use Name.
                If webAppln.IsAdministrationWebApplication = True Then

                    newRow("Web_Application") = objCommonFunctions.GetCentralAdminName(webAppln.GetResponseUri(urlzone).ToString())
                Else
                    newRow("Web_Application") = webAppln.Name

                End If
                newRow("JobID") = _reportManager.JobID
                ' The three Boolean properties are copied as they are, with no conversion here.
                newRow("Allow_Web_Parts_To_Communicate") = webAppln.AllowPartToPartCommunication
                newRow("Allow_Access_To_Web_Part_Catalog") = webAppln.AllowAccessToWebPartCatalog
                newRow("Allow_Contributors_To_Edit_Scriptable_Web_Parts") = webAppln.AllowContributorsToEditScriptableParts
                _WebPartPgSecurityTble.Rows.Add(newRow)
                ' Setting newRow to Nothing only drops the local reference; the row stays in the
                ' table and is sent by the Update below.
                If Not (newRow Is Nothing) Then
                    newRow = Nothing
                End If

                Try
                    _WebPartPgSecurityDtaAdptr.Update(_WebPartPgSecurityTble)
                Finally
                    ' Clearing in Finally keeps a row whose insert failed from being sent again
                    ' together with the next web application's row.
                    _WebPartPgSecurityTble.Rows.Clear()
                End Try
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPartPagesSecurityDataCollector", "WriteWebApplicationWebPartPagesSecurityInfoIntoDB()", webAppln.Name, ex.Message)
        End Try

    End Sub

End Class
