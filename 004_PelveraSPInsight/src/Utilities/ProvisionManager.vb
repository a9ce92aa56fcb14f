' Builds an AgentMessage XML document that describes a provisioning job and sends it to an agent,
' addressed by agent name and port, through a proxy from Core.Communication.Binding.
' ProvisionMessage and ReProvisionMessage both go through AgentProvisioningMessage and differ only
' in the Job Name attribute they pass. The shared AutoResetEvent links the send to the progress
' display: it is handed to a BroadcastServiceCallback after the message is sent, and the status
' updater's ProcessStart handler blocks on it. Failures while building or sending are written to
' the error log and are not thrown to the caller.
Imports Pelvera.Windows.Application.Logging
Imports System.IO
Imports System.Xml.Linq
Imports Pelvera.SPInsight.Core
Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.UI
Imports System.Threading
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace  Utilities
  Public Class ProvisionManager

    Private provisionAgentName As String
    Private provisionAgentPortNo As String
    Private provisionAgentType As SPFarmType
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on processStatusUpdater_ProcessStart binds to
    ''' this instance.
    ''' </summary>
    Private WithEvents processStatusUpdater As ProcessStatusUpdater
    ''' <summary>
    ''' Shared by every ProvisionManager, so one signal releases a single waiter no matter which
    ''' instance sent the message; it starts unsignalled.
    ''' </summary>
    Private Shared ProvisionResetEvent As New AutoResetEvent(False)

    Public Sub New()
      MyBase.new()
      processStatusUpdater = New ProcessStatusUpdater(True)
    End Sub


    ''' <summary>
    ''' Sends the job named "Get-Provision"; for example, ("srv1", "8080", type) produces a message
    ''' whose ServerName is srv1, Port is 8080 and Job Name is Get-Provision.
    ''' </summary>
    Public Sub ProvisionMessage(ByVal agentName As String, ByVal agentPortNo As String, ByVal agentType As SPFarmType)

      AgentProvisioningMessage(agentName, agentPortNo, "Get-Provision", agentType)

    End Sub

    Public Sub ReProvisionMessage(ByVal agentName As String, ByVal agentPortNo As String, ByVal agentType As SPFarmType)

      AgentProvisioningMessage(agentName, agentPortNo, "Re-Provision", agentType)

    End Sub

    ''' <summary>
    ''' Description: Method for sending AgentProvision Call.
    ''' </summary>
    Private Sub AgentProvisioningMessage(ByVal agentName As String, ByVal agentPortNo As String, ByVal CommandName As String, ByVal agentType As SPFarmType)
      '** Define namespace and read tags and the values
      Dim ns As XNamespace = ""
      ' Every name uses the empty namespace, so the XML carries no namespace declarations and the
      ' later XName.Get(..., "") lookups match these elements.
      Dim xnAgentMessage As XName = ns.GetName("AgentMessage")
      Dim xnHeader As XName = ns.GetName("Header")
      Dim xnServerName As XName = ns.GetName("ServerName")
      Dim xnPort As XName = ns.GetName("Port")
      Dim xnJobId As XName = ns.GetName("JobId")
      Dim xnVersion As XName = ns.GetName("Version")
      Dim xnBody As XName = ns.GetName("Body")

      ' The wait cursor is reset after the outer Try, and every exception inside it is caught, so
      ' the reset runs on both success and failure.
      Cursor.Current = Cursors.WaitCursor
      Try

        ' Each call overwrites these, so they hold only the most recent agent that was addressed.
        provisionAgentName = agentName
        provisionAgentPortNo = agentPortNo
        provisionAgentType = agentType
        Dim xEleminentRoot As New XElement(xnAgentMessage)
        '** Creating an xElement and adding values to that. 
        xEleminentRoot.Add(New XElement(xnHeader, New XElement(xnServerName, "blank"), New XElement(xnPort, "blank"), New XElement(xnJobId, ""), New XElement(xnVersion, "1.0")))
        xEleminentRoot.Add(New XElement(xnBody, ""))

        'Get the values of the agent details.
        Dim agentNameElements = From xElement In xEleminentRoot.Descendants()
                                Where xElement.Name = "ServerName"
                                Select xElement
        ' The header was built with the placeholder "blank"; the first ServerName descendant is
        ' now given the real agent name, and Port is handled the same way below.
        agentNameElements(0).SetValue(agentName)

        Dim agentPortElements = From xElement In xEleminentRoot.Descendants()
                                Where xElement.Name = "Port"
                                Select xElement

        agentPortElements(0).SetValue(agentPortNo)

        ' Body starts empty and is filled with Job, FarmType, Scope, User and Settings children,
        ' in that order.
        Dim eleBody As XElement = xEleminentRoot.Elements(XName.Get("Body", "")).First
        eleBody.Add(New XElement(XName.Get("Job", ""), New XAttribute("Name", "")))
        eleBody.Add(New XElement(XName.Get("FarmType", ""), agentType))
        eleBody.Add(New XElement(XName.Get("Scope", ""), "Full"))
        eleBody.Add(New XElement(XName.Get("User", ""), "user"))

        Dim eleScope As XElement = eleBody.Elements(XName.Get("Scope", "")).First
        Dim eleJob As XElement = eleBody.Elements(XName.Get("Job", "")).First
        ' The Job element is created with an empty Name attribute, and the command text is set
        ' here, so the same body layout serves both the provision and re-provision calls.
        eleJob.Attribute(XName.Get("Name", "")).Value = CommandName
        eleScope.Value = "Full"
        eleBody.Add(New XElement(XName.Get("Settings", ""), "provision"))

        Dim xdDocument As New XDocument()
        xdDocument.Add(xEleminentRoot)


        Dim stream As Stream = New MemoryStream()
        Dim StrReadStream As StreamReader
        xdDocument.Save(stream)
        StrReadStream = New StreamReader(stream)
        Dim Content As String = StrReadStream.ReadToEnd()


        ' Saving leaves the stream positioned at its end, so it is rewound here so that
        ' ProcessMessage reads the whole document.
        stream.Position = 0

        Dim binding As New Core.Communication.Binding
        Try
          ' A failure to create the proxy or deliver the message is logged here, and execution
          ' still goes on to create the broadcast callback.
          binding.CreateProxy(agentName, agentPortNo).ProcessMessage(stream)
        Catch ex As Exception
          ErrorLog.ActiveErrorLogWriter.WriteToLog("Provision", "ProvisionMessage", ex.Message)
        End Try
        Dim Broadcastservice As New Core.Communication.BroadcastServiceCallback(ProvisionResetEvent)
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ProvisionManager", "AgentProvisioning", Thread.CurrentThread.ManagedThreadId)
      Catch ex As Exception
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ProvisionManager", "AgentProvisioning", ex.Message)
      End Try
      Cursor.Current = Cursors.Default
    End Sub

    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
      processStatusUpdater.MarqueeStyle = True
      processStatusUpdater.CanCancel = True
      processStatusUpdater.ShowProgressBar = False
      processStatusUpdater.OnProcessStatusUpdate("Provisioning agent...")
      ' Blocks the thread that raised ProcessStart until ProvisionResetEvent is signalled;
      ' AutoResetEvent resets itself after releasing one waiter.
      ProvisionResetEvent.WaitOne()
    End Sub

    ''' <summary>
    ''' Provides alternative for the DataGridView checkboxes commit in first click problem
    ''' Set EditMode to EditOnEnter in the DataGridView and add the handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dgvChecks_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)

      ' Uses exact type equality, so only columns whose runtime type is DataGridViewCheckBoxColumn
      ' itself commit at once; a subclass of it would not.
      If CType(sender, DataGridView).CurrentCell.OwningColumn.GetType.Equals(GetType(DataGridViewCheckBoxColumn)) Then
        CType(sender, DataGridView).CommitEdit(DataGridViewDataErrorContexts.Commit)
      End If

    End Sub
  End Class

End Namespace
