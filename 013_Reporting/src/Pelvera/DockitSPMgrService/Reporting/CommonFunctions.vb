' Builds a CAML Where clause that matches list items whose workflow status column equals a chosen
' status, across one or more status fields. MakeCAMLQuery takes the field names from the hashtable
' keys and stores the numeric status in the shared workflowStatusValue through GetWorkFlowStatus.
' It then either writes a single comparison or passes the names to MakeCAMLConditions. That method
' joins the names two at a time into Or nodes, and MakeCAMLByRecursive keeps joining those nodes
' in pairs until one remains in the caller's list. Errors are logged instead of thrown, so a
' caller may get an empty string back.
Imports Reporting
Imports Microsoft.SharePoint.Workflow
Namespace Global.Pelvera.DockitSPMgrService.Reporting
Friend Class CommonFunctions

#Region " Private Variables "

    ''' <summary>
    ''' The default of 2 matches the InProgress case. The builders read whatever the last
    ''' GetWorkFlowStatus call stored, so that call must run before them.
    ''' </summary>
    Private Shared workflowStatusValue As Integer = 2

#End Region

#Region " Private Methods "


    ''' <summary>
    ''' Sets the shared workflowStatusValue that all query builders read; a status not listed here
    ''' uses its own enum value.
    ''' </summary>
    Private Shared Sub GetWorkFlowStatus(ByVal status As Microsoft.SharePoint.Workflow.SPWorkflowStatus)
        Try
            If status = SPWorkflowStatus.InProgress Then
                workflowStatusValue = 2
            ElseIf status = SPWorkflowStatus.Completed Then
                workflowStatusValue = 5
            ElseIf status = SPWorkflowStatus.ErrorOccurred Then
                workflowStatusValue = 3
            ElseIf status = SPWorkflowStatus.NotStarted Then
                workflowStatusValue = 0
            ElseIf status = SPWorkflowStatus.FailedOnStart Then
                workflowStatusValue = 1
            ElseIf status = SPWorkflowStatus.StoppedByUser Then
                workflowStatusValue = 4
            ElseIf status = SPWorkflowStatus.FailedOnStartRetrying Then
                workflowStatusValue = 6
            ElseIf status = SPWorkflowStatus.ErrorOccurredRetrying Then
                workflowStatusValue = 7
            Else
                workflowStatusValue = CInt(status)
            End If
        Catch ex As Exception
            ' A failure here keeps the previously stored value, so the query would be built for
            ' the earlier status.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWorkFlowStatus()", ex.Message)
            Exit Sub
        End Try
    End Sub


#End Region

