<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnLoadDEM = New System.Windows.Forms.Button
        Me.btnCreatePoints = New System.Windows.Forms.Button
        Me.btnLoadOutlets = New System.Windows.Forms.Button
        Me.btnTry = New System.Windows.Forms.Button
        Me.AxMap1 = New AxMapWinGIS.AxMap
        Me.Button1 = New System.Windows.Forms.Button
        Me.ReadLAS = New System.Windows.Forms.Button
        CType(Me.AxMap1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnLoadDEM
        '
        Me.btnLoadDEM.Location = New System.Drawing.Point(12, 12)
        Me.btnLoadDEM.Name = "btnLoadDEM"
        Me.btnLoadDEM.Size = New System.Drawing.Size(75, 23)
        Me.btnLoadDEM.TabIndex = 1
        Me.btnLoadDEM.Text = "Load DEM"
        Me.btnLoadDEM.UseVisualStyleBackColor = True
        '
        'btnCreatePoints
        '
        Me.btnCreatePoints.Location = New System.Drawing.Point(223, 12)
        Me.btnCreatePoints.Name = "btnCreatePoints"
        Me.btnCreatePoints.Size = New System.Drawing.Size(161, 23)
        Me.btnCreatePoints.TabIndex = 2
        Me.btnCreatePoints.Text = "Create Synthetic LiDAR Points"
        Me.btnCreatePoints.UseVisualStyleBackColor = True
        '
        'btnLoadOutlets
        '
        Me.btnLoadOutlets.Location = New System.Drawing.Point(93, 12)
        Me.btnLoadOutlets.Name = "btnLoadOutlets"
        Me.btnLoadOutlets.Size = New System.Drawing.Size(124, 23)
        Me.btnLoadOutlets.TabIndex = 3
        Me.btnLoadOutlets.Text = "Load Outlet Shapefile"
        Me.btnLoadOutlets.UseVisualStyleBackColor = True
        '
        'btnTry
        '
        Me.btnTry.Location = New System.Drawing.Point(390, 12)
        Me.btnTry.Name = "btnTry"
        Me.btnTry.Size = New System.Drawing.Size(75, 23)
        Me.btnTry.TabIndex = 4
        Me.btnTry.Text = "Try"
        Me.btnTry.UseVisualStyleBackColor = True
        '
        'AxMap1
        '
        Me.AxMap1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.AxMap1.Enabled = True
        Me.AxMap1.Location = New System.Drawing.Point(14, 51)
        Me.AxMap1.Name = "AxMap1"
        Me.AxMap1.OcxState = CType(resources.GetObject("AxMap1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxMap1.Size = New System.Drawing.Size(612, 378)
        Me.AxMap1.TabIndex = 5
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(471, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ReadLAS
        '
        Me.ReadLAS.Location = New System.Drawing.Point(552, 12)
        Me.ReadLAS.Name = "ReadLAS"
        Me.ReadLAS.Size = New System.Drawing.Size(75, 23)
        Me.ReadLAS.TabIndex = 7
        Me.ReadLAS.Text = "ReadLAS"
        Me.ReadLAS.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 441)
        Me.Controls.Add(Me.ReadLAS)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.AxMap1)
        Me.Controls.Add(Me.btnTry)
        Me.Controls.Add(Me.btnLoadOutlets)
        Me.Controls.Add(Me.btnCreatePoints)
        Me.Controls.Add(Me.btnLoadDEM)
        Me.Name = "frmMain"
        Me.Text = "Form1"
        CType(Me.AxMap1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnLoadDEM As System.Windows.Forms.Button
    Friend WithEvents btnCreatePoints As System.Windows.Forms.Button
    Friend WithEvents btnLoadOutlets As System.Windows.Forms.Button
    Friend WithEvents btnTry As System.Windows.Forms.Button
    Friend WithEvents AxMap1 As AxMapWinGIS.AxMap
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ReadLAS As System.Windows.Forms.Button

End Class
