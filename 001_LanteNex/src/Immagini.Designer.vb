<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Immagini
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Immagini))
        Me.ImgToolBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ListViewLargeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'ImgToolBar
        '
        Me.ImgToolBar.ImageStream = CType(resources.GetObject("ImgToolBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgToolBar.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgToolBar.Images.SetKeyName(0, "FIND")
        Me.ImgToolBar.Images.SetKeyName(1, "OK")
        Me.ImgToolBar.Images.SetKeyName(2, "CERCA2")
        Me.ImgToolBar.Images.SetKeyName(3, "Modifica")
        Me.ImgToolBar.Images.SetKeyName(4, "Nuovo")
        Me.ImgToolBar.Images.SetKeyName(5, "Cerca")
        Me.ImgToolBar.Images.SetKeyName(6, "Elimina_Old")
        Me.ImgToolBar.Images.SetKeyName(7, "help")
        Me.ImgToolBar.Images.SetKeyName(8, "EXIT2")
        Me.ImgToolBar.Images.SetKeyName(9, "EXIT")
        Me.ImgToolBar.Images.SetKeyName(10, "XARA")
        Me.ImgToolBar.Images.SetKeyName(11, "Chiudi")
        Me.ImgToolBar.Images.SetKeyName(12, "Elimina")
        Me.ImgToolBar.Images.SetKeyName(13, "Telefoni")
        Me.ImgToolBar.Images.SetKeyName(14, "STAMPA")
        Me.ImgToolBar.Images.SetKeyName(15, "Dipendenti")
        Me.ImgToolBar.Images.SetKeyName(16, "MyPerfectPosture")
        Me.ImgToolBar.Images.SetKeyName(17, "Opzioni")
        Me.ImgToolBar.Images.SetKeyName(18, "Salva")
        Me.ImgToolBar.Images.SetKeyName(19, "Export")
        '
        'ListViewLargeImageList
        '
        Me.ListViewLargeImageList.ImageStream = CType(resources.GetObject("ListViewLargeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ListViewLargeImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ListViewLargeImageList.Images.SetKeyName(0, "Graph1")
        Me.ListViewLargeImageList.Images.SetKeyName(1, "Graph2")
        Me.ListViewLargeImageList.Images.SetKeyName(2, "Grafico")
        Me.ListViewLargeImageList.Images.SetKeyName(3, "xara")
        Me.ListViewLargeImageList.Images.SetKeyName(4, "Excel_Old")
        Me.ListViewLargeImageList.Images.SetKeyName(5, "Setup_old")
        Me.ListViewLargeImageList.Images.SetKeyName(6, "Inserimenti")
        Me.ListViewLargeImageList.Images.SetKeyName(7, "User_Old")
        Me.ListViewLargeImageList.Images.SetKeyName(8, "Stampa_Old")
        Me.ListViewLargeImageList.Images.SetKeyName(9, "AB")
        Me.ListViewLargeImageList.Images.SetKeyName(10, "Stampa")
        Me.ListViewLargeImageList.Images.SetKeyName(11, "Excel")
        Me.ListViewLargeImageList.Images.SetKeyName(12, "User")
        Me.ListViewLargeImageList.Images.SetKeyName(13, "Setup")
        Me.ListViewLargeImageList.Images.SetKeyName(14, "Libri")
        Me.ListViewLargeImageList.Images.SetKeyName(15, "Export")
        '
        'Immagini
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(431, 373)
        Me.Name = "Immagini"
        Me.Text = "FrmMain"
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents ImgToolBar As System.Windows.Forms.ImageList

    Public WithEvents ListViewLargeImageList As System.Windows.Forms.ImageList
End Class
