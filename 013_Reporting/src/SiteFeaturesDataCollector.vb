Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Data
Imports System.Uri

''' <summary>
''' Collects the features activated on a single web into ReportSiteFeatures. A feature with
''' activation dependencies yields one row per dependency; a feature without any yields a single
''' row.
''' </summary>
Public Class SiteFeaturesDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Manager passed in by the caller. It supplies the connection string, job ID, cancellation
    ''' checks and report log writer, and every method here reads it.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Replaced in the constructor and then filled by the adapter. It holds the rows waiting for
    ''' the next Update.
    ''' </summary>
    Dim dtSiteFeaturesCollection As DataTable = New DataTable()
    ''' <summary>
    ''' Replaced in the constructor by an adapter bound to ReportSiteFeatures. Its generated INSERT
    ''' writes each Added row of the table.
    ''' </summary>
    Dim adapterSiteFeaturesCollection As SqlDataAdapter = New SqlDataAdapter
    Dim dbConnectionToSiteFeatures As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions()

    ''' <summary>
    ''' Same setup as the site collection collector, against ReportSiteFeatures. Fill supplies
    ''' the column schema, and the command builder supplies the INSERT.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        dbConnectionToSiteFeatures = New SqlConnection(_reportManager.ConnectionString)
        dtSiteFeaturesCollection = New DataTable()
        ' An adapter built from a connection string creates its own SqlConnection. It opens and
        ' closes that connection around each Fill and Update call.
        adapterSiteFeaturesCollection = New SqlDataAdapter("Select * from ReportSiteFeatures", _reportManager.ConnectionString)
        Dim iSiteFeaturesCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(adapterSiteFeaturesCollection)
        ' The INSERT is generated once here from the SELECT's column schema. Columns a row leaves
        ' unset, such as Action_Dependency_Feature on a plain feature row, go out with the column
        ' default, DBNull.
        adapterSiteFeaturesCollection.InsertCommand = iSiteFeaturesCommandBuilder.GetInsertCommand()
        ' Fill loads every existing row of ReportSiteFeatures into the table as Unchanged. Update
        ' sends no command for those rows, and the first Rows.Clear after an insert drops them
        ' from memory.
        adapterSiteFeaturesCollection.Fill(dtSiteFeaturesCollection)
    End Sub

    ''' <summary>
    ''' Only web is used; list, listItem and webApplication are ignored. The web is not disposed
    ''' here, so its lifetime stays with the caller.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        ' The outer Try catches anything the logging in the inner Catch throws, so no exception
        ' from this method reaches the caller.
        Try
            Try
                ' Checking before touching web.Features means a cancelled job reads nothing from
                ' this web.
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    Return
                End If
                Dim featureEntityEnum As SPFeatureCollection = web.Features
                ' Url and Title are read once and passed down, so every row for this web carries
                ' the same Web_Url and Web_Title.
                WriteSiteFeatureInfoIntoDB(featureEntityEnum, web.Url, web.Title)
            Catch ex As Exception
                ' The job log gets the manager's Url, while the error log below records the web's
                ' own Url.
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "CollectReportData()", web.Url, ex.Message)
            End Try
        Catch globalEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the site collection collector, both branches set Hidden and Version, and no Scope
    ''' column is written. Dependency rows add Action_Dependency_Feature.
    ''' </summary>
    Private Sub WriteSiteFeatureInfoIntoDB(ByVal featureEntityEnum As SPFeatureCollection, ByRef siteUrl As String, ByRef siteTitle As String)
        ' Checked again because this method can also be reached after the caller's check.
        ' Returning here writes no rows for this web.
        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
            Return
        End If

        ' GetSharePointLocaleID fills this through its argument, and its Boolean result says
        ' whether the value can be used.
        Dim localeId As Integer

        ' Without a locale ID, no rows are written for this web and only the failure is
        ' logged.
        If CommonFunctions.GetSharePointLocaleID(localeId) Then
            ' The locale ID is taken as a Windows LCID, for example 1033 for en-US. GetTitle and
            ' GetDescription use this culture to pick the localized title and description text.
            Dim culture As CultureInfo = New CultureInfo(localeId)
            Try
                ' If enumerating the collection itself throws, the outermost Catch of this method
                ' logs it and the remaining features of this web are skipped.
                For Each featureEntity As SPFeature In featureEntityEnum
                    ' Cancellation is polled before each feature. Rows already inserted for
                    ' earlier features stay in the database.
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If
                    Try
                        ' Get feature definition
                        Dim featureDefinition As SPFeatureDefinition = featureEntity.Definition
                        Try
                            ' A feature whose Definition is Nothing throws here. The failure
                            ' is logged, and the loop continues with the next feature.
                            If featureEntity.Definition.ActivationDependencies.Count > 0 Then
                                ' Get action collection
                                Dim actionDependencies As SPFeatureDependencyCollection = featureDefinition.ActivationDependencies
                                If actionDependencies IsNot Nothing Then
                                    ' Each dependency produces a separate row repeating the
                                    ' feature's own columns. A feature with three activation
                                    ' dependencies yields three rows that differ only in
                                    ' Action_Dependency_Feature.
                                    For Each actionDependency As SPFeatureDependency In actionDependencies
                                        ' Polled per dependency, so a cancel can leave a feature
                                        ' with only some of its dependency rows written.
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        Try
                                            ' NewRow takes the table's column layout from Fill, so
                                            ' a column name missing from ReportSiteFeatures throws
                                            ' here and only this row is lost.
                                            Dim siteFeaturesCollectionRowEntity As DataRow = dtSiteFeaturesCollection.NewRow()
                                            siteFeaturesCollectionRowEntity("JobID") = _reportManager.JobID
                                            siteFeaturesCollectionRowEntity("Web_Url") = siteUrl
                                            siteFeaturesCollectionRowEntity("Web_Title") = siteTitle
                                            ' Feature_Name is the localized title, while
                                            ' Feature_Folder_Name on the next line is the
                                            ' definition's DisplayName.
                                            siteFeaturesCollectionRowEntity("Feature_Name") = featureEntity.Definition.GetTitle(culture)
                                            siteFeaturesCollectionRowEntity("Feature_Folder_Name") = featureEntity.Definition.DisplayName

                                            siteFeaturesCollectionRowEntity("Description") = featureEntity.Definition.GetDescription(culture)
                                            Try
                                                ' If the dependency's definition cannot be read from
                                                ' the farm, the column stays DBNull and the row is
                                                ' still inserted.
                                                siteFeaturesCollectionRowEntity("Action_Dependency_Feature") = featureEntity.Definition.Farm.FeatureDefinitions(actionDependency.FeatureId).DisplayName
                                            Catch ex As Exception
                                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()- get actionDependency name from farm", ex.Message)
                                            End Try
                                            ' Stored as text, so the column receives "True" or
                                            ' "False" rather than a bit value.
                                            siteFeaturesCollectionRowEntity("Hidden") = featureEntity.Definition.Hidden.ToString()
                                            siteFeaturesCollectionRowEntity("Version") = featureEntity.Version.Major & "." & featureEntity.Version.Minor
                                            dtSiteFeaturesCollection.Rows.Add(siteFeaturesCollectionRowEntity)
                                            ' Clearing the local variable does not detach the
                                            ' row. The table keeps it until Rows.Clear after the
                                            ' insert.
                                            If siteFeaturesCollectionRowEntity IsNot Nothing Then
                                                siteFeaturesCollectionRowEntity = Nothing
                                            End If
                                            ' One database round trip per row. Clearing
                                            ' afterwards keeps the table down to the single row
                                            ' being added.
                                            adapterSiteFeaturesCollection.Update(dtSiteFeaturesCollection)
                                            dtSiteFeaturesCollection.Rows.Clear()
                                        Catch ex As Exception
                                            ' If Update failed, the row would still be marked
                                            ' Added, and without this Clear it would be sent again
                                            ' with the next row's Update.
                                            dtSiteFeaturesCollection.Rows.Clear()
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()- add feature details into DB (dependency)", ex.Message)
                                        End Try
                                    Next


                                End If
                            Else
                                Try
                                    ' Same column mapping as a dependency row, minus
                                    ' Action_Dependency_Feature. The two blocks must be edited
                                    ' together to keep the rows consistent.
                                    Dim siteFeaturesCollectionRowEntity As DataRow = dtSiteFeaturesCollection.NewRow()
                                    siteFeaturesCollectionRowEntity("JobID") = _reportManager.JobID
                                    siteFeaturesCollectionRowEntity("Web_Url") = siteUrl
                                    siteFeaturesCollectionRowEntity("Web_Title") = siteTitle
                                    siteFeaturesCollectionRowEntity("Feature_Name") = featureEntity.Definition.GetTitle(culture)
                                    siteFeaturesCollectionRowEntity("Feature_Folder_Name") = featureEntity.Definition.DisplayName
                                    siteFeaturesCollectionRowEntity("Description") = featureEntity.Definition.GetDescription(culture)
                                    siteFeaturesCollectionRowEntity("Hidden") = featureEntity.Definition.Hidden.ToString()
                                    siteFeaturesCollectionRowEntity("Version") = featureEntity.Version.Major & "." & featureEntity.Version.Minor
                                    dtSiteFeaturesCollection.Rows.Add(siteFeaturesCollectionRowEntity)
                                    If siteFeaturesCollectionRowEntity IsNot Nothing Then
                                        siteFeaturesCollectionRowEntity = Nothing
                                    End If
                                    ' Same per-row insert and Clear as the dependency branch. At
                                    ' this point the table holds only the new row, plus any rows
                                    ' Fill loaded before the first insert.
                                    adapterSiteFeaturesCollection.Update(dtSiteFeaturesCollection)
                                    dtSiteFeaturesCollection.Rows.Clear()
                                Catch ex As Exception
                                    ' Clearing the failed Added row keeps the next insert from
                                    ' sending it again.
                                    dtSiteFeaturesCollection.Rows.Clear()
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()- add feature details into DB", ex.Message)
                                End Try
                            End If
                        Catch ex As Exception
                            ' This catches failures while reading the definition's activation
                            ' dependencies, including a definition that is Nothing. Only the
                            ' current feature is skipped.
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()- get actionDependencies", ex.Message)
                        End Try
                    Catch ex As Exception
                        ' This is the last per-feature handler, so an error in one feature never
                        ' stops the loop over the remaining features.
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()- get featureDefinition", ex.Message)
                    End Try
                Next

            Catch ex As Exception
                ' Reached only when the loop itself fails. Rows already inserted for this web are
                ' kept.
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()", ex.Message)
            End Try
        Else
            ' The locale failure is written to both the job log and the error log, so the empty
            ' result for this web can be traced.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", "Unable to gel SharePoint locale id")
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteFeaturesDataCollector", "WriteSiteFeatureInfoIntoDB()", "Unable to gel SharePoint locale id")
        End If
    End Sub
End Class
