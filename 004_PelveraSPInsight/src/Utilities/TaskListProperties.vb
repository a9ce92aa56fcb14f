' Holds the text shown for one scheduled task, such as its description, source task, SharePoint
' scope, dates and last run outcome, and builds it from stored settings. LoadTaskProperties looks
' the task up by name and type, reads category, source and scope from the settings object, asks
' the job scheduler COM object for schedule details, and reads the last run time and remarks from
' task history. Every value is kept as a string, so dates arrive already formatted as text and
' nothing is parsed back.
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.Windows.Application.Schedule

Namespace  Utilities
  Public Class TaskListProperties

    Dim _jobName As String
    Dim _jobDescription As String
    Dim _sharepointObject As String
    Dim _source As String
    Dim _created As String
    Dim _modified As String
    Dim _category As String
    Dim _lastRunTime As String
    Dim _lastRunResult As String
    ''' <summary>
    ''' The parameter order differs from the field order: sharepointObject comes third, and
    ''' lastRunTime and lastRunResult come last; LoadTaskProperties passes the history remarks as
    ''' lastRunResult.
    ''' </summary>
    Public Sub New(ByVal taskName As String, ByVal description As String, ByVal sharepointObject As String, ByVal source As String, ByVal created As String, ByVal modified As String, ByVal category As String, ByVal lastRunTime As String, ByVal lastRunResult As String)
      Me._jobName = taskName
      Me._jobDescription = description
      Me._source = source
      Me._created = created
      Me._modified = modified
      Me._category = category
      Me._sharepointObject = sharepointObject
      Me._lastRunTime = lastRunTime
      Me._lastRunResult = lastRunResult
    End Sub
    ''' <summary>
    ''' This and the properties below are plain get/set wrappers with no validation, so any string,
    ''' including Nothing, is stored as given.
    ''' </summary>
    Public Property JobName() As String
      Get
        Return Me._jobName
      End Get
      Set(ByVal value As String)
        Me._jobName = value
      End Set
    End Property

    Public Property JobDescription() As String
      Get
        Return Me._jobDescription
      End Get
      Set(ByVal value As String)
        Me._jobDescription = value
      End Set
    End Property

    Public Property SharepointObject() As String
      Get
        Return Me._sharepointObject
      End Get
      Set(ByVal value As String)
        Me._sharepointObject = value
      End Set
    End Property

    Public Property Source() As String
      Get
        Return Me._source
      End Get
      Set(ByVal value As String)
        Me._source = value
      End Set
    End Property

    Public Property Created() As String
      Get
        Return Me._created
      End Get
      Set(ByVal value As String)
        Me._created = value
      End Set
    End Property

    Public Property Modified() As String
      Get
        Return Me._modified
      End Get
      Set(ByVal value As String)
        Me._modified = value
      End Set
    End Property

    Public Property LastRunTime() As String
      Get
        Return Me._lastRunTime
      End Get
      Set(ByVal value As String)
        Me._lastRunTime = value
      End Set
    End Property

    Public Property LastRunResult() As String
      Get
        Return Me._lastRunResult
      End Get
      Set(ByVal value As String)
        Me._lastRunResult = value
      End Set
    End Property

    Public Property Category() As String
      Get
        Return Me._category
      End Get
      Set(ByVal value As String)
        Me._category = value
      End Set
    End Property

    ''' <summary>
    ''' Tries TaskSettings first, then LiveCompareSettings, then falls back to a name-only
    ''' placeholder. If anything throws, the outer Catch passes the exception on to the caller.
    ''' </summary>
    Public Shared Function LoadTaskProperties(ByVal taskName As String, ByVal taskType As String) As TaskListProperties

      Dim taskListProperties As TaskListProperties = Nothing
      Try
        ' CreateInstance is expected to return Nothing when no TaskSettings exist for this name
        ' and type; only then does the method try LiveCompareSettings.
        Dim taskSettings As TaskSettings = TaskSettings.CreateInstance(taskName, taskType)
        If Not taskSettings Is Nothing Then
          Dim category As String = String.Empty
          ' VB string comparison treats Nothing as equal to String.Empty, so a Category that is
          ' Nothing or empty leaves category as String.Empty.
          If taskSettings.Category <> String.Empty Then category = taskSettings.Category
          Dim description As String = taskSettings.Description
          Dim source As String
          ' Trim means a whitespace-only source name gives an empty source; a SourceTaskName of
          ' Nothing throws here, and the outer Catch passes that on.
          Dim sourceTaskName As String = taskSettings.SourceTaskName.Trim()
          source = String.Empty
          If sourceTaskName <> String.Empty Then
            source = sourceTaskName
          End If
          Dim TaskScheduleInformation As New List(Of PropertyInfo)()
          Dim scheduleMgr As Object
          Dim objectValue As Object
          ' Schedule information retrieving is handling throughextended function 'GetLastRunStatusDescription', to avoid this error in 64 bit OS. To do this,user should execute SPInsight Mgr as administrator first time.Next time onwards user may run with same user. 
          Try
            ' The scheduler is created late-bound from a ProgID, so every member call below is
            ' resolved at run time, and any failure lands in the empty Catch, which leaves the
            ' task properties still loadable.
            scheduleMgr = CreateObject(Core.TaskManagerBase.JobSchedulerProgID)
            scheduleMgr.ScheduleHandle = Core.TaskManagerBase.JobSchedulerHandle
            ' The task is opened only when the scheduler object exists and the scheduler reports a
            ' task with this name.
            If scheduleMgr IsNot Nothing And ScheduleTaskSettings.IsTaskExists(taskName, True) Then
              objectValue = scheduleMgr.EditTask(taskName)
              If objectValue IsNot Nothing Then
                Dim scheduleSettings As Object = Nothing
                ' GetSchedules returns an indexable set of schedules, and only the first entry is
                ' converted with CStr and recorded as "Schedule".
                Dim objectScheduleSettingsValue As Object = objectValue.GetSchedules(scheduleSettings)
                TaskScheduleInformation.Add(New PropertyInfo("Schedule", CStr(objectScheduleSettingsValue(0))))
                objectScheduleSettingsValue = Nothing
                TaskScheduleInformation.Add(New PropertyInfo("Next Run Time", ScheduleTaskSettings.GetNextRunTime(objectValue)))
                TaskScheduleInformation.Add(New PropertyInfo("Last Run Time", ScheduleTaskSettings.GetLastRunTime(objectValue)))
                Try
                  ' The last run status is read only when the task has an Account; the inner Catch
                  ' keeps a failure in this one lookup from skipping the rest of the schedule
                  ' step.
                  If objectValue.Account IsNot Nothing Then
                    TaskScheduleInformation.Add(New PropertyInfo("Last Run Status", ScheduleTaskSettings.GetLastRunStatusDescription(objectValue)))
                  End If
                Catch ex As Exception

                End Try
                objectValue = Nothing
              End If
              scheduleMgr = Nothing

            End If
          Catch ex As Exception
          Finally
            ' Clears both late-bound references whether or not the scheduler calls succeeded.
            objectValue = Nothing
            scheduleMgr = Nothing
          End Try
          Dim taskHistory As Core.TaskHistoryBase = New Core.TaskHistoryBase(taskSettings.TaskName, taskSettings.TaskType)
          Dim taskManagerbase As Core.TaskManagerBase = Nothing
          taskManagerbase = New Core.TaskManagerBase
          ' The history object reads from the table exposed by a new TaskManagerBase, so the table
          ' must be assigned before ReadLastRunTime and ReadRemarks are called.
          taskHistory.TaskHistoryTable = taskManagerbase.TaskHistoryTable
          ' lastRunTime is a Date and is later turned into text with CType, so its string form
          ' follows VB's Date-to-String conversion for the current culture.
          Dim lastRunTime As Date = taskHistory.ReadLastRunTime(taskSettings.TaskName, taskSettings.TaskType)
          Dim remarks As String = taskHistory.ReadRemarks(taskSettings.TaskName, taskSettings.TaskType)
          ' The scope of the single SourceSite is cast to SharepointObject, and its ToString text
          ' becomes the SharepointObject field.
          Dim sharePointObject As SharepointObject = CType(taskSettings.SourceSite.Scope, SharepointObject)
          taskListProperties = New TaskListProperties(taskSettings.TaskName, description, sharePointObject.ToString(), source, taskSettings.CreatedOn, taskSettings.LastModified, category, CType(lastRunTime, String), remarks)
          Return taskListProperties
        End If


        ' This branch is reached only when no TaskSettings were found; it repeats the same steps
        ' but takes the scope from the first SiteDetails entry.
        Dim taskLiveSettings As LiveCompareSettings = LiveCompareSettings.CreateInstance(taskName, taskType)
        If Not taskLiveSettings Is Nothing Then
          Dim category As String = String.Empty
          If taskLiveSettings.Category <> String.Empty Then category = taskLiveSettings.Category
          Dim description As String = taskLiveSettings.Description
          Dim source As String
          Dim sourceTaskName As String = taskLiveSettings.SourceTaskName.Trim()
          source = String.Empty
          If sourceTaskName <> String.Empty Then
            source = sourceTaskName
          End If
          Dim TaskScheduleInformation As New List(Of PropertyInfo)()
          Dim scheduleMgr As Object
          Dim objectValue As Object
          ' Schedule information retrieving is handling throughextended function 'GetLastRunStatusDescription', to avoid this error in 64 bit OS. To do this,user should execute SPInsight Mgr as administrator first time.Next time onwards user may run with same user. 
          Try
            scheduleMgr = CreateObject(Core.TaskManagerBase.JobSchedulerProgID)
            scheduleMgr.ScheduleHandle = Core.TaskManagerBase.JobSchedulerHandle
            If scheduleMgr IsNot Nothing And ScheduleTaskSettings.IsTaskExists(taskName, True) Then
              objectValue = scheduleMgr.EditTask(taskName)
              If objectValue IsNot Nothing Then
                Dim scheduleSettings As Object = Nothing
                Dim objectScheduleSettingsValue As Object = objectValue.GetSchedules(scheduleSettings)
                TaskScheduleInformation.Add(New PropertyInfo("Schedule", CStr(objectScheduleSettingsValue(0))))
                objectScheduleSettingsValue = Nothing
                TaskScheduleInformation.Add(New PropertyInfo("Next Run Time", ScheduleTaskSettings.GetNextRunTime(objectValue)))
                TaskScheduleInformation.Add(New PropertyInfo("Last Run Time", ScheduleTaskSettings.GetLastRunTime(objectValue)))
                Try
                  If objectValue.Account IsNot Nothing Then
                    TaskScheduleInformation.Add(New PropertyInfo("Last Run Status", ScheduleTaskSettings.GetLastRunStatusDescription(objectValue)))
                  End If
                Catch ex As Exception

                End Try
                objectValue = Nothing
              End If
              scheduleMgr = Nothing

            End If
          Catch ex As Exception
          Finally
            objectValue = Nothing
            scheduleMgr = Nothing
          End Try
          Dim taskHistory As Core.TaskHistoryBase = New Core.TaskHistoryBase(taskLiveSettings.TaskName, taskLiveSettings.TaskType)
          Dim taskManagerbase As Core.TaskManagerBase = Nothing
          taskManagerbase = New Core.TaskManagerBase
          taskHistory.TaskHistoryTable = taskManagerbase.TaskHistoryTable
          Dim lastRunTime As Date = taskHistory.ReadLastRunTime(taskLiveSettings.TaskName, taskLiveSettings.TaskType)
          Dim remarks As String = taskHistory.ReadRemarks(taskLiveSettings.TaskName, taskLiveSettings.TaskType)
          ' Scope comes from the first SiteDetails entry only. An empty list makes First() throw,
          ' and the exception reaches the caller.
          Dim sharePointObject As SharepointObject = CType(taskLiveSettings.SiteDetails.First().SourceSite.Scope, SharepointObject)
          taskListProperties = New TaskListProperties(taskLiveSettings.TaskName, description, sharePointObject.ToString(), source, taskLiveSettings.CreatedOn, taskLiveSettings.LastModified, category, CType(lastRunTime, String), remarks)
          Return taskListProperties
        End If

        ' When neither settings type exists for this name and type, the result carries only the
        ' task name, and every other field is an empty string.
        taskListProperties = New TaskListProperties(taskName, "", "", "", "", "", "", "", "")
        Return taskListProperties

      Catch ex As Exception
        ' A bare Throw rethrows the caught exception with its original stack trace, so callers see
        ' where the failure happened.
        Throw

      Finally

      End Try

    End Function

  End Class

End Namespace
