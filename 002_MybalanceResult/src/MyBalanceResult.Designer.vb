<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyBalanceResult
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblBottomLeft = New System.Windows.Forms.Label()
        Me.lblTopLeft = New System.Windows.Forms.Label()
        Me.LblSxTot = New System.Windows.Forms.Label()
        Me.LblDxTot = New System.Windows.Forms.Label()
        Me.lblBottomRight = New System.Windows.Forms.Label()
        Me.PicPiedeSx = New System.Windows.Forms.PictureBox()
        Me.PicPiedeDx = New System.Windows.Forms.PictureBox()
        Me.lblTopRight = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        CType(Me.PicPiedeSx, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicPiedeDx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblBottomLeft
        '
        Me.lblBottomLeft.BackColor = System.Drawing.Color.Black
        Me.lblBottomLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBottomLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBottomLeft.ForeColor = System.Drawing.Color.White
        Me.lblBottomLeft.Location = New System.Drawing.Point(0, 427)
        Me.lblBottomLeft.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.lblBottomLeft.Name = "lblBottomLeft"
        Me.lblBottomLeft.Size = New System.Drawing.Size(170, 30)
        Me.lblBottomLeft.TabIndex = 46
        Me.lblBottomLeft.Text = "0 Kg (50 %)"
        Me.lblBottomLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTopLeft
        '
        Me.lblTopLeft.BackColor = System.Drawing.Color.Black
        Me.lblTopLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTopLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTopLeft.ForeColor = System.Drawing.Color.White
        Me.lblTopLeft.Location = New System.Drawing.Point(0, 0)
        Me.lblTopLeft.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.lblTopLeft.Name = "lblTopLeft"
        Me.lblTopLeft.Size = New System.Drawing.Size(170, 30)
        Me.lblTopLeft.TabIndex = 45
        Me.lblTopLeft.Text = "0 Kg (50 %)"
        Me.lblTopLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblSxTot
        '
        Me.LblSxTot.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblSxTot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblSxTot.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSxTot.Location = New System.Drawing.Point(0, 457)
        Me.LblSxTot.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.LblSxTot.Name = "LblSxTot"
        Me.LblSxTot.Size = New System.Drawing.Size(170, 30)
        Me.LblSxTot.TabIndex = 47
        Me.LblSxTot.Text = "50 %"
        Me.LblSxTot.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblDxTot
        '
        Me.LblDxTot.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblDxTot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblDxTot.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblDxTot.Location = New System.Drawing.Point(172, 457)
        Me.LblDxTot.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.LblDxTot.Name = "LblDxTot"
        Me.LblDxTot.Size = New System.Drawing.Size(171, 30)
        Me.LblDxTot.TabIndex = 52
        Me.LblDxTot.Text = "50 %"
        Me.LblDxTot.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBottomRight
        '
        Me.lblBottomRight.BackColor = System.Drawing.Color.Black
        Me.lblBottomRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBottomRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBottomRight.ForeColor = System.Drawing.Color.White
        Me.lblBottomRight.Location = New System.Drawing.Point(172, 427)
        Me.lblBottomRight.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.lblBottomRight.Name = "lblBottomRight"
        Me.lblBottomRight.Size = New System.Drawing.Size(171, 30)
        Me.lblBottomRight.TabIndex = 50
        Me.lblBottomRight.Text = "0 Kg (50 %)"
        Me.lblBottomRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PicPiedeSx
        '
        Me.PicPiedeSx.BackColor = System.Drawing.Color.Black
        Me.PicPiedeSx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PicPiedeSx.Image = My.Resources.Resources.SX_Verde
        Me.PicPiedeSx.Location = New System.Drawing.Point(0, 30)
        Me.PicPiedeSx.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.PicPiedeSx.Name = "PicPiedeSx"
        Me.PicPiedeSx.Size = New System.Drawing.Size(170, 397)
        Me.PicPiedeSx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PicPiedeSx.TabIndex = 48
        Me.PicPiedeSx.TabStop = False
        '
        'PicPiedeDx
        '
        Me.PicPiedeDx.BackColor = System.Drawing.Color.Black
        Me.PicPiedeDx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PicPiedeDx.Image = My.Resources.Resources.DX_Verde
        Me.PicPiedeDx.Location = New System.Drawing.Point(172, 30)
        Me.PicPiedeDx.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.PicPiedeDx.Name = "PicPiedeDx"
        Me.PicPiedeDx.Size = New System.Drawing.Size(171, 397)
        Me.PicPiedeDx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PicPiedeDx.TabIndex = 53
        Me.PicPiedeDx.TabStop = False
        '
        'lblTopRight
        '
        Me.lblTopRight.BackColor = System.Drawing.Color.Black
        Me.lblTopRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTopRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTopRight.ForeColor = System.Drawing.Color.White
        Me.lblTopRight.Location = New System.Drawing.Point(172, 0)
        Me.lblTopRight.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.lblTopRight.Name = "lblTopRight"
        Me.lblTopRight.Size = New System.Drawing.Size(171, 30)
        Me.lblTopRight.TabIndex = 52
        Me.lblTopRight.Text = "0 Kg (50 %)"
        Me.lblTopRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblBottomLeft, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblBottomRight, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LblSxTot, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LblDxTot, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.PicPiedeDx, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblTopLeft, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblTopRight, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.PicPiedeSx, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(343, 487)
        Me.TableLayoutPanel1.TabIndex = 54
        '
        'MyBalanceResult
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "MyBalanceResult"
        Me.Size = New System.Drawing.Size(343, 487)
        CType(Me.PicPiedeSx, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicPiedeDx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblBottomLeft As System.Windows.Forms.Label
    Friend WithEvents lblTopLeft As System.Windows.Forms.Label
    Friend WithEvents LblSxTot As System.Windows.Forms.Label
    Friend WithEvents PicPiedeSx As System.Windows.Forms.PictureBox
    Friend WithEvents LblDxTot As System.Windows.Forms.Label
    Friend WithEvents lblBottomRight As System.Windows.Forms.Label
    Friend WithEvents PicPiedeDx As System.Windows.Forms.PictureBox
    Friend WithEvents lblTopRight As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel

End Class
