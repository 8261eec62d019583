<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(formMain))
        Me.flpSitios = New System.Windows.Forms.FlowLayoutPanel()
        Me.tbDestino = New System.Windows.Forms.TextBox()
        Me.lbdest = New System.Windows.Forms.Label()
        Me.tbBack = New System.Windows.Forms.TextBox()
        Me.blBack = New System.Windows.Forms.Label()
        Me.lblSit = New System.Windows.Forms.Label()
        Me.lblPools = New System.Windows.Forms.Label()
        Me.lbPools = New System.Windows.Forms.ListBox()
        Me.pbProg = New System.Windows.Forms.ProgressBar()
        Me.lbProg = New System.Windows.Forms.Label()
        Me.cbNoCrypt = New System.Windows.Forms.CheckBox()
        Me.bfd = New WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser(Me.components)
        Me.SuspendLayout()
        '
        'flpSitios
        '
        Me.flpSitios.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.flpSitios.AutoScroll = True
        Me.flpSitios.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpSitios.Location = New System.Drawing.Point(12, 85)
        Me.flpSitios.Name = "flpSitios"
        Me.flpSitios.Padding = New System.Windows.Forms.Padding(4)
        Me.flpSitios.Size = New System.Drawing.Size(424, 151)
        Me.flpSitios.TabIndex = 0
        '
        'tbDestino
        '
        Me.tbDestino.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDestino.Location = New System.Drawing.Point(88, 14)
        Me.tbDestino.Name = "tbDestino"
        Me.tbDestino.ReadOnly = True
        Me.tbDestino.Size = New System.Drawing.Size(347, 20)
        Me.tbDestino.TabIndex = 1
        Me.tbDestino.Text = "C:\inetpub\wwwroot"
        '
        'lbdest
        '
        Me.lbdest.AutoSize = True
        Me.lbdest.Location = New System.Drawing.Point(26, 17)
        Me.lbdest.Name = "lbdest"
        Me.lbdest.Size = New System.Drawing.Size(43, 13)
        Me.lbdest.TabIndex = 2
        Me.lbdest.Text = "Destino"
        '
        'tbBack
        '
        Me.tbBack.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbBack.Location = New System.Drawing.Point(88, 40)
        Me.tbBack.Name = "tbBack"
        Me.tbBack.ReadOnly = True
        Me.tbBack.Size = New System.Drawing.Size(347, 20)
        Me.tbBack.TabIndex = 1
        Me.tbBack.Text = "C:\inetpub\back"
        '
        'blBack
        '
        Me.blBack.AutoSize = True
        Me.blBack.Location = New System.Drawing.Point(26, 43)
        Me.blBack.Name = "blBack"
        Me.blBack.Size = New System.Drawing.Size(52, 13)
        Me.blBack.TabIndex = 2
        Me.blBack.Text = "Respaldo"
        '
        'lblSit
        '
        Me.lblSit.AutoSize = True
        Me.lblSit.Location = New System.Drawing.Point(12, 69)
        Me.lblSit.Name = "lblSit"
        Me.lblSit.Size = New System.Drawing.Size(32, 13)
        Me.lblSit.TabIndex = 3
        Me.lblSit.Text = "Sitios"
        '
        'lblPools
        '
        Me.lblPools.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblPools.AutoSize = True
        Me.lblPools.Location = New System.Drawing.Point(12, 239)
        Me.lblPools.Name = "lblPools"
        Me.lblPools.Size = New System.Drawing.Size(188, 13)
        Me.lblPools.TabIndex = 4
        Me.lblPools.Text = "Pools a detener durante la publicacion"
        '
        'lbPools
        '
        Me.lbPools.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbPools.FormattingEnabled = True
        Me.lbPools.Location = New System.Drawing.Point(13, 255)
        Me.lbPools.Name = "lbPools"
        Me.lbPools.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbPools.Size = New System.Drawing.Size(423, 264)
        Me.lbPools.TabIndex = 5
        '
        'pbProg
        '
        Me.pbProg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbProg.Location = New System.Drawing.Point(11, 543)
        Me.pbProg.Name = "pbProg"
        Me.pbProg.Size = New System.Drawing.Size(423, 20)
        Me.pbProg.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbProg.TabIndex = 6
        Me.pbProg.Value = 100
        '
        'lbProg
        '
        Me.lbProg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbProg.AutoSize = True
        Me.lbProg.Location = New System.Drawing.Point(9, 527)
        Me.lbProg.Name = "lbProg"
        Me.lbProg.Size = New System.Drawing.Size(49, 13)
        Me.lbProg.TabIndex = 7
        Me.lbProg.Text = "Progreso"
        '
        'cbNoCrypt
        '
        Me.cbNoCrypt.AutoSize = True
        Me.cbNoCrypt.Location = New System.Drawing.Point(214, 62)
        Me.cbNoCrypt.Name = "cbNoCrypt"
        Me.cbNoCrypt.Size = New System.Drawing.Size(159, 17)
        Me.cbNoCrypt.TabIndex = 8
        Me.cbNoCrypt.Text = "No Encriptar (!!WARNING!!)"
        Me.cbNoCrypt.UseVisualStyleBackColor = True
        '
        'bfd
        '
        Me.bfd.Multiselect = False
        Me.bfd.RootFolder = "C:\inetpub\wwwroot"
        Me.bfd.Title = "Escoga una Carpeta ..."
        '
        'formMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 569)
        Me.Controls.Add(Me.cbNoCrypt)
        Me.Controls.Add(Me.lbProg)
        Me.Controls.Add(Me.pbProg)
        Me.Controls.Add(Me.lbPools)
        Me.Controls.Add(Me.lblPools)
        Me.Controls.Add(Me.lblSit)
        Me.Controls.Add(Me.blBack)
        Me.Controls.Add(Me.lbdest)
        Me.Controls.Add(Me.tbBack)
        Me.Controls.Add(Me.tbDestino)
        Me.Controls.Add(Me.flpSitios)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "formMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "!! El Publisher !!"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents flpSitios As FlowLayoutPanel
    Friend WithEvents tbDestino As TextBox
    Friend WithEvents lbdest As Label
    Friend WithEvents tbBack As TextBox
    Friend WithEvents blBack As Label
    Friend WithEvents lblSit As Label
    Friend WithEvents lblPools As Label
    Friend WithEvents lbPools As ListBox
    Friend WithEvents pbProg As ProgressBar
    Friend WithEvents lbProg As Label
    Friend WithEvents cbNoCrypt As CheckBox
    Friend WithEvents bfd As WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser
End Class
