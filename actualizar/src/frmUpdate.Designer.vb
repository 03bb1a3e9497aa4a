<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(104, 113)
        Me.ProgressBar.Name = "ProgressBar2"
        Me.ProgressBar.Size = New System.Drawing.Size(237, 23)
        Me.ProgressBar.TabIndex = 28
        '
        'StatusLabel
        '
        Me.StatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusLabel.ForeColor = System.Drawing.Color.Navy
        Me.StatusLabel.Location = New System.Drawing.Point(15, 60)
        Me.StatusLabel.Name = "Label1"
        Me.StatusLabel.Size = New System.Drawing.Size(412, 33)
        Me.StatusLabel.TabIndex = 30
        Me.StatusLabel.Text = ""
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.LogoPictureBox.Location = New System.Drawing.Point(74, 24)
        Me.LogoPictureBox.Name = "PictureBox1"
        Me.LogoPictureBox.Size = New System.Drawing.Size(309, 33)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoPictureBox.TabIndex = 29
        Me.LogoPictureBox.TabStop = False
        '
        'VersionLabel
        '
        Me.VersionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionLabel.ForeColor = System.Drawing.Color.Black
        Me.VersionLabel.Location = New System.Drawing.Point(15, 154)
        Me.VersionLabel.Name = "Label2"
        Me.VersionLabel.Size = New System.Drawing.Size(412, 22)
        Me.VersionLabel.TabIndex = 31
        Me.VersionLabel.Text = ""
        Me.VersionLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'InfoLabel
        '
        Me.InfoLabel.BackColor = System.Drawing.Color.White
        Me.InfoLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfoLabel.ForeColor = System.Drawing.Color.Gray
        Me.InfoLabel.Location = New System.Drawing.Point(18, 176)
        Me.InfoLabel.Name = "LblDescargando"
        Me.InfoLabel.Size = New System.Drawing.Size(286, 22)
        Me.InfoLabel.TabIndex = 32
        Me.InfoLabel.Text = "Downloading: 0%"
        Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(310, 175)
        Me.CloseButton.Name = "btnCancelarUpdate"
        Me.CloseButton.Size = New System.Drawing.Size(139, 23)
        Me.CloseButton.TabIndex = 33
        Me.CloseButton.Text = "Cancel"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'frmUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(461, 208)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.VersionLabel)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.Controls.Add(Me.ProgressBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents CloseButton As System.Windows.Forms.Button
End Class
