' Collects the activated site-collection features of every site collection in a web application
' and inserts them as rows into the ReportSiteCollectionFeatures table. The constructor prepares a
' shared DataTable and a SqlDataAdapter whose insert command is generated from that table's
' select. CollectReportData walks the web application's sites,
' GetWebApplicationSiteCollectionFeaturesInformation resolves the web application name and site
' URL, and WriteFeaturesInfoIntoDB builds and inserts the rows. The report manager's cancel flag
' is checked before each site, feature and dependency so a job can stop partway. Failures are
' logged to both the report log and the error log.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Data
Imports System.Uri

Public Class SiteCollectionFeaturesDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the job id, URL, connection string, cancel check and report log writer used
    ''' throughout the class.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Used as a one-row buffer: each new row is added, sent by Update, then cleared, so the table
    ''' never carries more than one pending insert.
    ''' </summary>
    Dim dtSiteFeaturesCollection As DataTable = New DataTable()
    ''' <summary>
    ''' Only the insert command is generated, so Update can insert new rows but cannot send modified
    ''' or deleted rows.
    ''' </summary>
    Dim adapterSiteFeaturesCollection As SqlDataAdapter = New SqlDataAdapter
    Dim dbConnectionToSiteFeatures As SqlConnection
    ''' <summary>
    ''' Instance needed only for GetCentralAdminName; FindUrlZone and GetSharePointLocaleID are
    ''' called on the type itself.
    ''' </summary>
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions()

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' The category is set on the shared manager as soon as this collector is created.
        _reportManager.Category = "Web Application"
        dbConnectionToSiteFeatures = New SqlConnection(_reportManager.ConnectionString)
        dtSiteFeaturesCollection = New DataTable()
        ' The select decides which columns the buffer table has, so every column name assigned in
        ' WriteFeaturesInfoIntoDB must exist in ReportSiteCollectionFeatures or the row assignment
        ' throws.
        adapterSiteFeaturesCollection = New SqlDataAdapter("Select * from ReportSiteCollectionFeatures", _reportManager.ConnectionString)
        Dim iSiteFeaturesCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(adapterSiteFeaturesCollection)
        ' The command builder derives the INSERT from the select's column metadata, which is why
        ' the adapter must be built before this call.
        adapterSiteFeaturesCollection.InsertCommand = iSiteFeaturesCommandBuilder.GetInsertCommand()
        ' Fill loads the schema plus every existing row; those rows are Unchanged, so Update never
        ' resends them, and the first Rows.Clear drops them from memory.
        adapterSiteFeaturesCollection.Fill(dtSiteFeaturesCollection)
    End Sub

    ''' <summary>
    ''' Only webApplication is used; the other parameters are ignored. If webApplication is Nothing,
    ''' reading Sites throws and the exception is logged by the catch below.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            Try
                Dim siteCollectionEntityEnum As SPSiteCollection = webApplication.Sites
                Try
                    ' Each SPSite yielded here is disposed after it is processed, and also when
                    ' the loop stops on a cancel request.
                    For Each siteCollectionEntity As Object In siteCollectionEntityEnum
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            siteCollectionEntity.Dispose()
                            Return
                        End If
                        GetWebApplicationSiteCollectionFeaturesInformation(webApplication, siteCollectionEntity)
                        siteCollectionEntity.Dispose()
                    Next
                Catch ex As Exception
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication, get site in site collection", ex.Message)
                End Try
            Catch webAppEx As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", webAppEx.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "GetWebApplicationSiteCollectionFeaturesInformation()- for connected webapplication", webAppEx.Message)
            End Try
        Catch globalEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes nothing when webApp is Nothing; the site collection itself is assumed to be non-null.
    ''' </summary>
    Private Sub GetWebApplicationSiteCollectionFeaturesInformation(ByVal webApp As SPWebApplication, ByVal siteCollection As SPSite)
        If webApp IsNot Nothing Then
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Return
            End If
            Dim featureEntityEnum As SPFeatureCollection
            ' Names start empty so that a failed lookup still lets the features be written, with
            ' an empty web application name or no Site_URL value.
            Dim webApplicationDisplayName As String = ""
            Dim siteCollectionDisplayName As String = ""
            ' The zone is derived from the report manager's URL and picks which response URI is
            ' used for Central Administration.
            Dim serverUri As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
            Try
                ' Central Administration gets its name from its response URI through
                ' GetCentralAdminName; every other web application uses its Name property.
                If webApp.IsAdministrationWebApplication Then
                    webApplicationDisplayName = objCommonFunctions.GetCentralAdminName(webApp.GetResponseUri(serverUri).ToString())
                Else
                    webApplicationDisplayName = webApp.Name
                End If
            Catch iEx As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", iEx.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "GetWebApplicationSiteCollectionFeatures()-get webapplication name", iEx.Message, webApp.GetResponseUri(serverUri).ToString())
            End Try
            Try
                siteCollectionDisplayName = siteCollection.Url
            Catch iex As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", iex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "GetWebApplicationSiteCollectionFeatures()-get site url", iex.Message)
            End Try

            ' Checked again after the name lookups so a cancel request arriving during them skips
            ' the feature walk.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            Try
                featureEntityEnum = siteCollection.Features
                WriteFeaturesInfoIntoDB(featureEntityEnum, webApplicationDisplayName, siteCollectionDisplayName)
            Catch ex As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "GetWebApplicationSiteCollectionFeatures()", ex.Message, webApp.Name)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' webApp is passed ByRef but never reassigned. An empty siteCollection leaves the Site_URL
    ''' column unset rather than writing an empty string.
    ''' </summary>
    Private Sub WriteFeaturesInfoIntoDB(ByVal featureEntityEnum As SPFeatureCollection, ByRef webApp As String, Optional ByVal siteCollection As String = "")
        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
            Return
        End If

        Dim localeId As Integer
        ' If the SharePoint locale cannot be read, no rows are written for this site collection
        ' and only a log entry is made.
        If CommonFunctions.GetSharePointLocaleID(localeId) Then
            ' The culture makes GetTitle and GetDescription return the feature's localized title
            ' and description.
            Dim culture As CultureInfo = New CultureInfo(localeId)
            Try
                For Each featureEntity As SPFeature In featureEntityEnum
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If

                    Try
                        Dim featureDefinition As SPFeatureDefinition = featureEntity.Definition

                        Try
                            ' A feature with activation dependencies produces one row per
                            ' dependency, carrying the dependency name, Scope and Version but no
                            ' Hidden value; a feature without them produces a single row with
                            ' Hidden but no dependency, Scope or Version. For example, a feature
                            ' with two dependencies yields two rows that differ only in
                            ' Action_Dependency_Feature.
                            If featureEntity.Definition.ActivationDependencies.Count > 0 Then
                                Dim actionDependencies As SPFeatureDependencyCollection = featureDefinition.ActivationDependencies
                                If actionDependencies IsNot Nothing Then
                                    For Each actionDependency As SPFeatureDependency In actionDependencies
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If

                                        Try
                                            Dim siteCollectionFeaturesCollectionRowEntity As DataRow = dtSiteFeaturesCollection.NewRow()
                                            siteCollectionFeaturesCollectionRowEntity("Web_Application") = webApp
                                            siteCollectionFeaturesCollectionRowEntity("JobID") = _reportManager.JobID
                                            If siteCollection <> "" Then
                                                siteCollectionFeaturesCollectionRowEntity("Site_URL") = siteCollection
                                            End If
                                            siteCollectionFeaturesCollectionRowEntity("Feature_Name") = featureEntity.Definition.GetTitle(culture)
                                            siteCollectionFeaturesCollectionRowEntity("Feature_Folder_Name") = featureEntity.Definition.DisplayName
                                            siteCollectionFeaturesCollectionRowEntity("Description") = featureEntity.Definition.GetDescription(culture)

                                            Try
                                                ' Resolves the dependency's definition in the farm
                                                ' by FeatureId; if that lookup fails, the row is
                                                ' still inserted with this column left unset.
                                                siteCollectionFeaturesCollectionRowEntity("Action_Dependency_Feature") = featureEntity.Definition.Farm.FeatureDefinitions(actionDependency.FeatureId).DisplayName
                                            Catch ex As Exception
                                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                            End Try

                                            siteCollectionFeaturesCollectionRowEntity("Scope") = featureEntity.FeatureDefinitionScope.ToString()
                                            siteCollectionFeaturesCollectionRowEntity("Version") = featureEntity.Version.Major & "." & featureEntity.Version.Minor
                                            dtSiteFeaturesCollection.Rows.Add(siteCollectionFeaturesCollectionRowEntity)
                                            ' Update sends only the row just added, since the
                                            ' buffer holds no other Added rows.
                                            adapterSiteFeaturesCollection.Update(dtSiteFeaturesCollection)
                                            dtSiteFeaturesCollection.Rows.Clear()
                                        Catch ex As Exception
                                            ' Clearing on failure stops a row that failed to
                                            ' insert from being sent again by the next Update
                                            ' call.
                                            dtSiteFeaturesCollection.Rows.Clear()
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                        End Try
                                    Next
                                    actionDependencies = Nothing
                                End If
                            Else
                                Try
                                    Dim siteCollectionFeaturesCollectionRowEntity As DataRow = dtSiteFeaturesCollection.NewRow()
                                    siteCollectionFeaturesCollectionRowEntity("Web_Application") = webApp
                                    siteCollectionFeaturesCollectionRowEntity("JobID") = _reportManager.JobID
                                    If siteCollection <> "" Then
                                        siteCollectionFeaturesCollectionRowEntity("Site_URL") = siteCollection
                                    End If
                                    siteCollectionFeaturesCollectionRowEntity("Feature_Name") = featureEntity.Definition.GetTitle(culture)
                                    siteCollectionFeaturesCollectionRowEntity("Feature_Folder_Name") = featureEntity.Definition.DisplayName
                                    siteCollectionFeaturesCollectionRowEntity("Description") = featureEntity.Definition.GetDescription(culture)
                                    ' Stored as the text "True" or "False" rather than a boolean.
                                    siteCollectionFeaturesCollectionRowEntity("Hidden") = featureEntity.Definition.Hidden.ToString()
                                    dtSiteFeaturesCollection.Rows.Add(siteCollectionFeaturesCollectionRowEntity)
                                    adapterSiteFeaturesCollection.Update(dtSiteFeaturesCollection)
                                    dtSiteFeaturesCollection.Rows.Clear()
                                Catch ex As Exception
                                    dtSiteFeaturesCollection.Rows.Clear()
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- add feature details into DB ", ex.Message)
                                End Try
                            End If
                        Catch ex As Exception
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get actionDependencies", ex.Message)
                        End Try
                    Catch ex As Exception
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()- get featureDefinition", ex.Message)
                    End Try
                Next
            Catch ex As Exception
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()", ex.Message)
            End Try
        Else
            ' Logged to both logs so a missing locale can be seen in the job report as well as the
            ' error log.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", "Unable to get SharePoint locale id")
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionFeaturesDataCollector", "WriteFeaturesInfoIntoDB()", "Unable to get SharePoint locale id")
        End If
    End Sub
End Class