#Region " Public Methods "

    Friend Shared Function MakeCAMLQuery(ByVal fieldList As Hashtable, ByVal status As Microsoft.SharePoint.Workflow.SPWorkflowStatus) As String
        Dim fieldNames As New ArrayList
        Dim query As String = ""
        Try
            Dim key As String
            ' Only the keys are used and the values are ignored. Hashtable key order is not
            ' defined, so the order of fields inside the nested Or tree can differ between runs.
            For Each key In fieldList.Keys
                fieldNames.Add(key)
            Next
            ' Both branches below read workflowStatusValue, so it has to be set first.
            GetWorkFlowStatus(status)
            If fieldNames.Count = 1 Then
                ' For the Completed status (5), the one field matches 5, 16 or 17. This is nested
                ' as Or(Or(5,16),17) because a CAML Or takes exactly two children.
                If workflowStatusValue = 5 Then
                    query = "<Or>" _
                        & "<Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & fieldNames(0) & "'/>" _
                        & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                        & "</Eq>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & fieldNames(0) & "'/>" _
                        & "<Value Type='Int32'>" & 16 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & fieldNames(0) & "'/>" _
                        & "<Value Type='Int32'>" & 17 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>"
                Else
                    query = "<Eq>" _
                        & "<FieldRef Name='" & fieldNames(0) & "'/>" _
                        & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                        & "</Eq>"
                End If
            Else
                ' Rewrites the same list in place so that it holds one combined condition string,
                ' which is then read back as element 0. With no fields the list stays empty,
                ' reading element 0 throws, and the catch leaves query as an empty string.
                MakeCAMLConditions(fieldNames)
                query = CStr(fieldNames(0))
            End If
            ' Skipped when an earlier step throws, so a failed build returns an empty string with
            ' no Where wrapper.
            query = "<Where>" & query & "</Where>"
            Exit Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            Exit Try
        Finally
            If fieldNames.Count > 0 Then fieldNames.Clear()
            fieldNames = Nothing
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Replaces the field names in the passed list with Or conditions, one condition for each pair
    ''' of names, then folds those conditions down to a single element. The list is a reference
    ''' type, so the caller sees these changes.
    ''' </summary>
    Private Shared Sub MakeCAMLConditions(ByVal conditions As ArrayList)
        Dim tempList As New ArrayList
        Dim count As Integer = 0
        Dim query As String = ""
        Try

            ' Copies the names out and empties the caller's list so that it can be refilled with
            ' the paired conditions.
            tempList.InsertRange(0, conditions)
            conditions.Clear()
            count = tempList.Count

            ' An odd count duplicates the last name so that every name has a partner. For example,
            ' A,B,C becomes A,B,C,C and yields Or(A,B) and Or(C,C).
            If count Mod 2 = 1 Then
                tempList.Add(tempList(count - 1))
            End If

            count = tempList.Count

            For index As Integer = 1 To count
                ' Acts only on even indices, pairing the zero-based items at index-2 and index-1.
                If index Mod 2 = 0 Then
                    ' For Completed, each field of the pair expands to its three-value Or before
                    ' the two are joined.
                    If workflowStatusValue = 5 Then
                        query = "<Or>" _
                        & "<Or>" _
                        & "<Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 2) & "'/>" _
                        & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                        & "</Eq>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 2) & "'/>" _
                        & "<Value Type='Int32'>" & 16 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 2) & "'/>" _
                        & "<Value Type='Int32'>" & 17 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>" _
                        & "<Or>" _
                        & "<Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 1) & "'/>" _
                        & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                        & "</Eq>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 1) & "'/>" _
                        & "<Value Type='Int32'>" & 16 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>" _
                        & "<Eq>" _
                        & "<FieldRef Name='" & tempList(index - 1) & "'/>" _
                        & "<Value Type='Int32'>" & 17 & "</Value>" _
                        & "</Eq>" _
                        & "</Or>" _
                        & "</Or>"

                    Else
                        query = "<Or>" _
                       & "<Eq>" _
                       & "<FieldRef Name='" & tempList(index - 2) & "'/>" _
                       & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                       & "</Eq>" _
                       & "<Eq>" _
                       & "<FieldRef Name='" & tempList(index - 1) & "'/>" _
                       & "<Value Type='Int32'>" & workflowStatusValue & "</Value>" _
                       & "</Eq>" _
                       & "</Or>"
                    End If

                    conditions.Add(query)
                End If
            Next

            ' Two or more pair nodes still need combining. A single pair is already the whole
            ' condition.
            If conditions.Count > 1 Then
                MakeCAMLByRecursive(conditions)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Folds the condition strings two at a time, in place: four nodes become two, then one. Each
    ''' pass leaves half as many, rounded up, so from two or more it always ends at a single
    ''' element.
    ''' </summary>
    Private Shared Sub MakeCAMLByRecursive(ByRef conditions As ArrayList)
        Dim tempList As New ArrayList
        Dim count As Integer = 0
        Dim query As String
        Try
            tempList.InsertRange(0, conditions)
            conditions.Clear()
            count = tempList.Count

            ' The same padding rule as above. For example, X,Y,Z gives Or(X,Y) and Or(Z,Z), and
            ' the next pass joins those two.
            If count Mod 2 = 1 Then
                tempList.Add(tempList(count - 1))
            End If

            count = tempList.Count

            For index As Integer = 1 To count
                If index Mod 2 = 0 Then
                    query = "<Or>" & tempList(index - 2) & tempList(index - 1) & "</Or>"
                    conditions.Add(query)
                End If
            Next
            If conditions.Count > 1 Then
                MakeCAMLByRecursive(conditions)
            End If
        Catch ex As Exception
            ' The list was cleared before the loop, so after a failure it may hold only part of
            ' the conditions.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLByRecursive()", ex.Message)
            Exit Sub
        End Try
    End Sub


#End Region

End Class
End Namespace
