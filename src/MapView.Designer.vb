<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MapView))
        Me.panelMsg = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.menuDemand = New System.Windows.Forms.ContextMenu()
        Me.mnuWMS_GetMapMasterMap = New System.Windows.Forms.MenuItem()
        Me.mnuWMS_GetMapAerial = New System.Windows.Forms.MenuItem()
        Me.mnuWMS_GoogleHybrid = New System.Windows.Forms.MenuItem()
        Me.mnuWMS_GoogleStreetMap = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuWMSCancel = New System.Windows.Forms.MenuItem()
        Me.mnuWMSExtents = New System.Windows.Forms.MenuItem()
        Me.CEPlan1 = New AxCEPLAN1Lib.AxCePlan1()
        Me.panelMsg.SuspendLayout()
        CType(Me.CEPlan1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'panelMsg
        '
        Me.panelMsg.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.panelMsg.Controls.Add(Me.lblMsg)
        Me.panelMsg.Location = New System.Drawing.Point(396, 6)
        Me.panelMsg.Name = "panelMsg"
        Me.panelMsg.Size = New System.Drawing.Size(108, 19)
        Me.panelMsg.TabIndex = 3
        Me.panelMsg.Visible = False
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.Location = New System.Drawing.Point(0, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(100, 15)
        Me.lblMsg.TabIndex = 0
        Me.lblMsg.Text = "StatusMsg"
        '
        'menuDemand
        '
        Me.menuDemand.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuWMS_GetMapMasterMap, Me.mnuWMS_GetMapAerial, Me.mnuWMS_GoogleHybrid, Me.mnuWMS_GoogleStreetMap, Me.MenuItem2, Me.mnuWMSCancel, Me.mnuWMSExtents})
        '
        'mnuWMS_GetMapMasterMap
        '
        Me.mnuWMS_GetMapMasterMap.Index = 0
        Me.mnuWMS_GetMapMasterMap.Text = "GetMapping MasterMap"
        '
        'mnuWMS_GetMapAerial
        '
        Me.mnuWMS_GetMapAerial.Index = 1
        Me.mnuWMS_GetMapAerial.Text = "GetMapping Aerial"
        '
        'mnuWMS_GoogleHybrid
        '
        Me.mnuWMS_GoogleHybrid.Index = 2
        Me.mnuWMS_GoogleHybrid.Text = "Google Hybrid"
        '
        'mnuWMS_GoogleStreetMap
        '
        Me.mnuWMS_GoogleStreetMap.Index = 3
        Me.mnuWMS_GoogleStreetMap.Text = "Google StreetMap"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 4
        Me.MenuItem2.Text = "-"
        '
        'mnuWMSCancel
        '
        Me.mnuWMSCancel.Index = 5
        Me.mnuWMSCancel.Text = "Cancel"
        '
        'mnuWMSExtents
        '
        Me.mnuWMSExtents.Index = 6
        Me.mnuWMSExtents.Text = "Optimum Demand Extents"
        '
        'CEPlan1
        '
        Me.CEPlan1.Enabled = True
        Me.CEPlan1.Location = New System.Drawing.Point(0, 0)
        Me.CEPlan1.Name = "CEPlan1"
        Me.CEPlan1.OcxState = CType(resources.GetObject("CEPlan1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.CEPlan1.Size = New System.Drawing.Size(125, 112)
        Me.CEPlan1.TabIndex = 4
        '
        'MapView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.panelMsg)
        Me.Controls.Add(Me.CEPlan1)
        Me.Name = "MapView"
        Me.Size = New System.Drawing.Size(512, 240)
        Me.panelMsg.ResumeLayout(False)
        CType(Me.CEPlan1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panelMsg As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents menuDemand As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuWMS_GetMapMasterMap As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GetMapAerial As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GoogleHybrid As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GoogleStreetMap As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMSCancel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMSExtents As System.Windows.Forms.MenuItem
    Friend WithEvents CEPlan1 As AxCEPLAN1Lib.AxCePlan1

End Class
