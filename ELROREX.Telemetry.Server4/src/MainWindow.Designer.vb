<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWindow))
        Me.LBL_scs_status = New System.Windows.Forms.Label()
        Me.CMD_scs_reinstall = New System.Windows.Forms.Button()
        Me.NI_telemetry = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CMD_close = New System.Windows.Forms.ToolStripMenuItem()
        Me.CMD_scs_uninstall = New System.Windows.Forms.Button()
        Me.TIM_refresh = New System.Windows.Forms.Timer(Me.components)
        Me.LBL_branding = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LV_IPs = New System.Windows.Forms.ListView()
        Me.GB_SCS = New System.Windows.Forms.GroupBox()
        Me.GB_OMSI = New System.Windows.Forms.GroupBox()
        Me.LBL_omsi_state = New System.Windows.Forms.Label()
        Me.CMD_omsi_reinstall = New System.Windows.Forms.Button()
        Me.CMD_omsi_uninstall = New System.Windows.Forms.Button()
        Me.GB_MSFS = New System.Windows.Forms.GroupBox()
        Me.LBL_MSFS_state = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GB_SCS.SuspendLayout()
        Me.GB_OMSI.SuspendLayout()
        Me.GB_MSFS.SuspendLayout()
        Me.SuspendLayout()
        '
        'LBL_scs_status
        '
        resources.ApplyResources(Me.LBL_scs_status, "LBL_scs_status")
        Me.LBL_scs_status.Name = "LBL_scs_status"
        '
        'CMD_scs_reinstall
        '
        resources.ApplyResources(Me.CMD_scs_reinstall, "CMD_scs_reinstall")
        Me.CMD_scs_reinstall.BackColor = System.Drawing.Color.FromArgb(CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer))
        Me.CMD_scs_reinstall.ForeColor = System.Drawing.Color.White
        Me.CMD_scs_reinstall.Name = "CMD_scs_reinstall"
        Me.CMD_scs_reinstall.UseVisualStyleBackColor = False
        '
        'NI_telemetry
        '
        Me.NI_telemetry.ContextMenuStrip = Me.ContextMenuStrip1
        resources.ApplyResources(Me.NI_telemetry, "NI_telemetry")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMD_close})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'CMD_close
        '
        Me.CMD_close.Name = "CMD_close"
        resources.ApplyResources(Me.CMD_close, "CMD_close")
        '
        'CMD_scs_uninstall
        '
        resources.ApplyResources(Me.CMD_scs_uninstall, "CMD_scs_uninstall")
        Me.CMD_scs_uninstall.BackColor = System.Drawing.Color.FromArgb(CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer))
        Me.CMD_scs_uninstall.ForeColor = System.Drawing.Color.White
        Me.CMD_scs_uninstall.Name = "CMD_scs_uninstall"
        Me.CMD_scs_uninstall.UseVisualStyleBackColor = False
        '
        'TIM_refresh
        '
        Me.TIM_refresh.Interval = 5000
        '
        'LBL_branding
        '
        resources.ApplyResources(Me.LBL_branding, "LBL_branding")
        Me.LBL_branding.ForeColor = System.Drawing.Color.White
        Me.LBL_branding.Name = "LBL_branding"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LV_IPs)
        Me.GroupBox1.ForeColor = System.Drawing.Color.White
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'LV_IPs
        '
        Me.LV_IPs.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(28, Byte), Integer), CType(CType(28, Byte), Integer))
        Me.LV_IPs.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.LV_IPs, "LV_IPs")
        Me.LV_IPs.ForeColor = System.Drawing.Color.White
        Me.LV_IPs.HideSelection = False
        Me.LV_IPs.Name = "LV_IPs"
        Me.LV_IPs.ShowItemToolTips = True
        Me.LV_IPs.UseCompatibleStateImageBehavior = False
        Me.LV_IPs.View = System.Windows.Forms.View.SmallIcon
        '
        'GB_SCS
        '
        Me.GB_SCS.Controls.Add(Me.LBL_scs_status)
        Me.GB_SCS.Controls.Add(Me.CMD_scs_reinstall)
        Me.GB_SCS.Controls.Add(Me.CMD_scs_uninstall)
        Me.GB_SCS.ForeColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.GB_SCS, "GB_SCS")
        Me.GB_SCS.Name = "GB_SCS"
        Me.GB_SCS.TabStop = False
        '
        'GB_OMSI
        '
        Me.GB_OMSI.Controls.Add(Me.LBL_omsi_state)
        Me.GB_OMSI.Controls.Add(Me.CMD_omsi_reinstall)
        Me.GB_OMSI.Controls.Add(Me.CMD_omsi_uninstall)
        Me.GB_OMSI.ForeColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.GB_OMSI, "GB_OMSI")
        Me.GB_OMSI.Name = "GB_OMSI"
        Me.GB_OMSI.TabStop = False
        '
        'LBL_omsi_state
        '
        resources.ApplyResources(Me.LBL_omsi_state, "LBL_omsi_state")
        Me.LBL_omsi_state.Name = "LBL_omsi_state"
        '
        'CMD_omsi_reinstall
        '
        resources.ApplyResources(Me.CMD_omsi_reinstall, "CMD_omsi_reinstall")
        Me.CMD_omsi_reinstall.BackColor = System.Drawing.Color.FromArgb(CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer))
        Me.CMD_omsi_reinstall.ForeColor = System.Drawing.Color.White
        Me.CMD_omsi_reinstall.Name = "CMD_omsi_reinstall"
        Me.CMD_omsi_reinstall.UseVisualStyleBackColor = False
        '
        'CMD_omsi_uninstall
        '
        resources.ApplyResources(Me.CMD_omsi_uninstall, "CMD_omsi_uninstall")
        Me.CMD_omsi_uninstall.BackColor = System.Drawing.Color.FromArgb(CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer), CType(CType(56, Byte), Integer))
        Me.CMD_omsi_uninstall.ForeColor = System.Drawing.Color.White
        Me.CMD_omsi_uninstall.Name = "CMD_omsi_uninstall"
        Me.CMD_omsi_uninstall.UseVisualStyleBackColor = False
        '
        'GB_MSFS
        '
        Me.GB_MSFS.Controls.Add(Me.LBL_MSFS_state)
        Me.GB_MSFS.ForeColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.GB_MSFS, "GB_MSFS")
        Me.GB_MSFS.Name = "GB_MSFS"
        Me.GB_MSFS.TabStop = False
        '
        'LBL_MSFS_state
        '
        resources.ApplyResources(Me.LBL_MSFS_state, "LBL_MSFS_state")
        Me.LBL_MSFS_state.Name = "LBL_MSFS_state"
        '
        'MainWindow
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(28, Byte), Integer), CType(CType(28, Byte), Integer), CType(CType(28, Byte), Integer))
        Me.Controls.Add(Me.LBL_branding)
        Me.Controls.Add(Me.GB_MSFS)
        Me.Controls.Add(Me.GB_OMSI)
        Me.Controls.Add(Me.GB_SCS)
        Me.Controls.Add(Me.GroupBox1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainWindow"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GB_SCS.ResumeLayout(False)
        Me.GB_OMSI.ResumeLayout(False)
        Me.GB_MSFS.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LBL_scs_status As Label
    Friend WithEvents CMD_scs_reinstall As Button
    Friend WithEvents NI_telemetry As NotifyIcon
    Friend WithEvents CMD_scs_uninstall As Button
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents CMD_close As ToolStripMenuItem
    Friend WithEvents TIM_refresh As Timer
    Friend WithEvents LBL_branding As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GB_SCS As GroupBox
    Friend WithEvents GB_OMSI As GroupBox
    Friend WithEvents LBL_omsi_state As Label
    Friend WithEvents CMD_omsi_reinstall As Button
    Friend WithEvents CMD_omsi_uninstall As Button
    Friend WithEvents GB_MSFS As GroupBox
    Friend WithEvents LBL_MSFS_state As Label
    Friend WithEvents LV_IPs As ListView
End Class
