Imports System.Windows.Forms
Imports Launcher
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models

Namespace Part004

    ''' <summary>
    ''' The task runner's start behind the licence check: its arguments and the window it opens for a
    ''' task type. The windows need a display under Mono (xvfb-run).
    ''' </summary>
    <Collection("Part004 task starter")>
    Public Class TaskStarterTests
        Implements IDisposable

        Private ReadOnly taskName As String = "Part004 Snapshot " & Guid.NewGuid().ToString("N")

        Public Sub New()
            TaskStarter.TaskName = Nothing
            TaskStarter.TaskType = Nothing
            TaskStarter.UserAccount = Nothing
            TaskStarter.Password = Nothing
            TaskStarter.ProfileName = Nothing
            TaskStarter.PromptEnabled = True
            TaskStarter.UserArgumentGiven = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each folder As String In New String() {System.IO.Path.Combine(TaskManagerBase.TasksFolderPath, taskName), System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName)}
                If System.IO.Directory.Exists(folder) Then System.IO.Directory.Delete(folder, True)
            Next
        End Sub

        ''' <summary>Saves a snapshot task the way the desktop app's snapshot page does.</summary>
        Private Sub SaveSnapshotTask()
            Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T101")
            settings.TaskName = taskName
            settings.SourceTaskName = taskName
            settings.SourceSite.Scope = 2
            settings.SourceSite.URL = "http://sharepoint.local/sites/demo"
            settings.jobType = "SnapShot-Web"
            settings.SourceAgent.AgentName = "localhost"
            settings.SourceAgent.AgentPortNumber = "8732"
            settings.TaskType = "T101"
            settings.InventoryCustomization.Settings = "Full"
            settings.Save()
        End Sub

        <Fact>
        Public Sub ASavedTaskWithNoPromptIsFoundWithItsType()
            SaveSnapshotTask()

            Assert.True(TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe", taskName, "/noprompt"}))

            Assert.Equal(taskName, TaskStarter.TaskName)
            Assert.Equal("T101", TaskStarter.TaskType)
            Assert.False(TaskStarter.PromptEnabled)
        End Sub

        <Fact>
        Public Sub UserAndPasswordArgumentsGiveTheAccount()
            TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe", "/u:CONTOSO\ann", "/p:pa:ss", taskName})

            Assert.Equal("CONTOSO\ann", TaskStarter.UserAccount)
            Assert.Equal("pa:ss", TaskStarter.Password)
            Assert.True(TaskStarter.UserArgumentGiven)
            Assert.Equal(taskName, TaskStarter.TaskName)
        End Sub

        <Fact>
        Public Sub ProfileArgumentNamesTheProfile()
            TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe", taskName, "/profile:Farm Admin"})

            Assert.Equal("Farm Admin", TaskStarter.ProfileName)
            Assert.True(TaskStarter.PromptEnabled)
        End Sub

        <Fact>
        Public Sub NoTaskNameStopsTheStart()
            Assert.False(TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe"}))
            Assert.Null(TaskStarter.TaskName)
        End Sub

        <Theory>
        <InlineData("T101", "MainForm")>
        <InlineData("T107", "SecurityReportsForm")>
        <InlineData("T108", "UsageReportsForm")>
        <InlineData("T109", "PolicyReportsForm")>
        <InlineData("T110", "ConfigurationReportsForm")>
        <InlineData("T301", "LiveCompareTaskRunnerForm")>
        <InlineData("T106", Nothing)>
        <InlineData("T111", Nothing)>
        Public Sub EachTaskTypeOpensItsWindow(ByVal taskType As String, ByVal formName As String)
            TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe", taskName})
            TaskStarter.TaskType = taskType
            TaskStarter.TaskHistoryPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), taskName)

            Using taskForm As Form = TaskStarter.CreateTaskForm(taskType)
                If formName Is Nothing Then
                    Assert.Null(taskForm)
                Else
                    Assert.Equal(formName, taskForm.GetType().Name)
                End If
            End Using
        End Sub

    End Class

End Namespace
