Namespace UninstallWizard.Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CleanupOptionsView
    Inherits Pelvera.Office.Application.UI.FormView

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
        Me.CleanupWorkerFilesOption = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UninstallProductOption = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CleanupWorkerFilesOption
        '
        Me.CleanupWorkerFilesOption.AutoSize = True
        Me.CleanupWorkerFilesOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CleanupWorkerFilesOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CleanupWorkerFilesOption.Location = New System.Drawing.Point(15, 3)
        Me.CleanupWorkerFilesOption.Name = "CleanupWorkerFilesOption"
        Me.CleanupWorkerFilesOption.Size = New System.Drawing.Size(185, 18)
        Me.CleanupWorkerFilesOption.TabIndex = 0
        Me.CleanupWorkerFilesOption.Text = "Cleanup all Application files"
        Me.CleanupWorkerFilesOption.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Location = New System.Drawing.Point(31, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(497, 31)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Remove all application files from the machine."
        '
        'UninstallProductOption
        '
        Me.UninstallProductOption.AutoSize = True
        Me.UninstallProductOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UninstallProductOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UninstallProductOption.Location = New System.Drawing.Point(15, 74)
        Me.UninstallProductOption.Name = "UninstallProductOption"
        Me.UninstallProductOption.Size = New System.Drawing.Size(348, 18)
        Me.UninstallProductOption.TabIndex = 6
        Me.UninstallProductOption.Text = "Uninstall Dockit SharePoint Manager Service application"
        Me.UninstallProductOption.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label2.Location = New System.Drawing.Point(31, 94)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(361, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Uninstall Dockit SharePoint Manager Service application from the machine."
        '
        'CleanupOptionsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.UninstallProductOption)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CleanupWorkerFilesOption)
        Me.Controls.Add(Me.Label1)
        Me.Description = "Cleaning up the information based on your selection"
        Me.Name = "CleanupOptionsView"
        Me.Size = New System.Drawing.Size(582, 247)
        Me.Title = "Cleanup Options"
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CleanupWorkerFilesOption As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UninstallProductOption As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
End Namespace
