Imports Launcher
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models

Namespace TaskRunner

    ''' <summary>
    ''' The task runner started as the desktop app starts it (DockitSPMgrJob.exe "&lt;task&gt;" /noprompt),
    ''' in its own process: Main reads its options, finds the saved task and logs to the run's
    ''' history folder. The licence stand-in refuses, so a run stops at the licence check.
    ''' </summary>
    <Collection("Task starter")>
    Public Class TaskStarterTests
        Implements IDisposable

        Private ReadOnly taskName As String = "Part004 Start " & Guid.NewGuid().ToString("N")

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each folder As String In New String() {System.IO.Path.Combine(TaskManagerBase.TasksFolderPath, taskName), System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName)}
                If System.IO.Directory.Exists(folder) Then System.IO.Directory.Delete(folder, True)
            Next
        End Sub

        ''' <summary>Runs the runner with the arguments and returns its job log.</summary>
        Private Function RunRunner(ByVal arguments As String) As String
            Dim runner As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DockitSPMgrJob.exe")
            Using started As Process = Process.Start(New ProcessStartInfo("mono", """" & runner & """ " & arguments) With {.UseShellExecute = False})
                Assert.True(started.WaitForExit(60000))
            End Using
            Dim history As String = System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName)
            Return String.Join("", System.IO.Directory.GetFiles(history, "*.txt", System.IO.SearchOption.AllDirectories).Select(Function(f) System.IO.File.ReadAllText(f)))
        End Function

        <Fact>
        Public Sub ASavedTaskStopsAtTheLicenceCheckBeforeItsHistory()
            Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T106")
            settings.TaskName = taskName
            settings.SourceTaskName = taskName
            settings.TaskType = "T106"
            settings.SourceSite.URL = "http://portal"
            settings.ReportInfo.reportName = "Audit Checked-In Items"
            Assert.True(settings.Save())

            Dim log As String = RunRunner("""" & taskName & """ /noprompt")

            Assert.Contains("Startup" & vbTab & "Main" & vbTab & "Evaluation has expired.", log)
            Assert.Empty(System.IO.Directory.GetFiles(System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName), "TaskHistory.xml", System.IO.SearchOption.AllDirectories))
        End Sub

        <Fact>
        Public Sub AnUnsavedTaskEndsWithTheGivenAccountLogged()
            Dim log As String = RunRunner("/u:ann@contoso.com /p:pa:ss """ & taskName & """ /noprompt")

            Assert.Contains(taskName & vbTab & "ann@contoso.com" & vbTab & "Prompt:False" & vbTab & "end", log)
            Assert.DoesNotContain("Evaluation has expired.", log)
        End Sub

        <Fact>
        Public Sub AnUpdateLeavesAHistoryFileThatDoesNotLoad()
            Using run As New RunnerRun("Part004 History ", "SPInsight004H_", "<Farm Name='HistoryFarm' />", "127.0.0.1")
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T107")
                settings.TaskName = run.TaskName
                settings.SourceTaskName = run.TaskName
                settings.TaskType = "T107"
                Assert.True(settings.Save())
                run.StartTask()

                ' The run's history as a reader meets it while another update still writes it: the
                ' run's row is there, the closing </TaskHistory> (UTF-16, 28 bytes) not yet
                Dim file As String = System.IO.Path.Combine(TaskStarter.TaskHistoryPath, "TaskHistory.xml")
                Dim written As Byte() = System.IO.File.ReadAllBytes(file)
                Dim stored As Byte() = written.Take(written.Length - 28).ToArray()
                System.IO.File.WriteAllBytes(file, stored)
                TaskStarter.UpdateTaskHistory("Completed", True)

                Assert.Equal(stored, System.IO.File.ReadAllBytes(file))
            End Using
        End Sub

    End Class

End Namespace
