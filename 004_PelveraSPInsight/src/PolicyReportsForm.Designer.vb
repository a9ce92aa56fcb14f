<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PolicyReportsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.estimatedTime = New System.Windows.Forms.Label()
        Me.ElapsedTimeLabel = New System.Windows.Forms.Label()
        Me.TimeLabel = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.lblActionName = New System.Windows.Forms.Label()
        Me.lblActionLabel = New System.Windows.Forms.Label()
        Me.ActionPanel = New System.Windows.Forms.Panel()
        Me.btExpander = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdEndTask = New System.Windows.Forms.Button()
        Me.ExportProgress = New System.Windows.Forms.ProgressBar()
        Me.OverallProgress = New System.Windows.Forms.ProgressBar()
        Me.OverallPercentageLabel = New System.Windows.Forms.Label()
        Me.OverallProgressBarPanel = New System.Windows.Forms.Panel()
        Me.OverallProgressPanel = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.ContainerPanel = New System.Windows.Forms.Panel()
        Me.ElapsedTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout
        Me.Panel2.SuspendLayout
        Me.ActionPanel.SuspendLayout
        Me.OverallProgressBarPanel.SuspendLayout
        Me.OverallProgressPanel.SuspendLayout
        Me.Panel3.SuspendLayout
        Me.ContainerPanel.SuspendLayout
        Me.SuspendLayout
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 150)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(564, 42)
        Me.Panel1.TabIndex = 37
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.estimatedTime)
        Me.Panel2.Controls.Add(Me.ElapsedTimeLabel)
        Me.Panel2.Controls.Add(Me.TimeLabel)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(564, 42)
        Me.Panel2.TabIndex = 32
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.Location = New System.Drawing.Point(235, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 13)
        Me.Label2.TabIndex = 39
        Me.Label2.Text = "Time Remaining:"
        '
        'estimatedTime
        '
        Me.estimatedTime.AutoSize = true
        Me.estimatedTime.Location = New System.Drawing.Point(342, 10)
        Me.estimatedTime.Name = "estimatedTime"
        Me.estimatedTime.Size = New System.Drawing.Size(68, 13)
        Me.estimatedTime.TabIndex = 38
        Me.estimatedTime.Text = "Calculating..."
        '
        'ElapsedTimeLabel
        '
        Me.ElapsedTimeLabel.AutoSize = true
        Me.ElapsedTimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.ElapsedTimeLabel.Location = New System.Drawing.Point(4, 10)
        Me.ElapsedTimeLabel.Name = "ElapsedTimeLabel"
        Me.ElapsedTimeLabel.Size = New System.Drawing.Size(84, 13)
        Me.ElapsedTimeLabel.TabIndex = 37
        Me.ElapsedTimeLabel.Text = "Elapsed Time:"
        '
        'TimeLabel
        '
        Me.TimeLabel.AutoSize = true
        Me.TimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.TimeLabel.Location = New System.Drawing.Point(94, 10)
        Me.TimeLabel.Name = "TimeLabel"
        Me.TimeLabel.Size = New System.Drawing.Size(67, 13)
        Me.TimeLabel.TabIndex = 36
        Me.TimeLabel.Text = "00.00:00:00"
        '
        'lblStartTime
        '
        Me.lblStartTime.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblStartTime.Font = New System.Drawing.Font("Tahoma", 8.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblStartTime.Location = New System.Drawing.Point(0, 0)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(564, 23)
        Me.lblStartTime.TabIndex = 13
        Me.lblStartTime.Text = "Thursday, 10 December 2005"
        Me.lblStartTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblActionName
        '
        Me.lblActionName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblActionName.Location = New System.Drawing.Point(84, 0)
        Me.lblActionName.Name = "lblActionName"
        Me.lblActionName.Size = New System.Drawing.Size(470, 19)
        Me.lblActionName.TabIndex = 10
        Me.lblActionName.Text = "Loading..."
        '
        'lblActionLabel
        '
        Me.lblActionLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblActionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblActionLabel.Location = New System.Drawing.Point(0, 0)
        Me.lblActionLabel.Name = "lblActionLabel"
        Me.lblActionLabel.Size = New System.Drawing.Size(84, 19)
        Me.lblActionLabel.TabIndex = 9
        Me.lblActionLabel.Text = "Action:"
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.lblActionName)
        Me.ActionPanel.Controls.Add(Me.lblActionLabel)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ActionPanel.Location = New System.Drawing.Point(5, 5)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(554, 19)
        Me.ActionPanel.TabIndex = 9
        '
        'btExpander
        '
        Me.btExpander.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btExpander.Location = New System.Drawing.Point(0, 40)
        Me.btExpander.Name = "btExpander"
        Me.btExpander.Size = New System.Drawing.Size(83, 22)
        Me.btExpander.TabIndex = 28
        Me.btExpander.Text = "Show &details"
        Me.btExpander.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btExpander.UseVisualStyleBackColor = true
        '
        'Label3
        '
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(564, 19)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Overall Progress:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdEndTask
        '
        Me.cmdEndTask.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdEndTask.Enabled = false
        Me.cmdEndTask.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdEndTask.Location = New System.Drawing.Point(443, 40)
        Me.cmdEndTask.Name = "cmdEndTask"
        Me.cmdEndTask.Size = New System.Drawing.Size(83, 22)
        Me.cmdEndTask.TabIndex = 27
        Me.cmdEndTask.Text = "&End Task"
        '
        'ExportProgress
        '
        Me.ExportProgress.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ExportProgress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.ExportProgress.Location = New System.Drawing.Point(5, 31)
        Me.ExportProgress.Name = "ExportProgress"
        Me.ExportProgress.Size = New System.Drawing.Size(554, 15)
        Me.ExportProgress.TabIndex = 7
        '
        'OverallProgress
        '
        Me.OverallProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OverallProgress.Location = New System.Drawing.Point(0, 0)
        Me.OverallProgress.Name = "OverallProgress"
        Me.OverallProgress.Size = New System.Drawing.Size(564, 15)
        Me.OverallProgress.TabIndex = 47
        '
        'OverallPercentageLabel
        '
        Me.OverallPercentageLabel.AutoSize = true
        Me.OverallPercentageLabel.Dock = System.Windows.Forms.DockStyle.Right
        Me.OverallPercentageLabel.Location = New System.Drawing.Point(564, 0)
        Me.OverallPercentageLabel.Name = "OverallPercentageLabel"
        Me.OverallPercentageLabel.Size = New System.Drawing.Size(0, 13)
        Me.OverallPercentageLabel.TabIndex = 48
        '
        'OverallProgressBarPanel
        '
        Me.OverallProgressBarPanel.Controls.Add(Me.OverallProgress)
        Me.OverallProgressBarPanel.Controls.Add(Me.OverallPercentageLabel)
        Me.OverallProgressBarPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.OverallProgressBarPanel.Location = New System.Drawing.Point(0, 19)
        Me.OverallProgressBarPanel.Name = "OverallProgressBarPanel"
        Me.OverallProgressBarPanel.Size = New System.Drawing.Size(564, 15)
        Me.OverallProgressBarPanel.TabIndex = 50
        '
        'OverallProgressPanel
        '
        Me.OverallProgressPanel.Controls.Add(Me.OverallProgressBarPanel)
        Me.OverallProgressPanel.Controls.Add(Me.btExpander)
        Me.OverallProgressPanel.Controls.Add(Me.Label3)
        Me.OverallProgressPanel.Controls.Add(Me.cmdEndTask)
        Me.OverallProgressPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.OverallProgressPanel.Location = New System.Drawing.Point(0, 74)
        Me.OverallProgressPanel.Name = "OverallProgressPanel"
        Me.OverallProgressPanel.Size = New System.Drawing.Size(564, 65)
        Me.OverallProgressPanel.TabIndex = 50
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.OverallProgressPanel)
        Me.Panel3.Controls.Add(Me.ContainerPanel)
        Me.Panel3.Controls.Add(Me.lblStartTime)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(564, 143)
        Me.Panel3.TabIndex = 38
        '
        'ContainerPanel
        '
        Me.ContainerPanel.Controls.Add(Me.ActionPanel)
        Me.ContainerPanel.Controls.Add(Me.ExportProgress)
        Me.ContainerPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ContainerPanel.Location = New System.Drawing.Point(0, 23)
        Me.ContainerPanel.Name = "ContainerPanel"
        Me.ContainerPanel.Padding = New System.Windows.Forms.Padding(5)
        Me.ContainerPanel.Size = New System.Drawing.Size(564, 51)
        Me.ContainerPanel.TabIndex = 15
        '
        'ElapsedTimer
        '
        Me.ElapsedTimer.Enabled = true
        Me.ElapsedTimer.Interval = 1000
        '
        'PolicyReportsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(564, 192)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel3)
        Me.Name = "PolicyReportsForm"
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PolicyReportsForm"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.Panel1.ResumeLayout(false)
        Me.Panel2.ResumeLayout(false)
        Me.Panel2.PerformLayout
        Me.ActionPanel.ResumeLayout(false)
        Me.OverallProgressBarPanel.ResumeLayout(false)
        Me.OverallProgressBarPanel.PerformLayout
        Me.OverallProgressPanel.ResumeLayout(false)
        Me.Panel3.ResumeLayout(false)
        Me.ContainerPanel.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents estimatedTime As System.Windows.Forms.Label
    Friend WithEvents ElapsedTimeLabel As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents lblActionName As System.Windows.Forms.Label
    Friend WithEvents lblActionLabel As System.Windows.Forms.Label
    Friend WithEvents ActionPanel As System.Windows.Forms.Panel
    Friend WithEvents btExpander As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdEndTask As System.Windows.Forms.Button
    Friend WithEvents ExportProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents OverallProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents OverallPercentageLabel As System.Windows.Forms.Label
    Friend WithEvents OverallProgressBarPanel As System.Windows.Forms.Panel
    Friend WithEvents OverallProgressPanel As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents ContainerPanel As System.Windows.Forms.Panel
    Private WithEvents ElapsedTimer As System.Windows.Forms.Timer
End Class
