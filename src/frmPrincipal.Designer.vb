<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPrincipal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrincipal))
        Me.botProceso = New System.Windows.Forms.Button()
        Me.lsLog = New System.Windows.Forms.ListBox()
        Me.dgTarjetas = New System.Windows.Forms.DataGridView()
        Me.clmIcc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmNombreTarjeta = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmNombreCliente = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmServer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmConectadaUSB = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmConectadaServerR = New System.Windows.Forms.DataGridViewImageColumn()
        Me.clmConectadaServerT = New System.Windows.Forms.DataGridViewImageColumn()
        Me.clmBorrar = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.DataGridViewImageColumn2 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.DataGridViewImageColumn3 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.lbStatus = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        CType(Me.dgTarjetas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'botProceso
        '
        Me.botProceso.Location = New System.Drawing.Point(1050, 529)
        Me.botProceso.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.botProceso.Name = "botProceso"
        Me.botProceso.Size = New System.Drawing.Size(128, 33)
        Me.botProceso.TabIndex = 0
        Me.botProceso.Text = "Disconnect"
        Me.botProceso.UseVisualStyleBackColor = True
        Me.botProceso.Visible = False
        '
        'lsLog
        '
        Me.lsLog.FormattingEnabled = True
        Me.lsLog.ItemHeight = 16
        Me.lsLog.Location = New System.Drawing.Point(12, 486)
        Me.lsLog.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.lsLog.Name = "lsLog"
        Me.lsLog.Size = New System.Drawing.Size(1032, 148)
        Me.lsLog.TabIndex = 1
        '
        'dgTarjetas
        '
        Me.dgTarjetas.AllowUserToAddRows = False
        Me.dgTarjetas.AllowUserToDeleteRows = False
        Me.dgTarjetas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgTarjetas.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmIcc, Me.clmNombreTarjeta, Me.clmNombreCliente, Me.clmServer, Me.clmConectadaUSB, Me.clmConectadaServerR, Me.clmConectadaServerT, Me.clmBorrar})
        Me.dgTarjetas.Location = New System.Drawing.Point(12, 30)
        Me.dgTarjetas.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgTarjetas.Name = "dgTarjetas"
        Me.dgTarjetas.ReadOnly = True
        Me.dgTarjetas.RowHeadersVisible = False
        Me.dgTarjetas.RowHeadersWidth = 51
        Me.dgTarjetas.RowTemplate.Height = 24
        Me.dgTarjetas.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgTarjetas.Size = New System.Drawing.Size(1166, 452)
        Me.dgTarjetas.TabIndex = 2
        '
        'clmIcc
        '
        Me.clmIcc.HeaderText = "icc"
        Me.clmIcc.MinimumWidth = 6
        Me.clmIcc.Name = "clmIcc"
        Me.clmIcc.ReadOnly = True
        Me.clmIcc.Visible = False
        Me.clmIcc.Width = 125
        '
        'clmNombreTarjeta
        '
        Me.clmNombreTarjeta.HeaderText = "Tarjeta"
        Me.clmNombreTarjeta.MinimumWidth = 6
        Me.clmNombreTarjeta.Name = "clmNombreTarjeta"
        Me.clmNombreTarjeta.ReadOnly = True
        Me.clmNombreTarjeta.Width = 159
        '
        'clmNombreCliente
        '
        Me.clmNombreCliente.HeaderText = "Cliente"
        Me.clmNombreCliente.MinimumWidth = 6
        Me.clmNombreCliente.Name = "clmNombreCliente"
        Me.clmNombreCliente.ReadOnly = True
        Me.clmNombreCliente.Width = 159
        '
        'clmServer
        '
        Me.clmServer.HeaderText = "Server"
        Me.clmServer.MinimumWidth = 6
        Me.clmServer.Name = "clmServer"
        Me.clmServer.ReadOnly = True
        Me.clmServer.Width = 159
        '
        'clmConectadaUSB
        '
        Me.clmConectadaUSB.HeaderText = "Lector USB"
        Me.clmConectadaUSB.MinimumWidth = 6
        Me.clmConectadaUSB.Name = "clmConectadaUSB"
        Me.clmConectadaUSB.ReadOnly = True
        Me.clmConectadaUSB.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmConectadaUSB.Width = 159
        '
        'clmConectadaServerR
        '
        Me.clmConectadaServerR.HeaderText = "R"
        Me.clmConectadaServerR.Image = My.Resources.Resources.unchecked
        Me.clmConectadaServerR.MinimumWidth = 6
        Me.clmConectadaServerR.Name = "clmConectadaServerR"
        Me.clmConectadaServerR.ReadOnly = True
        Me.clmConectadaServerR.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmConectadaServerR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.clmConectadaServerR.Width = 159
        '
        'clmConectadaServerT
        '
        Me.clmConectadaServerT.HeaderText = "T"
        Me.clmConectadaServerT.Image = My.Resources.Resources.unchecked
        Me.clmConectadaServerT.MinimumWidth = 6
        Me.clmConectadaServerT.Name = "clmConectadaServerT"
        Me.clmConectadaServerT.ReadOnly = True
        Me.clmConectadaServerT.Width = 159
        '
        'clmBorrar
        '
        Me.clmBorrar.HeaderText = ""
        Me.clmBorrar.Image = My.Resources.Resources.trash
        Me.clmBorrar.MinimumWidth = 6
        Me.clmBorrar.Name = "clmBorrar"
        Me.clmBorrar.ReadOnly = True
        Me.clmBorrar.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmBorrar.Width = 150
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(1050, 568)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(128, 28)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'DataGridViewImageColumn1
        '
        Me.DataGridViewImageColumn1.HeaderText = "Ruptela"
        Me.DataGridViewImageColumn1.Image = My.Resources.Resources.unchecked
        Me.DataGridViewImageColumn1.MinimumWidth = 6
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.ReadOnly = True
        Me.DataGridViewImageColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewImageColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewImageColumn1.Width = 125
        '
        'DataGridViewImageColumn2
        '
        Me.DataGridViewImageColumn2.HeaderText = "Teltonika"
        Me.DataGridViewImageColumn2.Image = My.Resources.Resources.unchecked
        Me.DataGridViewImageColumn2.MinimumWidth = 6
        Me.DataGridViewImageColumn2.Name = "DataGridViewImageColumn2"
        Me.DataGridViewImageColumn2.ReadOnly = True
        Me.DataGridViewImageColumn2.Width = 125
        '
        'DataGridViewImageColumn3
        '
        Me.DataGridViewImageColumn3.HeaderText = ""
        Me.DataGridViewImageColumn3.Image = CType(resources.GetObject("DataGridViewImageColumn3.Image"), System.Drawing.Image)
        Me.DataGridViewImageColumn3.MinimumWidth = 6
        Me.DataGridViewImageColumn3.Name = "DataGridViewImageColumn3"
        Me.DataGridViewImageColumn3.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewImageColumn3.Width = 60
        '
        'lbStatus
        '
        Me.lbStatus.AutoSize = True
        Me.lbStatus.Location = New System.Drawing.Point(12, 9)
        Me.lbStatus.Name = "lbStatus"
        Me.lbStatus.Size = New System.Drawing.Size(41, 16)
        Me.lbStatus.TabIndex = 4
        Me.lbStatus.Text = "Label"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(1050, 599)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(128, 35)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "Reset"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1206, 649)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.lbStatus)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.dgTarjetas)
        Me.Controls.Add(Me.lsLog)
        Me.Controls.Add(Me.botProceso)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "frmPrincipal"
        Me.Text = "TachoDirect"
        CType(Me.dgTarjetas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents botProceso As Button
    Friend WithEvents lsLog As ListBox
    Friend WithEvents dgTarjetas As DataGridView
    Friend WithEvents Button1 As Button
    Friend WithEvents DataGridViewImageColumn1 As DataGridViewImageColumn
    Friend WithEvents DataGridViewImageColumn2 As DataGridViewImageColumn
    Friend WithEvents DataGridViewImageColumn3 As DataGridViewImageColumn
    Friend WithEvents lbStatus As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents clmIcc As DataGridViewTextBoxColumn
    Friend WithEvents clmNombreTarjeta As DataGridViewTextBoxColumn
    Friend WithEvents clmNombreCliente As DataGridViewTextBoxColumn
    Friend WithEvents clmServer As DataGridViewTextBoxColumn
    Friend WithEvents clmConectadaUSB As DataGridViewTextBoxColumn
    Friend WithEvents clmConectadaServerR As DataGridViewImageColumn
    Friend WithEvents clmConectadaServerT As DataGridViewImageColumn
    Friend WithEvents clmBorrar As DataGridViewImageColumn
End Class
