' Gathers farm-scoped SharePoint feature definitions for a report job and inserts them into the
' ReportFarmFeatures table. The constructor prepares a SqlDataAdapter whose insert command is
' built from a select on that table, and it fills a DataTable to get that table's columns.
' CollectReportData calls GetFarmFeaturesInfo, which gets the server language through
' GetSharePointLocaleID and walks the farm's web services and their features. It writes one row
' per activation dependency, or one row for a feature without dependencies. Each row is added to
' the shared table and written with Update, and the table is cleared before the next row; the
' job's cancel flag is checked before every feature and dependency, and failures are logged rather
' than thrown.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Globalization
Imports System.Data.OleDb
Imports System.ComponentModel
Imports Pelvera.Windows
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Pelvera.Windows.Management

''' <summary>
''' Implements ICollectReport for farm-level feature data; an instance must be constructed before
''' CollectReportData is called, since the constructor sets up the adapter and the table schema it
''' relies on.
''' </summary>
Public Class FarmFeaturesDataCollector
    Implements ICollectReport
    Dim _manager As IReportManager
    ''' <summary>
    ''' Working table whose columns come from the Fill in the constructor; between writes it holds
    ''' at most the one row just built, because every write, successful or failed, is followed by
    ''' Rows.Clear.
    ''' </summary>
    Dim _tableFarmFeatures As New DataTable()
    ''' <summary>
    ''' Adapter used only to insert; its InsertCommand is generated from the select over
    ''' ReportFarmFeatures.
    ''' </summary>
    Dim _daFarmFeatures As New SqlDataAdapter()
    Dim _sqlConFarmFeatures As SqlConnection
    ''' <summary>
    ''' Initializes a new instance of the farm features data collector.
    ''' </summary>
    ''' <param name="manager"><c>ReportManager</c>instance containing the report's scope.</param>

    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "No Scope"
        _sqlConFarmFeatures = New SqlConnection(_manager.ConnectionString)
        _tableFarmFeatures = New DataTable()
        ' The adapter is given the connection string rather than the connection field, so it opens
        ' and closes its own connection during Fill and Update.
        _daFarmFeatures = New SqlDataAdapter("Select * from ReportFarmFeatures", _manager.ConnectionString)
        Dim objSQLFarmFeature As New SqlCommandBuilder(_daFarmFeatures)
        ' SqlCommandBuilder derives an INSERT over the selected columns, so each later Update
        ' sends the table's Added rows as inserts.
        _daFarmFeatures.InsertCommand = objSQLFarmFeature.GetInsertCommand
        ' Fill loads the schema so that NewRow has columns such as JobID and Version. Rows already
        ' in the database arrive Unchanged, so Update does not resend them, and the first
        ' Rows.Clear drops them from memory.
        _daFarmFeatures.Fill(_tableFarmFeatures)

    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        ' Any exception from the cancel check or the collection is written to both the job's
        ' report log and the error log, and it is not rethrown.
        Try
            ' Checked once before starting; GetFarmFeaturesInfo checks again inside each of its
            ' loops.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If

            GetFarmFeaturesInfo()
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "CollectReportData()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the farm-scoped features of the farm's web services and writes them as table rows;
    ''' rows written before a cancel or an error stay in the database.
    ''' </summary>
    Private Sub GetFarmFeaturesInfo()

        Try
            Dim webServiceCollection As SPWebServiceCollection = Nothing
            Try
                ' If the collection can't be created, the error is logged and the variable stays
                ' Nothing, which makes the check below skip all collection.
                webServiceCollection = New SPWebServiceCollection(SPFarm.Local)
            Catch exServicecollec As Exception
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", exServicecollec.Message)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "WriteFarmFeaturesInformationIntoDB", "webServiceCollection Error", exServicecollec.Message)
            End Try
            Dim localeId As Integer
            ' Both the web services and a locale are required, and if GetSharePointLocaleID
            ' returns False nothing is written. The culture selects localized titles and
            ' descriptions; for example, LCID 1033 gives en-US.
            If webServiceCollection IsNot Nothing AndAlso GetSharePointLocaleID(localeId) Then
                Dim objCultureInfo As New CultureInfo(localeId)
                For Each webService As SPWebService In webServiceCollection
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    ' A null service or feature collection ends the loop over services rather than
                    ' skipping to the next service.
                    If webService Is Nothing Then
                        Exit For
                    End If
                    Dim features As SPFeatureCollection = webService.Features
                    If features Is Nothing Then
                        Exit For
                    End If

                    For Each feature As SPFeature In features
                        If _manager.IsCancelRequested(_manager.JobID) Then
                            Exit Sub
                        End If
                        ' Features of any other scope are skipped, so only Farm-scoped definitions
                        ' reach the table.
                        If feature Is Nothing OrElse feature.Definition.Scope <> SPFeatureScope.Farm Then
                            Continue For
                        End If

                        ' A feature with dependencies yields one row per dependency, each
                        ' repeating the feature's columns with a different
                        ' Action_Dependency_Feature; for example, a feature with three
                        ' dependencies gives three rows. A feature with none takes the Else branch
                        ' and gets a single row without that column assigned.
                        If feature.Definition.ActivationDependencies.Count > 0 Then
                            Dim featuredepcollection = feature.Definition.ActivationDependencies
                            If featuredepcollection IsNot Nothing Then
                                For Each deps As SPFeatureDependency In featuredepcollection
                                    If _manager.IsCancelRequested(_manager.JobID) Then
                                        Exit Sub
                                    End If
                                    If deps IsNot Nothing Then
                                        Dim _rowFarmFeatures As DataRow
                                        _rowFarmFeatures = _tableFarmFeatures.NewRow()
                                        'Assigning values to feature
                                        Try
                                            ' JobID is set before GetTitle, so when the title
                                            ' lookup throws, the row still carries the job and
                                            ' only Feature_Name falls back to an empty string.
                                            _rowFarmFeatures("JobID") = _manager.JobID
                                            _rowFarmFeatures("Feature_Name") = feature.Definition.GetTitle(objCultureInfo)
                                        Catch exFeaName As Exception
                                            _rowFarmFeatures("Feature_Name") = ""
                                        End Try
                                        ' Each column has its own Try, so one failing property
                                        ' blanks only that column instead of losing the whole row.
                                        Try
                                            _rowFarmFeatures("Feature_Folder_Name") = feature.Definition.DisplayName
                                        Catch exFeaFolderName As Exception
                                            _rowFarmFeatures("Feature_Folder_Name") = ""
                                        End Try
                                        Try
                                            _rowFarmFeatures("Description") = feature.Definition.GetDescription(objCultureInfo)
                                        Catch exFeaDesc As Exception
                                            _rowFarmFeatures("Description") = ""
                                        End Try
                                        Try
                                            ' The dependency's FeatureId is resolved through the
                                            ' farm's feature definitions to a display name; a
                                            ' failed lookup leaves the column empty.
                                            _rowFarmFeatures("Action_Dependency_Feature") = feature.Definition.Farm.FeatureDefinitions(deps.FeatureId).DisplayName
                                        Catch exFeaActDependency As Exception
                                            _rowFarmFeatures("Action_Dependency_Feature") = ""
                                        End Try
                                        Try
                                            _rowFarmFeatures("Hidden") = feature.Definition.Hidden.ToString()
                                        Catch exFeaHidden As Exception
                                            _rowFarmFeatures("Hidden") = ""
                                        End Try
                                        Try
                                            _rowFarmFeatures("Version") = feature.Definition.Version.Major & "." & feature.Definition.Version.Minor
                                        Catch exFeaVersion As Exception
                                            _rowFarmFeatures("Version") = ""
                                        End Try

                                        Try

                                            _tableFarmFeatures.Rows.Add(_rowFarmFeatures)

                                            If _rowFarmFeatures IsNot Nothing Then
                                                _rowFarmFeatures = Nothing
                                            End If
                                            ' Each row is written as soon as it is built. Clearing
                                            ' the table afterwards means the next Update sends
                                            ' only the new Added row. If Update throws, the
                                            ' handler clears the row, so it is not sent again with
                                            ' the next row.
                                            _daFarmFeatures.Update(_tableFarmFeatures)
                                            _tableFarmFeatures.Rows.Clear()

                                        Catch exFarmUpdation As Exception
                                            _tableFarmFeatures.Rows.Clear()
                                            ' The failure is logged and the loop moves on to the
                                            ' next dependency.
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", exFarmUpdation.Message)
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "WriteFarmFeaturesInformationIntoDB", "Table Upadation", exFarmUpdation.Message)
                                        End Try
                                    End If
                                Next
                                featuredepcollection = Nothing
                            End If
                        Else
                            ' Same columns as the dependency branch except
                            ' Action_Dependency_Feature, which is not assigned here.
                            Dim _rowFarmFeatures As DataRow
                            _rowFarmFeatures = _tableFarmFeatures.NewRow()
                            'Assigning values to feature

                            Try
                                _rowFarmFeatures("JobID") = _manager.JobID
                                _rowFarmFeatures("Feature_Name") = feature.Definition.GetTitle(objCultureInfo)
                            Catch exFeaName As Exception
                                _rowFarmFeatures("Feature_Name") = ""
                            End Try
                            Try
                                _rowFarmFeatures("Feature_Folder_Name") = feature.Definition.DisplayName
                            Catch exFeaFolderName As Exception
                                _rowFarmFeatures("Feature_Folder_Name") = ""
                            End Try
                            Try
                                _rowFarmFeatures("Description") = feature.Definition.GetDescription(objCultureInfo)
                            Catch exFeaDesc As Exception
                                _rowFarmFeatures("Description") = ""
                            End Try

                            Try
                                _rowFarmFeatures("Hidden") = feature.Definition.Hidden.ToString()
                            Catch exFeaHidden As Exception
                                _rowFarmFeatures("Hidden") = ""
                            End Try
                            Try
                                _rowFarmFeatures("Version") = feature.Definition.Version.Major & "." & feature.Definition.Version.Minor
                            Catch exFeaVersion As Exception
                                _rowFarmFeatures("Version") = ""
                            End Try

                            Try


                                _tableFarmFeatures.Rows.Add(_rowFarmFeatures)


                                If _rowFarmFeatures IsNot Nothing Then
                                    _rowFarmFeatures = Nothing
                                End If
                                _daFarmFeatures.Update(_tableFarmFeatures)
                                _tableFarmFeatures.Rows.Clear()
                            Catch exFarmUpdation As Exception
                                ' A failed write discards and logs this feature's row, and the
                                ' loop continues with the next feature.
                                _tableFarmFeatures.Rows.Clear()
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", exFarmUpdation.Message)
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "WriteFarmFeaturesInformationIntoDB", "Table Updation", exFarmUpdation.Message)
                            End Try
                        End If


                    Next
                    features = Nothing
                    Exit For
                Next
            End If
            webServiceCollection = Nothing

        Catch ex As Exception
            ' Errors outside the per-row handlers, such as those from enumerating services or
            ' features, end the method once they are logged.
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "WriteFarmFeaturesInformationIntoDB", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Returns the farm's global server language as an LCID through the ByRef argument; the Boolean
    ''' result tells the caller whether that value can be used.
    ''' </summary>
    Function GetSharePointLocaleID(ByRef localeId As Integer) As Boolean
        Try
            localeId = SPRegionalSettings.GlobalServerLanguage.LCID
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmFeaturesDataCollector", "GetSharePointLocaleID()", ex.Message)
            ' On failure the ID is reset to 0 and False is returned, so GetFarmFeaturesInfo skips
            ' collection instead of building a CultureInfo from it.
            localeId = Nothing
            Return False
        End Try
        Return True
    End Function
End Class
