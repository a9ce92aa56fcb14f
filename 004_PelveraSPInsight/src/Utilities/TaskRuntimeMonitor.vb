Imports Pelvera.Windows.Application.Schedule
Imports System.Runtime.Remoting.Messaging

Namespace  Utilities
''' <summary>
''' Keeps the names of tasks started from this process and maps each TaskRunner process to its task
''' name.
''' </summary>
Public Class TaskRuntimeMonitor
  Public TaskRunningList As ArrayList = New ArrayList
  ''' <summary>
  ''' Process keys match by object reference, so the same Process instance must be passed when
  ''' adding and when removing.
  ''' </summary>
  Public TaskRunnerProcessList As Dictionary(Of Process, String) = New Dictionary(Of Process, String)

  ''' <summary>
  ''' Stores the task name which has been started running on the specified TaskRunner process.
  ''' The same task can be registered only once for the same process. So, make sure that you register the same process only when
  ''' the task has completed its execution and has been unregistered.
  ''' </summary>
  ''' <param name="taskName">Task name.</param>
  ''' <param name="runnerProcess">TaskRunner process object</param>
  ''' <remarks></remarks>
  Public Sub AddTaskToRunningList(ByVal taskName As String, ByVal runnerProcess As Process)

    'Check whether the task is already registered.
    If TaskRunningList.Contains(taskName) = False Then
      ' A name already in the list leaves both collections unchanged, even when the process passed
      ' is a different one.
      TaskRunningList.Add(taskName)

      'Add the process detail only if it is not added previously.
      If TaskRunnerProcessList.ContainsKey(runnerProcess) = False Then
        TaskRunnerProcessList.Add(runnerProcess, taskName)
      End If

    End If

    'Remove skipped TaskRunningList's space.
    TaskRunningList.TrimToSize()

  End Sub

  ''' <summary>
  ''' Removes the task from the running list.
  ''' </summary>
  ''' <param name="taskName">Task name</param>
  ''' <param name="runnerProcess">TaskRunner process</param>
  ''' <remarks></remarks>
  Public Sub RemoveTaskFromRunningList(ByVal taskName As String, ByVal runnerProcess As Process)
    ' Removal is keyed on the name. If the name is not listed, the process entry is kept.
    If TaskRunningList.Contains(taskName) Then

      TaskRunningList.Remove(taskName)
      If TaskRunnerProcessList.ContainsKey(runnerProcess) Then
        TaskRunnerProcessList.Remove(runnerProcess)
      End If
    End If

    'Remove skipped TaskRunningList's space.
    TaskRunningList.TrimToSize()
  End Sub

  ''' <summary>
  ''' Determines whether the specified task is already running or not.
  ''' </summary>
  ''' <param name="taskName">Task name</param>
  ''' <returns>Boolean value. True if the task is already running. False if it is not running.</returns>
  ''' <remarks></remarks>
  Public Function IsTaskRunning(ByVal taskName As String) As Boolean
    ' An empty name, and Nothing (which Visual Basic compares as empty), always gives False. For
    ' tasks in the scheduler, the scheduler's state takes precedence over the local list.
    If taskName <> String.Empty Then
      If ScheduleTaskSettings.IsTaskExists(taskName, True) Then
        Return ScheduleTaskSettings.IsTaskRunning(taskName)
      Else
        Return TaskRunningList.Contains(taskName)
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Always True. The property has no declared type, so it returns Object.
  ''' </summary>
  Public ReadOnly Property CanTaskRun()
    Get
      ' Parallel job running is allowed.
      Return True
    End Get
  End Property

  Public ReadOnly Property RunningTaskName() As String
    Get
      If TaskRunningList.Count > 0 Then
        ' For example, two running tasks "A" and "B" give "A, B".
        Return String.Join(", ", TaskRunningList.ToArray)
      Else
        Return String.Empty
      End If

    End Get
  End Property

  ''' <summary>
  '''  Determines whether the TaskRunner process is running or not.
  ''' </summary>
  ''' <returns>Boolean value. True if the process is running. Otherwise false.</returns>
  ''' <remarks></remarks>
  Public Function IsTaskRunnerRunning() As Boolean
    ' InvalidOperationException counts as running. Any other exception leaves the result False.
    Dim IsRunning As Boolean = False
    Dim processes As Process() = Nothing
    Try
      ' Matches every task runner process (DockitSPMgrJob) on the machine, not only those registered here.
      processes = Process.GetProcessesByName("DockitSPMgrJob")
      If processes IsNot Nothing AndAlso processes.Length >= 1 Then
        IsRunning = True
      End If
    Catch err As InvalidOperationException
      'Some of the running process have invalid instance id.
      IsRunning = True
    Catch ex As Exception
      'Cannot check the running process list due to some exception.
      'No need to log anything here.
    Finally
      processes = Nothing
    End Try
    Return IsRunning
  End Function

  ''' <summary>
  ''' Reads the task name for the exited process and disposes it. Both collections are left as they
  ''' are.
  ''' </summary>
  Public Sub TaskRunnerProcess_Exited(ByVal sender As Object, ByVal e As EventArgs)
    Dim taskName As String = String.Empty
    Dim sendingProcess As Process = Nothing
    Try
      If TypeOf sender Is Process Then
        sendingProcess = CType(sender, Process)
        If TaskRunnerProcessList.ContainsKey(sendingProcess) Then
          taskName = TaskRunnerProcessList.Item(sendingProcess)
        End If
      End If
    Catch ex As Exception

    Finally
      If Not sendingProcess Is Nothing Then
        sendingProcess.Dispose()
        sendingProcess = Nothing
      End If
    End Try
  End Sub

End Class
End Namespace
