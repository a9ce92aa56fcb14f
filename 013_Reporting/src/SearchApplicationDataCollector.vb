' Copies the search schema of each search service application in the farm into reporting tables.
' One collector writes crawled properties, grouped by category, to
' ReportSearchApplicationCrawledProperties; the other writes managed properties to
' ReportSearchApplicationManagedProperties. Both constructors build a SqlDataAdapter with a
' generated insert command and fill a DataTable to get the column layout. CollectReportData
' enumerates SearchService.Service.SearchApplications and hands each application to a method that
' builds one row per property, inserts it with Update and clears the table. Each class has its own
' identical GetPropertyType mapping, and failures are logged at property, category and application
' level.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Microsoft.Office.Server.Search.Administration
Imports Reporting.SiteStructureAndSettingsDataCollector

Public Class SearchApplicationCrawledPropertiesDataCollector
    Implements Reporting.ICollectReport
    Dim _rptMgr As IReportManager
    Dim _dtSearchApplicationCrawledProperties As DataTable = New DataTable
    Dim adpt As SqlDataAdapter = New SqlDataAdapter
    Dim con As SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        _rptMgr = manager
        _rptMgr.Category = "No Scope"
        con = New SqlConnection(_rptMgr.ConnectionString)
        con.Open()
        _dtSearchApplicationCrawledProperties = New DataTable
        ' Rows are later filled by column ordinal from index 2 onward, so correct output depends
        ' on the column order this SELECT returns. Columns 0 and 1 are not assigned here.
        adpt = New SqlDataAdapter("Select * from ReportSearchApplicationCrawledProperties", _rptMgr.ConnectionString)
        Dim cmdb As SqlCommandBuilder = New SqlCommandBuilder(adpt)
        adpt.InsertCommand = cmdb.GetInsertCommand()
        ' Fill supplies the column layout that NewRow copies. Loaded rows stay Unchanged and are
        ' dropped by the first Rows.Clear.
        adpt.Fill(_dtSearchApplicationCrawledProperties)
        con.Close()
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal List As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            Dim serviceApplications As SPServiceApplicationCollection = Microsoft.Office.Server.Search.Administration.SearchService.Service.SearchApplications
            ' The loop variable is typed SearchServiceApplication, so each element is cast to it.
            ' A failed cast would end the loop through the Catch below.
            For Each service As SearchServiceApplication In serviceApplications
                GetSearchApplicationCrawledProperties(service)
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationCrawledProperties", "CollectReportData()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub GetSearchApplicationCrawledProperties(ByVal service As SearchServiceApplication)
        Dim dr As DataRow

        Try
            ' Schema exposes the application's search schema. Crawled properties are reached
            ' through its categories.
            Dim schema As New Schema(service)

            For Each cate As Category In schema.AllCategories
                If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                    Return
                End If
                ' A failure enumerating one category's crawled properties is logged with the
                ' category name, and the next category is tried.
                Try
                    For Each crawledProperty As CrawledProperty In cate.GetAllCrawledProperties
                        If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                            Return
                        End If
                        Try
                            ' The row holds application name, category, property name, type label,
                            ' the mapped-to-contents flag and the mapped managed property IDs, in
                            ' ordinals 2 to 7.
                            dr = _dtSearchApplicationCrawledProperties.NewRow()

                            dr(2) = service.DisplayName
                            dr(3) = cate.Name
                            dr(4) = crawledProperty.Name
                            dr(5) = GetPropertyType(crawledProperty.VariantType)
                            dr(6) = crawledProperty.IsMappedToContents
                            dr("JobID") = _rptMgr.JobID


                            Dim mappedManagedProperties As String = String.Empty
                            ' IDs are joined with ", " and the trailing separator is removed
                            ' below, so IDs 5 and 12 give "5, 12". With no mappings the string
                            ' stays empty and Remove is skipped, since removing 2 characters from
                            ' an empty string would throw.
                            For Each mmp As ManagedProperty In crawledProperty.GetMappedManagedProperties
                                mappedManagedProperties += String.Format("{0}, ", mmp.ID)
                            Next

                            If Not String.IsNullOrEmpty(mappedManagedProperties) Then
                                mappedManagedProperties = mappedManagedProperties.Remove(mappedManagedProperties.Length - 2, 2)
                            End If

                            dr(7) = mappedManagedProperties

                            _dtSearchApplicationCrawledProperties.Rows.Add(dr)
                            ' Update inserts only the single Added row. Clearing here, and again
                            ' in the Catch, keeps a failed row from being resent with the next
                            ' property.
                            adpt.Update(_dtSearchApplicationCrawledProperties)
                            _dtSearchApplicationCrawledProperties.Rows.Clear()
                        Catch ex As Exception
                            _dtSearchApplicationCrawledProperties.Rows.Clear()
                            ' The error log gets the category and property names, so a failing
                            ' property can be located while the loop moves on.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationCrawledProperties", "WriteSearchCrawledPropertiesIntoTable()", cate.Name, crawledProperty.Name, ex.Message)
                            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationCrawledProperties", "WriteSearchCrawledPropertiesIntoTable()", cate.Name, ex.Message)
                    _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationCrawledProperties", "WriteSearchCrawledPropertiesIntoTable()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Maps an integer variant type to one of six labels by the listed cases. For example, 11 gives
    ''' "YesNo", 31 gives "Text", 64 gives "DateTime", and an unlisted value such as 13 gives
    ''' "UnSupported".
    ''' </summary>
    Private Function GetPropertyType(ByVal propertyType As Integer) As String
        Dim valueType As String

        Select Case propertyType
            Case 11
                valueType = "YesNo"

            Case 12, 65
                valueType = "Binary"

            Case 2, 3, 6, 16, 17, 18, 19, 20, 21, 22, 23
                valueType = "Integer"

            Case 0, 8, 30, 31, 72, 4127, 32799
                valueType = "Text"

            Case 7, 64
                valueType = "DateTime"

            Case 4, 5, 14
                valueType = "Decimal"

            Case Else
                valueType = "UnSupported"
        End Select
        Return valueType
    End Function
End Class

''' <summary>
''' Uses the same pattern as the crawled-property collector, but iterates the schema's managed
''' properties directly rather than going through categories.
''' </summary>
Public Class SearchApplicationManagedPropertiesDataCollector
    Implements Reporting.ICollectReport
    Dim _rptMgr As IReportManager
    Dim _dtSearchApplicationManagedProperties As DataTable = New DataTable
    Dim adpt As SqlDataAdapter = New SqlDataAdapter
    Dim con As SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        _rptMgr = manager
        _rptMgr.Category = "No Scope"
        con = New SqlConnection(_rptMgr.ConnectionString)
        con.Open()
        _dtSearchApplicationManagedProperties = New DataTable
        adpt = New SqlDataAdapter("Select * from ReportSearchApplicationManagedProperties", _rptMgr.ConnectionString)
        Dim cmdb As SqlCommandBuilder = New SqlCommandBuilder(adpt)
        adpt.InsertCommand = cmdb.GetInsertCommand()
        adpt.Fill(_dtSearchApplicationManagedProperties)
        con.Close()
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal List As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            Dim serviceApplications As SPServiceApplicationCollection = Microsoft.Office.Server.Search.Administration.SearchService.Service.SearchApplications
            For Each service As SearchServiceApplication In serviceApplications
                GetSearchApplicationManagedProperties(service)
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationManagedProperties", "CollectReportData()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub GetSearchApplicationManagedProperties(ByVal service As SearchServiceApplication)
        Dim dr As DataRow

        Try
            ' A failure creating the schema or enumerating its managed properties is caught by the
            ' outer Catch and ends this application only; CollectReportData then moves to the next
            ' one.
            Dim _schema As New Schema(service)

            For Each managedProperty As ManagedProperty In _schema.AllManagedProperties

                If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                    Return
                End If

                Try
                    dr = _dtSearchApplicationManagedProperties.NewRow()

                    dr(2) = service.DisplayName
                    dr(3) = managedProperty.Name
                    ' Stores the name of the ManagedType enum value as text.
                    dr(4) = managedProperty.ManagedType.ToString()

                    Dim aliases As String = String.Empty
                    ' Aliases are joined like the crawled-property IDs, so aliases "a" and "b"
                    ' give "a, b", and no aliases give an empty string.
                    For Each alias1 As String In managedProperty.GetAliases()
                        aliases += String.Format("{0}, ", alias1)
                    Next
                    If Not String.IsNullOrEmpty(aliases) Then
                        aliases = aliases.Remove(aliases.Length - 2, 2)
                    End If

                    dr(5) = aliases
                    dr(6) = managedProperty.HasMultipleValues
                    dr(7) = managedProperty.EqualityMatchOnly
                    ' Column 8 receives the negation of DeleteDisallowed, which is True when
                    ' deletion is allowed.
                    dr(8) = IIf(managedProperty.DeleteDisallowed = False, True, False)
                    dr(9) = managedProperty.FullTextQueriable
                    dr(10) = managedProperty.RemoveDuplicates
                    dr(11) = managedProperty.Retrievable
                    dr(12) = managedProperty.EnabledForScoping
                    dr(13) = managedProperty.NameNormalized

                    dr("JobID") = _rptMgr.JobID


                    Dim mappings As String = String.Empty
                    ' GetMappings().Count is passed as the maximum number of crawled properties to
                    ' return, so all current mappings are requested.
                    For Each mcp As CrawledProperty In managedProperty.GetMappedCrawledProperties(managedProperty.GetMappings().Count)
                        Dim cpName As String = mcp.Name
                        ' Each mapping is written as Category:Name(TypeLabel). For example, a
                        ' crawled property "Title" in category "Basic" with variant type 31
                        ' becomes "Basic:Title(Text)".
                        mappings += String.Format("{0}:{1}({2}), ", mcp.CategoryName, cpName, GetPropertyType(mcp.VariantType))
                    Next

                    ' Unlike the aliases column, column 14 is left unassigned, and so DBNull, when
                    ' there are no mappings.
                    If Not String.IsNullOrEmpty(mappings) Then
                        dr(14) = mappings.Remove(mappings.Length - 2, 2)
                    End If

                    _dtSearchApplicationManagedProperties.Rows.Add(dr)
                    adpt.Update(_dtSearchApplicationManagedProperties)
                    _dtSearchApplicationManagedProperties.Rows.Clear()
                Catch ex As Exception
                    ' Clearing before logging keeps the failed row out of the next Update. The log
                    ' records the managed property ID.
                    _dtSearchApplicationManagedProperties.Rows.Clear()
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationManagedProperties", "WriteSearchManagedPropertiesIntoTable()", managedProperty.ID, ex.Message)
                    _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
                End Try
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SearchApplicationManagedProperties", "WriteSearchManagedPropertiesIntoTable()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' This is the same mapping as the crawled-property collector's copy. A change to one must be
    ''' made to the other, or the two tables will label the same type code differently.
    ''' </summary>
    Private Function GetPropertyType(ByVal propertyType As Integer) As String
        Dim valueType As String

        Select Case propertyType
            Case 11
                valueType = "YesNo"

            Case 12, 65
                valueType = "Binary"

            Case 2, 3, 6, 16, 17, 18, 19, 20, 21, 22, 23
                valueType = "Integer"

            Case 0, 8, 30, 31, 72, 4127, 32799
                valueType = "Text"

            Case 7, 64
                valueType = "DateTime"

            Case 4, 5, 14
                valueType = "Decimal"

            Case Else
                valueType = "UnSupported"
        End Select
        Return valueType
    End Function
End Class
