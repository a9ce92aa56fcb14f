' Builds a taxonomy-usage report for one job in two SQL tables. The constructor walks every term
' store, group and term set reachable from the manager's site and inserts one row per term, child
' terms included, into ReportTaxonomyTermsUtilization through a command-builder adapter. It then
' loads the schema of ReportTaxonomyTermsDetails, so the constructor must finish before
' CollectReportData can add rows. Each CollectReportData call scans the lists of one web for
' taxonomy fields, pages through their items, turns each stored term value into a detail row and
' bulk copies each page. Cancellation is checked at every loop level, and errors are written to
' both logs instead of thrown, so one failing store, list, item or value does not stop the rest.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Taxonomy
Public Class TaxonomyTermsUtilizationDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies the connection string, job id, site URL, cancellation check and report log writer
    ''' used everywhere below.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Holds at most one pending term row between Update calls; its columns come from the Fill in
    ''' the constructor.
    ''' </summary>
    Private _taxTermsDataTable As New DataTable()
    ''' <summary>
    ''' Its InsertCommand, generated from the select, writes each term row.
    ''' </summary>
    Private _taxTermsDataAdapter As New SqlClient.SqlDataAdapter()
    ''' <summary>
    ''' Used only so that Fill gives the details table its columns; detail rows reach the database
    ''' through BulkCopyToSql instead.
    ''' </summary>
    Private _taxDataTableAdapter As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Buffers the detail rows for one page of list items until they are bulk copied and cleared.
    ''' </summary>
    Private _taxDetailsDataTable As New DataTable()

    ''' <summary>
    ''' Order matters: the terms adapter must exist before the term walk writes rows, and the
    ''' details table gets its schema last.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        ' The connection is not opened here; Fill and Update open and close it themselves when it
        ' is closed.
        Dim _conn As New SqlConnection(_reportManager.ConnectionString)
        'TABLE NAME & QUERY & DB NAME
        '-----------------------------
        _taxTermsDataTable = New DataTable()
        ' Rows are later filled by position 1 to 6, so those positions depend on the column order
        ' this select returns; position 0 is never set.
        Dim selectCommand As New SqlCommand("Select * from ReportTaxonomyTermsUtilization where [jobId]=@jobId", _conn)
        selectCommand.Parameters.AddWithValue("@jobId", _reportManager.JobID)
        _taxTermsDataAdapter = New SqlDataAdapter(selectCommand)
        ' The builder derives the INSERT statement from the select's schema, so the adapter can
        ' insert rows added to the table.
        Dim cb As New SqlClient.SqlCommandBuilder(_taxTermsDataAdapter)
        _taxTermsDataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Fill loads the columns and any rows already stored for this job; existing rows are not
        ' reinserted because Update only sends added rows.
        _taxTermsDataAdapter.Fill(_taxTermsDataTable)
        ' The site is disposed once the term walk is done; no taxonomy object is kept past this
        ' block.
        Using _site As New SPSite(_reportManager.Url)
            GetTaxTermDetails(_site)
        End Using
        CreateTaxDetailsTable()
    End Sub

    ''' <summary>
    ''' Uses only the web; the list, item and web application arguments are ignored. Any error is
    ''' logged with the web URL and the call returns normally.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItems As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                Exit Sub
            End If

            WriteTaxTermIDIntoDB(web)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "CollectReportData()", {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Each nesting level has its own catch, so a failure in one term set, group or store is logged
    ''' and the walk moves on to the next sibling. A cancel exits the whole walk.
    ''' </summary>
    Private Sub GetTaxTermDetails(ByVal _site As Microsoft.SharePoint.SPSite)
        Try
            ' The taxonomy session over the site exposes the term stores that site can reach.
            Dim tstores As Taxonomy.TermStoreCollection = New Taxonomy.TaxonomySession(_site).TermStores
            Dim tstore As Taxonomy.TermStore = Nothing
            Dim group As Taxonomy.Group = Nothing
            Dim termset As Taxonomy.TermSet = Nothing
            For Each tstore In tstores
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                    Exit Sub
                End If
                Try
                    For Each group In tstore.Groups
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                            Exit Sub
                        End If
                        Try
                            For Each termset In group.TermSets
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                                    Exit Sub
                                End If
                                Try
                                    ' Only the term set's top-level terms are read here; deeper
                                    ' terms are reached by recursion in WriteTaxTermDetailsIntoDB.
                                    Dim terms As Taxonomy.TermCollection = termset.Terms
                                    WriteTaxTermDetailsIntoDB(termset, terms, group, tstore)
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "GetTaxTermDetails()", {"error retrieving termset", ex.Message})
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                                End Try
                            Next
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "GetTaxTermDetails()", {"error retrieving term group", ex.Message})
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "GetTaxTermDetails()", {"error retrieving term store", ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})

                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "GetTaxTermDetails()", {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Writes terms depth first: each term's row, then its children. A cancel returns from the
    ''' current level, and the cancel check in each caller's loop then unwinds the rest.
    ''' </summary>
    Private Sub WriteTaxTermDetailsIntoDB(ByVal termset As Microsoft.SharePoint.Taxonomy.TermSet, ByVal terms As Taxonomy.TermCollection, ByVal group As Taxonomy.Group, ByVal termStore As Taxonomy.TermStore)
        For Each t As Taxonomy.Term In terms
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                Exit Sub
            End If
            Try
                ' The path comes back with ";" between levels; for example "Regions;Europe" is
                ' stored as "Regions | Europe".
                Dim tPath As String = t.GetPath()
                If tPath.Contains(";") Then
                    tPath = tPath.Replace(";", " | ")
                End If
                Dim dtRow As DataRow = _taxTermsDataTable.NewRow
                ' Positions 1 to 6 follow the column order of the constructor's select; only JobID
                ' is set by name.
                dtRow(1) = tPath
                dtRow(2) = t.Name
                dtRow(3) = t.Id
                dtRow(4) = termset.Name
                dtRow(5) = group.Name
                dtRow(6) = termStore.Name
                dtRow("JobID") = _reportManager.JobID
                _taxTermsDataTable.Rows.Add(dtRow)
                ' Update inserts just this one added row, and the Finally empties the table even
                ' when the insert fails, so a failed row is never resent with the next term.
                Try
                    _taxTermsDataAdapter.Update(_taxTermsDataTable)
                Finally
                    _taxTermsDataTable.Rows.Clear()
                End Try
                ' If the insert above throws, the catch below skips this line, so that term's
                ' children are not written.
                If t.TermsCount > 0 Then
                    WriteTaxTermDetailsIntoDB(termset, t.Terms, group, termStore)
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermDetailsIntoDB()", {ex.Message})
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
            End Try
        Next
    End Sub

    ''' <summary>
    ''' If cancellation is already requested, the details table keeps no columns and every later
    ''' detail row fails and is logged.
    ''' </summary>
    Private Sub CreateTaxDetailsTable()
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then    'Check if cancellation is request by User
                Exit Sub
            End If
            Dim str As String = "SELECT  * FROM ReportTaxonomyTermsDetails where [jobId]=@jobId"
            ' This connection is opened and closed by Fill.
            Dim selectCommand As New SqlCommand(str, New SqlConnection(_reportManager.ConnectionString))
            selectCommand.Parameters.AddWithValue("@jobId", _reportManager.JobID)
            _taxDataTableAdapter = New SqlDataAdapter(selectCommand)
            Dim cb As New SqlClient.SqlCommandBuilder(_taxDataTableAdapter)
            _taxDataTableAdapter.InsertCommand = cb.GetInsertCommand()
            _taxDataTableAdapter.Fill(_taxDetailsDataTable)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "CreateTaxDetailsTable()", {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' Each list is handled in its own try, so an error in one list is logged and the next list is
    ''' still scanned.
    ''' </summary>
    Private Sub WriteTaxTermIDIntoDB(ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            Dim _lists As SPListCollection = web.Lists
            For Each _list As SPList In _lists
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then   'Check if cancellation is request by User
                    Exit Sub
                End If
                Try
                    Dim _listRelativeUrl As String = _list.RootFolder.ServerRelativeUrl

                    WriteTaxTermListDetailsInfoIntoDB(web, _list)

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermIDIntoDB()", {ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                End Try

            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermIDIntoDB()", {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try
    End Sub


    ''' <summary>
    ''' For each taxonomy field of the list, all items are read in pages, every term value becomes a
    ''' detail row, and each page is bulk copied before the next is read.
    ''' </summary>
    Private Sub WriteTaxTermListDetailsInfoIntoDB(ByVal web As SPWeb, ByVal list As SPList)
        Try
            Dim _spQuery As New SPQuery
            ' RecursiveAll returns items in subfolders, as well as the folders themselves.
            _spQuery.ViewAttributes = "Scope=""RecursiveAll"""
            ' Ordering by ID gives a stable order for paging with ListItemCollectionPosition.
            _spQuery.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
            ' At most 1000 items are read per page, and each page produces one bulk copy.
            _spQuery.RowLimit = 1000
            For Each _field As SPField In list.Fields
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then  'Check if cancellation is request by User
                    Exit Sub
                End If

                Try
                    ' Both single-value and multi-value taxonomy fields are matched by their type
                    ' name.
                    If _field IsNot Nothing AndAlso _field.TypeAsString = "TaxonomyFieldType" Or _field.TypeAsString = "TaxonomyFieldTypeMulti" Then
                        Dim guid As Guid = _field.Id
                        Dim listRelativeUrl As String = list.RootFolder.ServerRelativeUrl
                        ' The query object is shared by all fields; when one field's paging ends,
                        ' its position is Nothing, so the next field starts again from the first
                        ' page.
                        Do
                            Try
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then  'Check if cancellation is request by User
                                    Exit Sub
                                End If
                                Dim _listItems As SPListItemCollection = list.GetItems(_spQuery)
                                For Each _listItemT As SPListItem In _listItems
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then  'Check if cancellation is request by User
                                        Exit Sub
                                    End If
                                    Try
                                        ' The display text is only a test for an empty value; the
                                        ' raw value is what gets parsed.
                                        Dim fieldStr As String = _field.GetFieldValueAsText(_listItemT(guid))

                                        If Not String.IsNullOrEmpty(fieldStr) Then
                                            ' A raw value with ";" holds several entries. For
                                            ' example "Europe|abc;Asia|def" splits into
                                            ' "Europe|abc" and "Asia|def", giving two rows with
                                            ' "abc" and "def" in position 6.
                                            If _listItemT(guid).ToString.Contains(";") Then
                                                Dim arr As String() = _listItemT(guid).ToString.Split(";")
                                                For Each item As String In arr
                                                    Try
                                                        ' An entry without "|" has no ob(1), so it throws,
                                                        ' is logged, and only that entry is skipped.
                                                        Dim ob As String() = item.Split("|")
                                                        Dim dtRow As DataRow = _taxDetailsDataTable.NewRow
                                                        ' The full item URL is the web URL joined to the
                                                        ' item's web-relative URL.
                                                        dtRow(1) = web.Url & "/" & _listItemT.Url
                                                        dtRow(2) = _listItemT.Name
                                                        dtRow(3) = _listItemT.ContentType.Name
                                                        dtRow(4) = list.RootFolder.ServerRelativeUrl
                                                        dtRow(5) = _field.Title
                                                        dtRow(6) = ob(1)

                                                        dtRow("JobID") = _reportManager.JobID
                                                        _taxDetailsDataTable.Rows.Add(dtRow)
                                                    Catch ex As Exception
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermListDetailsInfoIntoDB()", {"error retrieving list item", ex.Message})
                                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                                                    End Try

                                                Next
                                            Else
                                                ' A single value such as "Europe|abc" gives one row
                                                ' with "abc", the text after the first "|".
                                                Dim ob As String() = _listItemT(guid).ToString.Split("|")
                                                Dim dtRow As DataRow = _taxDetailsDataTable.NewRow
                                                dtRow(1) = web.Url & "/" & _listItemT.Url
                                                dtRow(2) = _listItemT.Name
                                                dtRow(3) = _listItemT.ContentType.Name
                                                dtRow(4) = list.RootFolder.ServerRelativeUrl
                                                dtRow(5) = _field.Title
                                                dtRow(6) = ob(1)
                                                dtRow("JobID") = _reportManager.JobID
                                                _taxDetailsDataTable.Rows.Add(dtRow)
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxonomyTermsInfoIntoDB()", {_listItemT.Url, "Split()", ex.Message})
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                                    End Try
                                Next
                                Try
                                    ' Flushes once per page, so the table holds at most one page
                                    ' of rows, one or more per item.
                                    Dim rowCount As Integer = _taxDetailsDataTable.Rows.Count
                                    If rowCount > 0 Then
                                        BulkCopyToSql(_taxDetailsDataTable, rowCount, "ReportTaxonomyTermsDetails")
                                        ' BulkCopyToSql logs its own errors and returns, so this
                                        ' Clear also runs after a failed copy and that page's rows
                                        ' are not resent.
                                        _taxDetailsDataTable.Rows.Clear()
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermListDetailsInfoIntoDB()", {"Bulkcopy to Sql failed", ex.Message})
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                                Finally
                                    ' Advancing the position in Finally moves paging on even when
                                    ' the copy fails; after the last page it is Nothing and the
                                    ' loop ends.
                                    _spQuery.ListItemCollectionPosition = _listItems.ListItemCollectionPosition
                                End Try
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxonomyTermsInfoIntoDB()", {ex.Message})
                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                            End Try

                        Loop While _spQuery.ListItemCollectionPosition IsNot Nothing
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxonomyTermsInfoIntoDB()", {"List()", ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
                End Try

            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "WriteTaxTermListDetailsInfoIntoDB()", {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try

    End Sub


    ''' <summary>
    ''' Each call opens its own connection. No column mappings are set, so columns match by
    ''' position, which holds because the table's schema came from a select of all columns of the
    ''' same table.
    ''' </summary>
    Public Sub BulkCopyToSql(ByVal table As DataTable, ByVal count As Integer, ByVal tableName As String)
        Try
            ' On cancel nothing is copied, and the caller still clears its rows.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then  'Check if cancellation is request by User
                Exit Sub
            End If

            Using _sourceConnection As New SqlClient.SqlConnection(_reportManager.ConnectionString)
                _sourceConnection.Open()

                Using _bulkCopy As New SqlClient.SqlBulkCopy(_sourceConnection)
                    ' A timeout of 0 puts no time limit on the copy, and a batch size equal to the
                    ' row count sends the whole table as one batch.
                    _bulkCopy.BulkCopyTimeout = 0
                    _bulkCopy.BatchSize = count
                    _bulkCopy.DestinationTableName = tableName
                    _bulkCopy.WriteToServer(table)
                    _bulkCopy.Close()
                End Using
                _sourceConnection.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaxonomyTermsUtilizationDataCollector", "BulkCopyToSql", {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, {"", ex.Message})
        End Try


    End Sub
End Class
