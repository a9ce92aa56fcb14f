Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows.Forms
Imports Pelvera.Office.Application.UI
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace UninstallWizardProgram

    ''' <summary>
    ''' The uninstall wizard's steps, run on its own classes. WinForms under Mono needs a display
    ''' (xvfb-run); the message boxes the wizard shows are closed by a timer and their captions kept.
    ''' </summary>
    Public Class UninstallWizardTests
        Implements UninstallWizard.Contracts.IFinishable

        Private finished As Boolean

        Public Sub Finish() Implements UninstallWizard.Contracts.IFinishable.Finish
            finished = True
        End Sub

        ''' <summary>Runs the action while a timer closes every message box it opens; returns their captions.</summary>
        Private Shared Function WithMessageBoxesClosed(ByVal action As Action) As List(Of String)
            Dim captions As New List(Of String)
            Dim closer As New Timer()
            closer.Interval = 100
            AddHandler closer.Tick, Sub()
                                        For Each openForm As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                            If openForm.GetType().Name.Contains("MessageBox") Then
                                                captions.Add(openForm.Text)
                                                openForm.Close()
                                            End If
                                        Next
                                    End Sub
            closer.Start()
            Try
                action()
            Finally
                closer.Stop()
                closer.Dispose()
            End Try
            Return captions
        End Function

        <Fact>
        Public Sub OptionsStepRefusesNextWithNothingChosen()
            Dim navigator As New Navigation.CleanupNavigator(New Panel(), New TaskCleaner.CleanupSettings(), Me)
            navigator.StartNavigation()
            Assert.True(navigator.Navigate("next"))
            Assert.IsType(Of UninstallWizard.Views.CleanupOptionsView)(navigator.CurrentView)

            Dim moved As Boolean = True
            Dim captions As List(Of String) = WithMessageBoxesClosed(Sub() moved = navigator.Navigate("next"))

            Assert.False(moved)
            Assert.IsType(Of UninstallWizard.Views.CleanupOptionsView)(navigator.CurrentView)
            Assert.Equal(New String() {"SPInsight Uninstall Wizard"}, captions.ToArray())
        End Sub

        <Fact>
        Public Sub RemoveDataDeletesTheAgentFolderAndLeavesTheOthers()
            ' The wizard starts on the desktop with its log open; a folder of the test's own stands
            ' for the desktop, holding the agent's folder as the agent makes it there.
            Dim workFolder As String = Path.Combine(Path.GetTempPath(), "Part006-" & Guid.NewGuid().ToString("N"))
            Dim agentFolder As String = Path.Combine(workFolder, "Dockit SharePoint Manager Service")
            Dim otherFolder As String = Path.Combine(workFolder, "Other Application")
            Directory.CreateDirectory(Path.Combine(agentFolder, "Trigger"))
            Directory.CreateDirectory(otherFolder)
            Dim previousDirectory As String = Environment.CurrentDirectory
            Dim previousDesktop As String = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
            ' The service's database, on the SQL Server stand-in, under a name of the test's own.
            Dim database As String = "Data Source=127.0.0.1,14330;Initial Catalog=Part006_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ";User ID=sa;Password=sa"
            Global.My.MySettings.Default("DatabaseConnectionString") = database
            Using context As New SharePointContext(database)
                context.Jobs.Add(New Job With {.JobName = "Farm Inventory", .JobType = "T101", .JobStatus = "Completed", .TaskName = "", .JobStarted = DateTime.Now})
                context.SaveChanges()
            End Using
            Try
                Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", workFolder)
                Dim onStartup As MethodInfo = GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnStartup", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim startup As New Microsoft.VisualBasic.ApplicationServices.StartupEventArgs(New ObjectModel.ReadOnlyCollection(Of String)(New String() {}))
                Assert.True(CBool(onStartup.Invoke(Global.My.MyProject.Application, New Object() {startup})))
                Dim settings As New TaskCleaner.CleanupSettings()
                settings.CleanupWorkerFiles = True
                Dim view As New UninstallWizard.Views.CleanupProcessView("CleanupProcess", settings, Me)

                view.CleanTaskEntries()

                Assert.False(Directory.Exists(agentFolder))
                Assert.True(Directory.Exists(otherFolder))
                Using context As New SharePointContext(database)
                    Assert.Equal(0, context.Jobs.Count())
                End Using
            Finally
                Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", previousDesktop)
                Environment.CurrentDirectory = previousDirectory
                Directory.Delete(workFolder, True)
            End Try
        End Sub

        <Fact>
        Public Sub ChosenUninstallIsSetOnFinishAndReadAtShutdown()
            Dim wizard As New TaskCleaner.Wizards.CleanupUninstallWizard()
            Dim captions As List(Of String)
            Try
                wizard.Show()
                Dim navigator As NavigatorBase = wizard.Navigator
                Assert.True(navigator.Navigate("next"))
                DirectCast(navigator.CurrentView, UninstallWizard.Views.CleanupOptionsView).UninstallProductOption.Checked = True
                Assert.True(navigator.Navigate("next"))
                Assert.IsType(Of UninstallWizard.Views.CleanupProcessView)(navigator.CurrentView)

                wizard.Finish()

                Assert.True(Global.My.MyProject.Application._uninstallRequested)

                ' Shutdown with the flag set stops the agent service first, then starts Windows
                ' Installer; Mono has neither, and the wizard shows both failures.
                Dim onShutdown As MethodInfo = GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnShutdown", BindingFlags.Instance Or BindingFlags.NonPublic)
                captions = WithMessageBoxesClosed(Sub() onShutdown.Invoke(Global.My.MyProject.Application, Nothing))
            Finally
                wizard.Dispose()
            End Try
            Assert.Equal(New String() {"Stop Service :", "Dockit SharePoint Manager Service Uninstall Wizard"}, captions.ToArray())
        End Sub

        <Fact>
        Public Sub RunningConsoleProcessStopsTheWizardAtStart()
            ' A native program under the console's process name stands for the running console.
            Dim console As String = Path.Combine(Path.GetTempPath(), "DockitSPMgrServiceConsole")
            File.Copy("/bin/sleep", console, True)
            Dim running As Process = Process.Start(console, "30")
            Try
                Assert.True(Global.My.MyProject.Application.EnsureApplicationInstanceRunning())
            Finally
                running.Kill()
                running.WaitForExit()
                File.Delete(console)
            End Try
        End Sub

    End Class

End Namespace
