' Builds the Managed Metadata Collection report for one web application by walking every site
' collection's term stores, groups, term sets and nested terms, and inserting one row per node
' into the ReportManagedMetadataCollection table through a DataTable and SqlDataAdapter. The work
' runs in two passes. GetManagedMetadataFormatFields first walks the taxonomy with the shared
' WriteTaxonomyToDB and getTermNameCollection helpers and keeps path lengths in termTotals. It
' returns column definitions, or pipe-separated names, sized to the deepest path.
' CollectReportData then refreshes the adapter and calls GetManagedMetadataInformation, which uses
' WriteTaxonomy and the recursive WriteManagedMetadataInformationIntoDB to write the rows,
' checking the manager's cancel flag between nodes.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.Management.Report
Imports System.Web
Imports Microsoft.SharePoint.Taxonomy

''' <summary>
''' Implements ICollectReport so the report manager can drive it through CollectReportData; the job
''' id and root URL come from the one manager passed to the constructor.
''' </summary>
Public Class ManagedMetadataCollectionDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Root URL from the manager; it is validated in CollectReportData and stripped of a trailing
    ''' slash in GetManagedMetadataInformation before the web application lookup.
    ''' </summary>
    Private _rootDirectoryUrl As String
    Dim mc As CommonFunctions = New CommonFunctions
    ''' <summary>
    ''' Length of each row written by WriteTaxonomy and WriteManagedMetadataInformationIntoDB,
    ''' counting every value in the row array including the leading 0 and the job id; kept sorted
    ''' ascending.
    ''' </summary>
    Private _columID As List(Of Integer) = New List(Of Integer)()
    ''' <summary>
    ''' Local copy of the report table; rows appended here reach SQL on each _da.Update call, which
    ''' marks them unchanged so that the next Update inserts only newer rows.
    ''' </summary>
    Private _dt As DataTable = New DataTable
    ''' <summary>
    ''' Adapter for reads and inserts on the report table; its insert command is generated from the
    ''' select by SqlCommandBuilder, so the select must stay a single-table query.
    ''' </summary>
    Private _da As SqlClient.SqlDataAdapter = New SqlDataAdapter
    ''' <summary>
    ''' Path lengths counted in the sizing pass; shared by every instance and cleared by the
    ''' constructor and by GetManagedMetadataFormatFields, so after sorting its last element is the
    ''' deepest path seen across all site collections of the current pass.
    ''' </summary>
    Public Shared termTotals As New List(Of Integer)()
    Private _manager As IReportManager
    Private _sqlConnection As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Number of terms with children met while getTermNameCollection descends; WriteTaxonomyToDB
    ''' resets it to zero after each top-level term.
    ''' </summary>
    Public Shared columCollectionCount As Integer = 0
    Private ColId As Integer = 0
    ''' <summary>
    ''' Ids of term stores already written; a store shared by several site collections yields rows
    ''' only once per collector instance.
    ''' </summary>
    Private _writtenStoreIds As New HashSet(Of Guid)()
    ''' <summary>
    ''' Points the adapter at the report table, builds its insert command and loads the existing
    ''' rows into _dt, so the column order and types come from the SQL table. It also resets the
    ''' shared sizing state left by any earlier instance. A failure here, such as a missing table,
    ''' is not caught in this constructor.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "Web Application"
        _rootDirectoryUrl = _manager.Url
        _sqlConnection = New SqlClient.SqlConnection(_manager.ConnectionString)
        _dt = New DataTable
        _da = New SqlDataAdapter("Select * from ReportManagedMetadataCollection", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(_da)
        _da.InsertCommand = cb.GetInsertCommand()
        _da.Fill(_dt)
        termTotals.Clear()
        columCollectionCount = 0

    End Sub
    ''' <summary>
    ''' Collecting report data
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="list"></param>
    ''' <param name="listItem"></param>
    ''' <param name="webApplication"></param>
    ''' <remarks></remarks>
    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        ' The report covers the whole web application behind _rootDirectoryUrl; of the arguments,
        ' only web is read, and only for its URL in the error log.
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            Dim totalNumberOfTermsCollection As Integer = 0
            Dim dynamicReportsName As String = "ReportManagedMetadataCollection"
            If (Not CommonFunctions.IsValidURL(_rootDirectoryUrl)) Then
                Exit Sub
            End If
            ' Runs the full sizing pass over every site collection, with fields left empty so that
            ' the SQL column-definition form is built. An empty result stops the collection; this
            ' also covers an exception inside the call, because a String function that falls
            ' through returns Nothing, and Nothing equals "" in VB.
            Dim strFields As String = GetManagedMetadataFormatFields(_rootDirectoryUrl, , totalNumberOfTermsCollection)
            If (strFields = "") Then
                Exit Sub
            End If
            ColId = totalNumberOfTermsCollection
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            ' The adapter is rebound to the connection object and its insert command is
            ' regenerated from the new select before rows are written; Fill opens and closes the
            ' connection by itself.
            _da.SelectCommand = New SqlClient.SqlCommand("SELECT * FROM " & dynamicReportsName, _sqlConnection)
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(_da)
            _da.InsertCommand = cb.GetInsertCommand()
            dynamicReportsName = "ReportManagedMetadataCollection"
            _da.Fill(_dt)
            ' Second pass: writes the taxonomy rows for every site collection.
            GetManagedMetadataInformation()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "CollectReportData()", {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' To get the web application of all managedmetadata
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetManagedMetadataInformation()
        Dim webApp As SPWebApplication
        Dim spsiteColl As SPSiteCollection
        Dim objSite As SPSite
        Dim objWeb As SPWeb
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            objWeb = Nothing
            Dim currentUrlZone As SPUrlZone = CommonFunctions.FindUrlZone(_rootDirectoryUrl)
            Dim nuWebApps As SPWebApplicationCollection = Nothing
            nuWebApps = SPWebService.ContentService.WebApplications
            ' The trimmed value replaces the field, so later uses of _rootDirectoryUrl, including
            ' the zone lookup in WriteTaxonomy's error handler, see it without the slash.
            If _rootDirectoryUrl.EndsWith("/") Then
                _rootDirectoryUrl = _rootDirectoryUrl.TrimEnd("/"c)
            End If
            ' When Lookup yields Nothing for the URL, the Is Nothing check skips the site walk and
            ' no rows are written.
            webApp = SPWebApplication.Lookup(New Uri(_rootDirectoryUrl))
            If Not webApp Is Nothing Then
                spsiteColl = webApp.Sites
                If Not spsiteColl Is Nothing Then
                    ' Every site collection is walked, and each builds its own TaxonomySession. A
                    ' term store reachable from several site collections is written only for the
                    ' first of them.
                    For Each objSite In spsiteColl
                        If _manager.IsCancelRequested(_manager.JobID) = True Then
                            Exit Sub
                        End If
                        objWeb = objSite.OpenWeb
                        WriteTaxonomy(webApp, objSite)
                        ' Each SPSite from the enumeration, and the web opened from it, is disposed
                        ' once its taxonomy has been written.
                        objWeb.Dispose()
                        objSite.Dispose()
                    Next
                    spsiteColl = Nothing
                End If
            End If
            ' objWeb still refers to the web opened for the last site collection walked.
            If Not objWeb Is Nothing Then
                objWeb.Close()
                objWeb.Dispose()
                objWeb = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "GetManagedMetadataInformation()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' To write the data as per the column
    ''' </summary>
    ''' <param name="webApp"></param>
    ''' <param name="objSite"></param>
    ''' <remarks></remarks>
    Private Sub WriteTaxonomy(ByVal webApp As SPWebApplication, ByVal objSite As SPSite)
        Dim Row As DataRow
        Dim SPTermStoreCl As Microsoft.SharePoint.Taxonomy.TermStoreCollection
        Dim childTerms As Taxonomy.TermCollection
        Dim rowCollection As ArrayList
        Dim columnCount As Integer
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            ' The session is built for this site collection, and SyncHiddenList refreshes the
            ' site's hidden taxonomy list before the stores are read.
            Dim session As TaxonomySession = New TaxonomySession(objSite, True)
            SPTermStoreCl = session.TermStores
            TaxonomySession.SyncHiddenList(objSite)
            Row = _dt.NewRow()
            rowCollection = New ArrayList(10)
            columnCount = 4
            If SPTermStoreCl.Count > 0 Then
                For Each store As TermStore In SPTermStoreCl
                    If _manager.IsCancelRequested(_manager.JobID) = True Then
                        Exit Sub
                    End If
                    ' HashSet.Add returns False for an id already present, so a store met again
                    ' through another site collection is skipped with all its groups and terms.
                    If Not _writtenStoreIds.Add(store.Id) Then
                        Continue For
                    End If
                    Dim groups As GroupCollection = store.Groups
                    ' A store with no groups still gets one row: placeholder 0, job id, web
                    ' application name and store name; Rows.Add fills columns in table order and
                    ' leaves the later columns null.
                    If groups.Count = 0 Then
                        ' Inserting at indexes 0, 1, 2 and onward into an emptied list is the same
                        ' as appending, so rowCollection must be empty here; a leftover value
                        ' would be shifted to the end of the row.
                        rowCollection.Insert(0, 0)
                        rowCollection.Insert(1, _manager.JobID)
                        rowCollection.Insert(2, webApp.Name)
                        rowCollection.Insert(3, store.Name)
                        _dt.Rows.Add(rowCollection.ToArray())
                        If (Row IsNot Nothing) Then
                            Row = Nothing
                        End If
                        ' Update sends only the rows added since the last Update as INSERTs, so
                        ' each call writes just the row added above.
                        _da.Update(_dt)
                        rowCollection.Clear()
                    End If
                    For Each grp As Group In groups
                        If _manager.IsCancelRequested(_manager.JobID) = True Then
                            Exit Sub
                        End If
                        Dim TermSetCl As TermSetCollection = grp.TermSets
                        ' A group without term sets gets a row that ends at the group name.
                        If TermSetCl.Count = 0 Then
                            rowCollection.Insert(0, 0)
                            rowCollection.Insert(1, _manager.JobID)
                            rowCollection.Insert(2, webApp.Name)
                            rowCollection.Insert(3, store.Name)
                            rowCollection.Insert(4, grp.Name)
                            _dt.Rows.Add(rowCollection.ToArray())
                            If (Row IsNot Nothing) Then
                                Row = Nothing
                            End If
                            _da.Update(_dt)
                            rowCollection.Clear()
                        End If
                        For Each currentTermSet As TermSet In TermSetCl
                            If _manager.IsCancelRequested(_manager.JobID) = True Then
                                Exit Sub
                            End If
                            Dim terms As TermCollection = currentTermSet.Terms
                            ' A term set with no terms gets a row that ends at the term set name.
                            If terms.Count = 0 Then
                                rowCollection.Insert(0, 0)
                                rowCollection.Insert(1, _manager.JobID)
                                rowCollection.Insert(2, webApp.Name)
                                rowCollection.Insert(3, store.Name)
                                rowCollection.Insert(4, grp.Name)
                                rowCollection.Insert(5, currentTermSet.Name)
                                _dt.Rows.Add(rowCollection.ToArray())
                                rowCollection.Clear()
                                If (Row IsNot Nothing) Then
                                    Row = Nothing
                                End If
                                _da.Update(_dt)
                            End If
                            For Each currentTerm As Taxonomy.Term In terms
                                If _manager.IsCancelRequested(_manager.JobID) = True Then
                                    Exit Sub
                                End If
                                ' Row for a top-level term: 0, job id, web application, store,
                                ' group, term set and term, seven values in all.
                                rowCollection.Insert(0, 0)
                                rowCollection.Insert(1, _manager.JobID)
                                rowCollection.Insert(2, webApp.Name)
                                rowCollection.Insert(3, store.Name)
                                rowCollection.Insert(4, grp.Name)
                                rowCollection.Insert(5, currentTermSet.Name)
                                rowCollection.Insert(6, currentTerm.Name)
                                childTerms = currentTerm.Terms
                                ' For a term with children, the term's own row is written first,
                                ' and then the recursive call appends each child's name to this
                                ' same list to write the deeper rows. The list is cleared
                                ' afterwards because the recursion hands it back holding the
                                ' term's seven values.
                                If childTerms.Count > 0 Then
                                    If rowCollection.Count > 0 Then
                                        _dt.Rows.Add(rowCollection.ToArray())
                                        ' Records the row length, seven here, in _columID.
                                        _columID.Add(rowCollection.Count)
                                        If (Row IsNot Nothing) Then
                                            Row = Nothing
                                        End If
                                        _da.Update(_dt)
                                    End If
                                    WriteManagedMetadataInformationIntoDB(childTerms, Row, rowCollection)
                                    rowCollection.Clear()
                                End If
                                If childTerms.Count = 0 Then
                                    If rowCollection.Count > 0 Then
                                        _dt.Rows.Add(rowCollection.ToArray())
                                        _columID.Add(rowCollection.Count)
                                        If (Row IsNot Nothing) Then
                                            Row = Nothing
                                        End If
                                        _da.Update(_dt)
                                        rowCollection.Clear()
                                    End If
                                End If
                                columnCount += 1
                            Next
                        Next
                    Next
                Next
            Else
                rowCollection.Insert(0, 0)
                rowCollection.Insert(1, _manager.JobID)
                rowCollection.Insert(2, webApp.Name)
                _dt.Rows.Add(rowCollection.ToArray())
                If (Row IsNot Nothing) Then
                    Row = Nothing
                End If
                _da.Update(_dt)
                rowCollection.Clear()
            End If
            ' After sorting, the last _columID value is the longest row written so far.
            _columID.Sort()
        Catch ex As Exception
            ' RejectChanges drops the rows added since the last Update, which are the ones not yet
            ' sent; rows already inserted stay in the database.
            _dt.RejectChanges()
            Dim zone = CommonFunctions.FindUrlZone(_rootDirectoryUrl)
            ' The log entry names the web application by its response URI for the zone of the root
            ' URL.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "WriteManagedMetadataInformationIntoDB()", webApp.GetResponseUri(zone).ToString, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' To get all the term and their sub terms
    ''' </summary>
    ''' <param name="terms"></param>
    ''' <param name="tRow"></param>
    ''' <param name="rowArray"></param>
    ''' <remarks></remarks>
    Private Sub WriteManagedMetadataInformationIntoDB(ByVal terms As Microsoft.SharePoint.Taxonomy.TermCollection, Optional ByVal tRow As System.Data.DataRow = Nothing, Optional ByVal rowArray As ArrayList = Nothing)
        ' Depth-first: for each term, its name is appended to the shared path list, the whole path
        ' is written as one row and its length is recorded, the children are handled by recursion,
        ' and the name is removed again. Example: from [0, job, app, S, G, T, A], child B with
        ' child C writes rows of length 8 (…A, B) and 9 (…A, B, C), and the list holds seven
        ' values again on return. rowArray is changed in place.
        Try
            Dim myCollection As ArrayList = New ArrayList
            Dim rowCollection As ArrayList
            rowCollection = rowArray

            For Each currentTerm As Taxonomy.Term In terms
                If _manager.IsCancelRequested(_manager.JobID) = True Then
                    Exit Sub
                End If
                rowCollection.Add(currentTerm.Name)
                _dt.Rows.Add(rowCollection.ToArray())
                _columID.Add(rowCollection.Count)
                If (tRow IsNot Nothing) Then
                    tRow = Nothing
                End If
                _da.Update(_dt)
                If currentTerm.TermsCount > 0 Then
                    WriteManagedMetadataInformationIntoDB(currentTerm.Terms, tRow, rowCollection)
                End If
                ' The Count > 1 guard means the pop never empties the list.
                If rowCollection.Count > 1 Then
                    rowCollection.RemoveAt(rowCollection.Count - 1)
                End If
            Next
        Catch ex As Exception
            ' Only the rows not yet updated are discarded. A failure inside a nested call is
            ' handled by that call, so the outer loop goes on with the next sibling.
            _dt.RejectChanges()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "getTermNameCollection()", terms.Count.ToString, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' To get a string separated with the "|" and will create the table desighn in sqlserver and datatable
    ''' </summary>
    ''' <param name="url">url of WebApplication</param>
    ''' <param name="fields">bool parameter</param>
    ''' <param name="totalNumberOfTermsCollection">total number of columns</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function GetManagedMetadataFormatFields(ByVal url As String, Optional ByVal fields As String = "", Optional ByVal totalNumberOfTermsCollection As Integer = 0) As String
        ' One walk serves two output forms: a non-empty fields argument gives pipe-separated
        ' display names, and an empty one gives SQL column definitions of nVarchar(2500) each.
        Try

            Dim str As String = ""
            ' Cleared so that depths from an earlier call do not raise the column count.
            termTotals.Clear()
            If url <> "" Then
                If IsValidWebApplication(url) = True And CommonFunctions.IsValidURL(url) = True Then
                    If fields <> "" Then
                        ' The term store column is labelled Available Service Applications.
                        str = "Web Application|" & "Available Service Applications|" & "Group|" & "Term Set|"
                    Else

                        str = "[Web Application] nVarchar(2500), [Available Service Applications] nVarchar(2500), [Group] nVarchar(2500), [Term Set] nVarchar(2500), "
                    End If
                    Dim objWebApp As SPWebApplication = SPWebApplication.Lookup(New Uri(url))
                    Dim spSiteColl As SPSiteCollection = objWebApp.Sites
                    ' Count is converted to Boolean, so the walk and the Term Level columns are
                    ' built only when the web application has at least one site collection;
                    ' otherwise the prefix is returned as built.
                    If (spSiteColl.Count) Then
                        For Each site As SPSite In spSiteColl
                            ' On cancel, the current site is disposed and the columns built so far
                            ' are returned; that string is not empty, so the caller goes on to its
                            ' own cancel check.
                            If _manager.IsCancelRequested(_manager.JobID) = True Then
                                site.Dispose()
                                Return str
                            End If
                            Dim objWeb As SPWeb = site.OpenWeb
                            ' Adds this site collection's path lengths to termTotals and re-sorts
                            ' the list.
                            WriteTaxonomyToDB(objWebApp, site)
                            _columID.Sort()
                            objWeb.Dispose()
                            site.Dispose()
                        Next

                        Dim columnCount As Integer = 0
                        _columID.Sort()

                        Dim value As String = ""
                        totalNumberOfTermsCollection = _columID.Count
                        For Each ID As Integer In _columID
                            value = value & ID.ToString
                        Next

                        ' After sorting, the last termTotals value is the longest path, counting
                        ' store, group, term set and each term name. Three is taken off for store,
                        ' group and term set, which leaves the number of term levels. Example: a
                        ' term A with child B records 5, which gives Term Level 1 and Term Level
                        ' 2; if the deepest path is a single childless term, it records 4, which
                        ' gives one level.
                        If termTotals.Count <> 0 Then
                            columnCount = termTotals(termTotals.Count - 1)
                            If columnCount > 2 Then
                                columnCount = columnCount - 3
                            End If
                        End If

                        If fields <> "" Then
                            If columnCount <> 0 Then
                                For i As Integer = 1 To columnCount
                                    str = String.Format("{0}Term Level {1}|", str, i)
                                Next
                            End If
                            ' The trailing pipe is removed so that the list ends with the last
                            ' name.
                            str = str.TrimEnd("|"c)
                        Else

                            If columnCount <> 0 Then
                                For i As Integer = 1 To columnCount
                                    ' Each definition ends with a comma and a space, which the
                                    ' Substring below cuts off the last one, so the list ends with
                                    ' the last type.
                                    str = String.Format("{0} [Term Level {1}] nVarchar(2500), ", str, i)
                                Next
                            End If
                            str = str.Substring(0, str.Length - 2)
                        End If
                    End If
                Else
                    ' Reached when the URL fails either check; the empty string is returned and
                    ' the caller stops.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "GetManagedMetadataFormatFields()", "Unable to connect to '" & url & "'. Please ensure the following: " & "URL is a valid web application URL.")
                End If
            End If
            Return str
        Catch ex As Exception
            ' After logging, the function falls through and returns Nothing.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "GetManagedMetadataFormatFields()", Err.Number & vbTab & Err.Description)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
        End Try
    End Function
    ''' <summary>
    ''' To get the termcollection and write into the termTotals
    ''' </summary>
    ''' <param name="termCollection"></param>
    ''' <param name="rowArray"></param>
    ''' <remarks></remarks>
    Public Shared Sub getTermNameCollection(ByVal termCollection As Microsoft.SharePoint.Taxonomy.TermCollection, ByVal rowArray As ArrayList)
        ' Same depth-first walk as WriteManagedMetadataInformationIntoDB, but it only counts: for
        ' each term, the path length after appending its name goes into termTotals. Example:
        ' starting from [S, G, T, A], child B records 5 and its child C records 6. Each name is
        ' removed after its subtree, so the caller gets the list back unchanged. Exceptions are
        ' logged and end the walk of this level only.
        Try
            Dim myCollection As ArrayList = New ArrayList
            Dim rowCollection As ArrayList
            rowCollection = rowArray
            For Each currentTerm As Taxonomy.Term In termCollection
                rowCollection.Add(currentTerm.Name)
                termTotals.Add(rowCollection.Count)
                If currentTerm.TermsCount > 0 Then
                    ' Counts the terms that have children within the current top-level term's
                    ' subtree.
                    columCollectionCount += 1
                    getTermNameCollection(currentTerm.Terms, rowCollection)
                End If
                If rowCollection.Count > 1 Then
                    rowCollection.RemoveAt(rowCollection.Count - 1)
                End If

            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "getTermNameCollection()", Err.Number & vbTab & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' To count the term levels of the site's term stores into the termTotals
    ''' </summary>
    ''' <param name="webApp"></param>
    ''' <param name="objSite"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteTaxonomyToDB(ByVal webApp As SPWebApplication, ByVal objSite As SPSite)
        Dim rowCollection As ArrayList
        Dim childTerms As Taxonomy.TermCollection
        Try
            ' Sizing pass for one site collection. The path list starts as store, group, term set
            ' and term name, so a childless term records 4 and each deeper level adds one through
            ' getTermNameCollection. Empty groups and term sets fill the list and clear it at
            ' once, adding nothing to termTotals.
            Dim session As TaxonomySession = New TaxonomySession(objSite, True)
            TaxonomySession.SyncHiddenList(objSite)
            Dim SPTermStoreCl As Microsoft.SharePoint.Taxonomy.TermStoreCollection = session.TermStores
            rowCollection = New ArrayList()
            Dim dtSample As DataTable = New DataTable
            dtSample.NewRow()
            If SPTermStoreCl.Count > 0 Then
                For Each store As TermStore In SPTermStoreCl
                    Dim groups As GroupCollection = store.Groups
                    For Each grp As Group In groups
                        Dim TermSetCl As TermSetCollection = grp.TermSets
                        If TermSetCl.Count = 0 Then
                            rowCollection.Add(store.Name)
                            rowCollection.Add(grp.Name)
                        End If
                        If rowCollection.Count > 0 Then
                            rowCollection.Clear()
                        End If
                        For Each currentTermSet As TermSet In TermSetCl
                            Dim terms As TermCollection = currentTermSet.Terms
                            If terms.Count = 0 Then
                                rowCollection.Add(store.Name)
                                rowCollection.Add(grp.Name)
                                rowCollection.Add(currentTermSet.Name)
                            End If
                            If rowCollection.Count > 0 Then
                                rowCollection.Clear()
                            End If
                            For Each currentTerm As Taxonomy.Term In terms
                                rowCollection.Add(store.Name)
                                rowCollection.Add(grp.Name)
                                rowCollection.Add(currentTermSet.Name)
                                rowCollection.Add(currentTerm.Name)
                                childTerms = currentTerm.Terms
                                ' For a term with children, only the child paths are recorded, and
                                ' each is longer than four.
                                If childTerms.Count > 0 Then
                                    getTermNameCollection(childTerms, rowCollection)
                                    rowCollection.Clear()
                                End If
                                columCollectionCount = 0
                                If childTerms.Count = 0 Then
                                    If rowCollection.Count > 0 Then
                                        termTotals.Add(rowCollection.Count)
                                        rowCollection.Clear()
                                    End If
                                End If
                            Next
                        Next
                    Next
                Next
            Else
                rowCollection.Add(webApp.Name)
                rowCollection.Clear()
            End If
            ' Sorting ascending puts the longest path last for GetManagedMetadataFormatFields; the
            ' list is shared, so values from earlier site collections are part of it.
            If termTotals.Count <> 0 Then
                termTotals.Sort()
            End If
            ' When no term store is returned, a non-zero count of offline term store names is
            ' logged for the site.
            If SPTermStoreCl.Count() = 0 Then
                If session.OfflineTermStoreNames.Count() <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "WriteTaxonomy()", objSite.Url + "TaxonomySession.OfflineTermStores Count: " + session.OfflineTermStoreNames.Count.ToString)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "WriteTaxonomy()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Getting fields stringformat for Dynamic Reports
    ''' </summary>
    ''' <param name="reportName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function GetDynamicReportsFields(ByVal reportName As String) As String
        ' Header fields for dynamic reports, chosen by report display name; any other name gives
        ' an empty string.
        Dim formatFields As String = String.Empty
        Select Case reportName
            Case "List Item Metadata"
                formatFields = "Web URL|Web Title|List URL|List Name|Item URL|Item Name"
            Case "Managed Metadata Collection"
                formatFields = "Web Application"
        End Select
        Return formatFields
    End Function
    ''' <summary>
    ''' Getting fields stringformat for report selection
    ''' </summary>
    ''' <param name="reportName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function GetDynamicReportsFieldsInReportSelection(ByVal reportName As String) As String
        ' Fuller pattern shown at report selection; the dot entries stand for the variable run of
        ' Column or Term Level fields up to n.
        Dim formatFields As String = String.Empty
        Select Case reportName
            Case "List Item Metadata"
                formatFields = "Web URL|Web Title|List URL|List Name|Item URL|Item Name|Column 1|Column 2|.|.|.|.|Column n"
            Case "Managed Metadata Collection"
                formatFields = "Web Application|Available Service Applications|Group|Term Set|Term Level 1|Term Level 2|.|.|.|.|Term Level n"
        End Select
        Return formatFields
    End Function
    ''' <summary>
    ''' Are we having Dynamic Reports
    ''' </summary>
    ''' <param name="reportName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function IsDynamicReports(ByVal reportName As String) As Boolean
        ' Only the two report names matched here count as dynamic; any other string returns False.
        Dim status As Boolean = False
        Select Case reportName
            Case "List Item Metadata", "Managed Metadata Collection"
                status = True
        End Select
        Return status
    End Function
    ''' <summary>
    ''' Checks the given web application is valid or not.
    ''' </summary>
    ''' <param name="url">Web application url to verify.</param>
    ''' <returns>true or false value based on the valid web application url.</returns>
    ''' <remarks></remarks>
    Public Function IsValidWebApplication(ByVal url As String) As Boolean
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Return False
            End If
            Dim urls As String
            Dim nuWebApps As SPWebApplicationCollection
            Dim webApp As SPWebApplication
            Dim valid As Boolean = False
            ' If url is not a scheme based url then invalid.
            If ((LCase(Trim(url)).StartsWith("http://") = False) And (LCase(Trim(url)).StartsWith("https://") = False)) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "IsValidWebApplication()", "Invalid URI. The format of the URL could not be determined. - " & url)
                Return False
            Else
                Using site As New SPSite(url)
                    Using web As SPWeb = site.OpenWeb
                        ' url is replaced by the web's own URL as SharePoint reports it.
                        url = web.Url
                    End Using
                End Using

                urls = url
                ' A trailing slash is added so the value can match the slash-terminated response
                ' URIs.
                urls = IIf(urls.EndsWith("/"), urls, urls + "/")
                Dim currentUrlZone As SPUrlZone = CommonFunctions.FindUrlZone(url)
                If Not SPWebService.ContentService Is Nothing Then
                    ' Both sides are lower-cased, so case differences in host or path do not
                    ' affect the match.
                    If (LCase(SPAdministrationWebApplication.Local.GetResponseUri(currentUrlZone).ToString) = LCase(urls)) Then
                        valid = True
                    Else
                        nuWebApps = SPWebService.ContentService.WebApplications
                        For Each webApp In nuWebApps
                            ' Only web applications whose status is Online are compared.
                            If (Not webApp Is Nothing) AndAlso (webApp.Status = SPObjectStatus.Online) Then
                                If LCase(webApp.GetResponseUri(currentUrlZone).ToString) = LCase(urls) Then
                                    valid = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Else
                    valid = False
                End If
                If valid = False Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedMetadataCollectionDataCollector", "IsValidWebApplication()", "Unable to connect to '" & urls & "'. Please ensure the following: " & "URL is a valid web application URL.")
                End If
                Return valid
            End If

        Catch ex As Exception

        End Try
    End Function
End Class
