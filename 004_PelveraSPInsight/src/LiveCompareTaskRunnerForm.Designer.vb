<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LiveCompareTaskRunnerForm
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
        Me.MainPanel = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TimeLabel = New System.Windows.Forms.Label()
        Me.OverAllProgressValue = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdEndTask = New System.Windows.Forms.Button()
        Me.OverAllProgressBar = New System.Windows.Forms.ProgressBar()
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.RemainingPanel = New System.Windows.Forms.Panel()
        Me.RemainingLabel = New System.Windows.Forms.Label()
        Me.ItemsProcessed = New System.Windows.Forms.Panel()
        Me.ItemsProcessedLabel = New System.Windows.Forms.Label()
        Me.ItemsToProcessPanel = New System.Windows.Forms.Panel()
        Me.ItemToProcessLabel = New System.Windows.Forms.Label()
        Me.ProgressPanel = New System.Windows.Forms.Panel()
        Me.ProgressLabel = New System.Windows.Forms.Label()
        Me.SitePanel = New System.Windows.Forms.Panel()
        Me.SiteLabel = New System.Windows.Forms.Label()
        Me.Site2ItemsRemainingPanel = New System.Windows.Forms.Panel()
        Me.Site2ItemsRemaining = New System.Windows.Forms.Label()
        Me.Site1ItemsRemainingPanel = New System.Windows.Forms.Panel()
        Me.Site1ItemsRemaining = New System.Windows.Forms.Label()
        Me.Site2ItemProcessedPanel = New System.Windows.Forms.Panel()
        Me.Site2ItemsProcessedLabel = New System.Windows.Forms.Label()
        Me.Site1ItemProcessedPanel = New System.Windows.Forms.Panel()
        Me.Site1ItemsProcessedLabel = New System.Windows.Forms.Label()
        Me.Site2ItemToProcessPanel = New System.Windows.Forms.Panel()
        Me.Site2ItemsToProcessLabel = New System.Windows.Forms.Label()
        Me.Site1ItemToProcessPanel = New System.Windows.Forms.Panel()
        Me.Site1ItemsToProcessLabel = New System.Windows.Forms.Label()
        Me.Site2StatusPanel = New System.Windows.Forms.Panel()
        Me.Site2StatusLabel = New System.Windows.Forms.Label()
        Me.Site1StatusPanel = New System.Windows.Forms.Panel()
        Me.Site1StatusLabel = New System.Windows.Forms.Label()
        Me.StatusPanel = New System.Windows.Forms.Panel()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.Site2ValuePanel = New System.Windows.Forms.Panel()
        Me.Site2Value = New System.Windows.Forms.Label()
        Me.Site1ValuePanel = New System.Windows.Forms.Panel()
        Me.Site1Value = New System.Windows.Forms.Label()
        Me.Site1ProgressPanel = New System.Windows.Forms.Panel()
        Me.Site1ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Site2ProgressPanel = New System.Windows.Forms.Panel()
        Me.Site2ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.ElapsedTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MainPanel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ContentPanel.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.RemainingPanel.SuspendLayout()
        Me.ItemsProcessed.SuspendLayout()
        Me.ItemsToProcessPanel.SuspendLayout()
        Me.ProgressPanel.SuspendLayout()
        Me.SitePanel.SuspendLayout()
        Me.Site2ItemsRemainingPanel.SuspendLayout()
        Me.Site1ItemsRemainingPanel.SuspendLayout()
        Me.Site2ItemProcessedPanel.SuspendLayout()
        Me.Site1ItemProcessedPanel.SuspendLayout()
        Me.Site2ItemToProcessPanel.SuspendLayout()
        Me.Site1ItemToProcessPanel.SuspendLayout()
        Me.Site2StatusPanel.SuspendLayout()
        Me.Site1StatusPanel.SuspendLayout()
        Me.StatusPanel.SuspendLayout()
        Me.Site2ValuePanel.SuspendLayout()
        Me.Site1ValuePanel.SuspendLayout()
        Me.Site1ProgressPanel.SuspendLayout()
        Me.Site2ProgressPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainPanel
        '
        Me.MainPanel.Controls.Add(Me.Panel1)
        Me.MainPanel.Controls.Add(Me.ContentPanel)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(735, 430)
        Me.MainPanel.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.TimeLabel)
        Me.Panel1.Controls.Add(Me.OverAllProgressValue)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.cmdEndTask)
        Me.Panel1.Controls.Add(Me.OverAllProgressBar)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 350)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(735, 80)
        Me.Panel1.TabIndex = 1
        '
        'TimeLabel
        '
        Me.TimeLabel.AutoSize = True
        Me.TimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeLabel.Location = New System.Drawing.Point(9, 55)
        Me.TimeLabel.Name = "TimeLabel"
        Me.TimeLabel.Size = New System.Drawing.Size(67, 13)
        Me.TimeLabel.TabIndex = 40
        Me.TimeLabel.Text = "00.00:00:00"
        '
        'OverAllProgressValue
        '
        Me.OverAllProgressValue.AutoSize = True
        Me.OverAllProgressValue.BackColor = System.Drawing.SystemColors.Control
        Me.OverAllProgressValue.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OverAllProgressValue.Location = New System.Drawing.Point(687, 7)
        Me.OverAllProgressValue.Name = "OverAllProgressValue"
        Me.OverAllProgressValue.Size = New System.Drawing.Size(36, 13)
        Me.OverAllProgressValue.TabIndex = 2
        Me.OverAllProgressValue.Text = "100%"
        Me.OverAllProgressValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(672, 19)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Overall Progress:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdEndTask
        '
        Me.cmdEndTask.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdEndTask.Enabled = False
        Me.cmdEndTask.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdEndTask.Location = New System.Drawing.Point(639, 50)
        Me.cmdEndTask.Name = "cmdEndTask"
        Me.cmdEndTask.Size = New System.Drawing.Size(83, 22)
        Me.cmdEndTask.TabIndex = 28
        Me.cmdEndTask.Text = "&End Task"
        '
        'OverAllProgressBar
        '
        Me.OverAllProgressBar.Location = New System.Drawing.Point(11, 24)
        Me.OverAllProgressBar.Name = "OverAllProgressBar"
        Me.OverAllProgressBar.Size = New System.Drawing.Size(711, 20)
        Me.OverAllProgressBar.TabIndex = 0
        '
        'ContentPanel
        '
        Me.ContentPanel.Controls.Add(Me.TableLayoutPanel1)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ContentPanel.Location = New System.Drawing.Point(0, 0)
        Me.ContentPanel.Name = "ContentPanel"
        Me.ContentPanel.Size = New System.Drawing.Size(735, 350)
        Me.ContentPanel.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.RemainingPanel, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.ItemsProcessed, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.ItemsToProcessPanel, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.ProgressPanel, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.SitePanel, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2ItemsRemainingPanel, 2, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1ItemsRemainingPanel, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2ItemProcessedPanel, 2, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1ItemProcessedPanel, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2ItemToProcessPanel, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1ItemToProcessPanel, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2StatusPanel, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1StatusPanel, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.StatusPanel, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2ValuePanel, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1ValuePanel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Site1ProgressPanel, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Site2ProgressPanel, 2, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(11, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.429!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.50151!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(711, 332)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'RemainingPanel
        '
        Me.RemainingPanel.Controls.Add(Me.RemainingLabel)
        Me.RemainingPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RemainingPanel.Location = New System.Drawing.Point(4, 278)
        Me.RemainingPanel.Name = "RemainingPanel"
        Me.RemainingPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.RemainingPanel.Size = New System.Drawing.Size(144, 50)
        Me.RemainingPanel.TabIndex = 36
        '
        'RemainingLabel
        '
        Me.RemainingLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RemainingLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RemainingLabel.Location = New System.Drawing.Point(10, 10)
        Me.RemainingLabel.Name = "RemainingLabel"
        Me.RemainingLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 10)
        Me.RemainingLabel.Size = New System.Drawing.Size(124, 30)
        Me.RemainingLabel.TabIndex = 1
        Me.RemainingLabel.Text = "Remaining"
        Me.RemainingLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ItemsProcessed
        '
        Me.ItemsProcessed.Controls.Add(Me.ItemsProcessedLabel)
        Me.ItemsProcessed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemsProcessed.Location = New System.Drawing.Point(4, 223)
        Me.ItemsProcessed.Name = "ItemsProcessed"
        Me.ItemsProcessed.Padding = New System.Windows.Forms.Padding(10)
        Me.ItemsProcessed.Size = New System.Drawing.Size(144, 48)
        Me.ItemsProcessed.TabIndex = 35
        '
        'ItemsProcessedLabel
        '
        Me.ItemsProcessedLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemsProcessedLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ItemsProcessedLabel.Location = New System.Drawing.Point(10, 10)
        Me.ItemsProcessedLabel.Name = "ItemsProcessedLabel"
        Me.ItemsProcessedLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 10)
        Me.ItemsProcessedLabel.Size = New System.Drawing.Size(124, 28)
        Me.ItemsProcessedLabel.TabIndex = 1
        Me.ItemsProcessedLabel.Text = "Items Processed"
        Me.ItemsProcessedLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ItemsToProcessPanel
        '
        Me.ItemsToProcessPanel.Controls.Add(Me.ItemToProcessLabel)
        Me.ItemsToProcessPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemsToProcessPanel.Location = New System.Drawing.Point(4, 168)
        Me.ItemsToProcessPanel.Name = "ItemsToProcessPanel"
        Me.ItemsToProcessPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.ItemsToProcessPanel.Size = New System.Drawing.Size(144, 48)
        Me.ItemsToProcessPanel.TabIndex = 34
        '
        'ItemToProcessLabel
        '
        Me.ItemToProcessLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemToProcessLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ItemToProcessLabel.Location = New System.Drawing.Point(10, 10)
        Me.ItemToProcessLabel.Name = "ItemToProcessLabel"
        Me.ItemToProcessLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 7)
        Me.ItemToProcessLabel.Size = New System.Drawing.Size(124, 28)
        Me.ItemToProcessLabel.TabIndex = 1
        Me.ItemToProcessLabel.Text = "Items to process"
        Me.ItemToProcessLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressPanel
        '
        Me.ProgressPanel.Controls.Add(Me.ProgressLabel)
        Me.ProgressPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProgressPanel.Location = New System.Drawing.Point(4, 120)
        Me.ProgressPanel.Name = "ProgressPanel"
        Me.ProgressPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.ProgressPanel.Size = New System.Drawing.Size(144, 41)
        Me.ProgressPanel.TabIndex = 33
        '
        'ProgressLabel
        '
        Me.ProgressLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProgressLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProgressLabel.Location = New System.Drawing.Point(10, 10)
        Me.ProgressLabel.Name = "ProgressLabel"
        Me.ProgressLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 5)
        Me.ProgressLabel.Size = New System.Drawing.Size(124, 21)
        Me.ProgressLabel.TabIndex = 1
        Me.ProgressLabel.Text = "Progress"
        Me.ProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SitePanel
        '
        Me.SitePanel.Controls.Add(Me.SiteLabel)
        Me.SitePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SitePanel.Location = New System.Drawing.Point(4, 4)
        Me.SitePanel.Name = "SitePanel"
        Me.SitePanel.Padding = New System.Windows.Forms.Padding(10)
        Me.SitePanel.Size = New System.Drawing.Size(144, 48)
        Me.SitePanel.TabIndex = 32
        '
        'SiteLabel
        '
        Me.SiteLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SiteLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SiteLabel.Location = New System.Drawing.Point(10, 10)
        Me.SiteLabel.Name = "SiteLabel"
        Me.SiteLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.SiteLabel.Size = New System.Drawing.Size(124, 28)
        Me.SiteLabel.TabIndex = 1
        Me.SiteLabel.Text = "Site"
        Me.SiteLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Site2ItemsRemainingPanel
        '
        Me.Site2ItemsRemainingPanel.Controls.Add(Me.Site2ItemsRemaining)
        Me.Site2ItemsRemainingPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemsRemainingPanel.Location = New System.Drawing.Point(434, 278)
        Me.Site2ItemsRemainingPanel.Name = "Site2ItemsRemainingPanel"
        Me.Site2ItemsRemainingPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site2ItemsRemainingPanel.Size = New System.Drawing.Size(273, 50)
        Me.Site2ItemsRemainingPanel.TabIndex = 31
        '
        'Site2ItemsRemaining
        '
        Me.Site2ItemsRemaining.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemsRemaining.Location = New System.Drawing.Point(10, 10)
        Me.Site2ItemsRemaining.Name = "Site2ItemsRemaining"
        Me.Site2ItemsRemaining.Size = New System.Drawing.Size(253, 30)
        Me.Site2ItemsRemaining.TabIndex = 2
        Me.Site2ItemsRemaining.Text = "Remaining"
        '
        'Site1ItemsRemainingPanel
        '
        Me.Site1ItemsRemainingPanel.Controls.Add(Me.Site1ItemsRemaining)
        Me.Site1ItemsRemainingPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemsRemainingPanel.Location = New System.Drawing.Point(155, 278)
        Me.Site1ItemsRemainingPanel.Name = "Site1ItemsRemainingPanel"
        Me.Site1ItemsRemainingPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site1ItemsRemainingPanel.Size = New System.Drawing.Size(272, 50)
        Me.Site1ItemsRemainingPanel.TabIndex = 30
        '
        'Site1ItemsRemaining
        '
        Me.Site1ItemsRemaining.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemsRemaining.Location = New System.Drawing.Point(10, 10)
        Me.Site1ItemsRemaining.Name = "Site1ItemsRemaining"
        Me.Site1ItemsRemaining.Size = New System.Drawing.Size(252, 30)
        Me.Site1ItemsRemaining.TabIndex = 2
        Me.Site1ItemsRemaining.Text = "Remaining"
        '
        'Site2ItemProcessedPanel
        '
        Me.Site2ItemProcessedPanel.Controls.Add(Me.Site2ItemsProcessedLabel)
        Me.Site2ItemProcessedPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemProcessedPanel.Location = New System.Drawing.Point(434, 223)
        Me.Site2ItemProcessedPanel.Name = "Site2ItemProcessedPanel"
        Me.Site2ItemProcessedPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site2ItemProcessedPanel.Size = New System.Drawing.Size(273, 48)
        Me.Site2ItemProcessedPanel.TabIndex = 29
        '
        'Site2ItemsProcessedLabel
        '
        Me.Site2ItemsProcessedLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemsProcessedLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site2ItemsProcessedLabel.Name = "Site2ItemsProcessedLabel"
        Me.Site2ItemsProcessedLabel.Size = New System.Drawing.Size(253, 28)
        Me.Site2ItemsProcessedLabel.TabIndex = 2
        Me.Site2ItemsProcessedLabel.Text = "Items  Processed"
        '
        'Site1ItemProcessedPanel
        '
        Me.Site1ItemProcessedPanel.Controls.Add(Me.Site1ItemsProcessedLabel)
        Me.Site1ItemProcessedPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemProcessedPanel.Location = New System.Drawing.Point(155, 223)
        Me.Site1ItemProcessedPanel.Name = "Site1ItemProcessedPanel"
        Me.Site1ItemProcessedPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site1ItemProcessedPanel.Size = New System.Drawing.Size(272, 48)
        Me.Site1ItemProcessedPanel.TabIndex = 28
        '
        'Site1ItemsProcessedLabel
        '
        Me.Site1ItemsProcessedLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemsProcessedLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site1ItemsProcessedLabel.Name = "Site1ItemsProcessedLabel"
        Me.Site1ItemsProcessedLabel.Size = New System.Drawing.Size(252, 28)
        Me.Site1ItemsProcessedLabel.TabIndex = 2
        Me.Site1ItemsProcessedLabel.Text = "Items  Processed"
        '
        'Site2ItemToProcessPanel
        '
        Me.Site2ItemToProcessPanel.Controls.Add(Me.Site2ItemsToProcessLabel)
        Me.Site2ItemToProcessPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemToProcessPanel.Location = New System.Drawing.Point(434, 168)
        Me.Site2ItemToProcessPanel.Name = "Site2ItemToProcessPanel"
        Me.Site2ItemToProcessPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site2ItemToProcessPanel.Size = New System.Drawing.Size(273, 48)
        Me.Site2ItemToProcessPanel.TabIndex = 23
        '
        'Site2ItemsToProcessLabel
        '
        Me.Site2ItemsToProcessLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ItemsToProcessLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site2ItemsToProcessLabel.Name = "Site2ItemsToProcessLabel"
        Me.Site2ItemsToProcessLabel.Size = New System.Drawing.Size(253, 28)
        Me.Site2ItemsToProcessLabel.TabIndex = 2
        Me.Site2ItemsToProcessLabel.Text = "Items to Process"
        '
        'Site1ItemToProcessPanel
        '
        Me.Site1ItemToProcessPanel.Controls.Add(Me.Site1ItemsToProcessLabel)
        Me.Site1ItemToProcessPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemToProcessPanel.Location = New System.Drawing.Point(155, 168)
        Me.Site1ItemToProcessPanel.Name = "Site1ItemToProcessPanel"
        Me.Site1ItemToProcessPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site1ItemToProcessPanel.Size = New System.Drawing.Size(272, 48)
        Me.Site1ItemToProcessPanel.TabIndex = 22
        '
        'Site1ItemsToProcessLabel
        '
        Me.Site1ItemsToProcessLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ItemsToProcessLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site1ItemsToProcessLabel.Name = "Site1ItemsToProcessLabel"
        Me.Site1ItemsToProcessLabel.Size = New System.Drawing.Size(252, 28)
        Me.Site1ItemsToProcessLabel.TabIndex = 1
        Me.Site1ItemsToProcessLabel.Text = "Items to Process"
        '
        'Site2StatusPanel
        '
        Me.Site2StatusPanel.Controls.Add(Me.Site2StatusLabel)
        Me.Site2StatusPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2StatusPanel.Location = New System.Drawing.Point(434, 59)
        Me.Site2StatusPanel.Name = "Site2StatusPanel"
        Me.Site2StatusPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site2StatusPanel.Size = New System.Drawing.Size(273, 54)
        Me.Site2StatusPanel.TabIndex = 7
        '
        'Site2StatusLabel
        '
        Me.Site2StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2StatusLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site2StatusLabel.Name = "Site2StatusLabel"
        Me.Site2StatusLabel.Size = New System.Drawing.Size(253, 34)
        Me.Site2StatusLabel.TabIndex = 1
        Me.Site2StatusLabel.Text = "Status"
        '
        'Site1StatusPanel
        '
        Me.Site1StatusPanel.Controls.Add(Me.Site1StatusLabel)
        Me.Site1StatusPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1StatusPanel.Location = New System.Drawing.Point(155, 59)
        Me.Site1StatusPanel.Name = "Site1StatusPanel"
        Me.Site1StatusPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site1StatusPanel.Size = New System.Drawing.Size(272, 54)
        Me.Site1StatusPanel.TabIndex = 6
        '
        'Site1StatusLabel
        '
        Me.Site1StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1StatusLabel.Location = New System.Drawing.Point(10, 10)
        Me.Site1StatusLabel.Name = "Site1StatusLabel"
        Me.Site1StatusLabel.Size = New System.Drawing.Size(252, 34)
        Me.Site1StatusLabel.TabIndex = 0
        Me.Site1StatusLabel.Text = "Status"
        '
        'StatusPanel
        '
        Me.StatusPanel.Controls.Add(Me.StatusLabel)
        Me.StatusPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusPanel.Location = New System.Drawing.Point(4, 59)
        Me.StatusPanel.Name = "StatusPanel"
        Me.StatusPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.StatusPanel.Size = New System.Drawing.Size(144, 54)
        Me.StatusPanel.TabIndex = 5
        '
        'StatusLabel
        '
        Me.StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusLabel.Location = New System.Drawing.Point(10, 10)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Padding = New System.Windows.Forms.Padding(20, 0, 0, 7)
        Me.StatusLabel.Size = New System.Drawing.Size(124, 34)
        Me.StatusLabel.TabIndex = 1
        Me.StatusLabel.Text = "Status "
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Site2ValuePanel
        '
        Me.Site2ValuePanel.Controls.Add(Me.Site2Value)
        Me.Site2ValuePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ValuePanel.Location = New System.Drawing.Point(434, 4)
        Me.Site2ValuePanel.Name = "Site2ValuePanel"
        Me.Site2ValuePanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site2ValuePanel.Size = New System.Drawing.Size(273, 48)
        Me.Site2ValuePanel.TabIndex = 4
        '
        'Site2Value
        '
        Me.Site2Value.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2Value.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Site2Value.Location = New System.Drawing.Point(10, 10)
        Me.Site2Value.Name = "Site2Value"
        Me.Site2Value.Size = New System.Drawing.Size(253, 28)
        Me.Site2Value.TabIndex = 3
        Me.Site2Value.Text = "Site2"
        Me.Site2Value.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Site1ValuePanel
        '
        Me.Site1ValuePanel.Controls.Add(Me.Site1Value)
        Me.Site1ValuePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ValuePanel.Location = New System.Drawing.Point(155, 4)
        Me.Site1ValuePanel.Name = "Site1ValuePanel"
        Me.Site1ValuePanel.Padding = New System.Windows.Forms.Padding(10)
        Me.Site1ValuePanel.Size = New System.Drawing.Size(272, 48)
        Me.Site1ValuePanel.TabIndex = 3
        '
        'Site1Value
        '
        Me.Site1Value.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1Value.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Site1Value.Location = New System.Drawing.Point(10, 10)
        Me.Site1Value.Name = "Site1Value"
        Me.Site1Value.Size = New System.Drawing.Size(252, 28)
        Me.Site1Value.TabIndex = 2
        Me.Site1Value.Text = "Site1"
        Me.Site1Value.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Site1ProgressPanel
        '
        Me.Site1ProgressPanel.Controls.Add(Me.Site1ProgressBar)
        Me.Site1ProgressPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site1ProgressPanel.Location = New System.Drawing.Point(155, 120)
        Me.Site1ProgressPanel.Name = "Site1ProgressPanel"
        Me.Site1ProgressPanel.Padding = New System.Windows.Forms.Padding(13, 10, 10, 10)
        Me.Site1ProgressPanel.Size = New System.Drawing.Size(272, 41)
        Me.Site1ProgressPanel.TabIndex = 18
        '
        'Site1ProgressBar
        '
        Me.Site1ProgressBar.BackColor = System.Drawing.SystemColors.Window
        Me.Site1ProgressBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.Site1ProgressBar.Location = New System.Drawing.Point(13, 10)
        Me.Site1ProgressBar.Name = "Site1ProgressBar"
        Me.Site1ProgressBar.Size = New System.Drawing.Size(249, 15)
        Me.Site1ProgressBar.TabIndex = 4
        '
        'Site2ProgressPanel
        '
        Me.Site2ProgressPanel.Controls.Add(Me.Site2ProgressBar)
        Me.Site2ProgressPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Site2ProgressPanel.Location = New System.Drawing.Point(434, 120)
        Me.Site2ProgressPanel.Name = "Site2ProgressPanel"
        Me.Site2ProgressPanel.Padding = New System.Windows.Forms.Padding(13, 10, 10, 10)
        Me.Site2ProgressPanel.Size = New System.Drawing.Size(273, 41)
        Me.Site2ProgressPanel.TabIndex = 19
        '
        'Site2ProgressBar
        '
        Me.Site2ProgressBar.BackColor = System.Drawing.SystemColors.Window
        Me.Site2ProgressBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.Site2ProgressBar.Location = New System.Drawing.Point(13, 10)
        Me.Site2ProgressBar.Name = "Site2ProgressBar"
        Me.Site2ProgressBar.Size = New System.Drawing.Size(250, 15)
        Me.Site2ProgressBar.TabIndex = 6
        '
        'ElapsedTimer
        '
        Me.ElapsedTimer.Enabled = True
        Me.ElapsedTimer.Interval = 1000
        '
        'LiveCompareTaskRunnerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(735, 430)
        Me.Controls.Add(Me.MainPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "LiveCompareTaskRunnerForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GenC2 -Live Compare Task Status "
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.MainPanel.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ContentPanel.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.RemainingPanel.ResumeLayout(False)
        Me.ItemsProcessed.ResumeLayout(False)
        Me.ItemsToProcessPanel.ResumeLayout(False)
        Me.ProgressPanel.ResumeLayout(False)
        Me.SitePanel.ResumeLayout(False)
        Me.Site2ItemsRemainingPanel.ResumeLayout(False)
        Me.Site1ItemsRemainingPanel.ResumeLayout(False)
        Me.Site2ItemProcessedPanel.ResumeLayout(False)
        Me.Site1ItemProcessedPanel.ResumeLayout(False)
        Me.Site2ItemToProcessPanel.ResumeLayout(False)
        Me.Site1ItemToProcessPanel.ResumeLayout(False)
        Me.Site2StatusPanel.ResumeLayout(False)
        Me.Site1StatusPanel.ResumeLayout(False)
        Me.StatusPanel.ResumeLayout(False)
        Me.Site2ValuePanel.ResumeLayout(False)
        Me.Site1ValuePanel.ResumeLayout(False)
        Me.Site1ProgressPanel.ResumeLayout(False)
        Me.Site2ProgressPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Site2StatusPanel As System.Windows.Forms.Panel
    Friend WithEvents Site1StatusPanel As System.Windows.Forms.Panel
    Friend WithEvents StatusPanel As System.Windows.Forms.Panel
    Friend WithEvents Site2ValuePanel As System.Windows.Forms.Panel
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents Site1StatusLabel As System.Windows.Forms.Label
    Friend WithEvents OverAllProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents OverAllProgressValue As System.Windows.Forms.Label
    Friend WithEvents cmdEndTask As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Private WithEvents ElapsedTimer As System.Windows.Forms.Timer
    Friend WithEvents Site1ProgressPanel As System.Windows.Forms.Panel
    Friend WithEvents Site1ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Site2ProgressPanel As System.Windows.Forms.Panel
    Friend WithEvents Site2ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Site1ItemToProcessPanel As System.Windows.Forms.Panel
    Friend WithEvents Site1ItemsToProcessLabel As System.Windows.Forms.Label
    Friend WithEvents Site2ItemToProcessPanel As System.Windows.Forms.Panel
    Friend WithEvents Site2ItemsToProcessLabel As System.Windows.Forms.Label
    Friend WithEvents Site1ItemProcessedPanel As System.Windows.Forms.Panel
    Friend WithEvents Site1ItemsProcessedLabel As System.Windows.Forms.Label
    Friend WithEvents Site2ItemProcessedPanel As System.Windows.Forms.Panel
    Friend WithEvents Site2ItemsProcessedLabel As System.Windows.Forms.Label
    Friend WithEvents Site1ItemsRemainingPanel As System.Windows.Forms.Panel
    Friend WithEvents Site1ItemsRemaining As System.Windows.Forms.Label
    Friend WithEvents Site2ItemsRemainingPanel As System.Windows.Forms.Panel
    Friend WithEvents Site2ItemsRemaining As System.Windows.Forms.Label
    Friend WithEvents ItemsProcessed As System.Windows.Forms.Panel
    Friend WithEvents ItemsProcessedLabel As System.Windows.Forms.Label
    Friend WithEvents ItemsToProcessPanel As System.Windows.Forms.Panel
    Friend WithEvents ItemToProcessLabel As System.Windows.Forms.Label
    Friend WithEvents ProgressPanel As System.Windows.Forms.Panel
    Friend WithEvents ProgressLabel As System.Windows.Forms.Label
    Friend WithEvents SitePanel As System.Windows.Forms.Panel
    Friend WithEvents SiteLabel As System.Windows.Forms.Label
    Friend WithEvents RemainingPanel As System.Windows.Forms.Panel
    Friend WithEvents RemainingLabel As System.Windows.Forms.Label
    Friend WithEvents Site1ValuePanel As System.Windows.Forms.Panel
    Friend WithEvents Site2Value As System.Windows.Forms.Label
    Friend WithEvents Site1Value As System.Windows.Forms.Label
    Friend WithEvents Site2StatusLabel As System.Windows.Forms.Label

End Class
