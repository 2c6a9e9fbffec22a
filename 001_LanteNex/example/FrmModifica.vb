Imports System.Data.SQLite

''' <summary>
''' Edit form: one field of each type IForm checks, filled by IForm.LeggiCampiDB and saved by
''' IForm.EseguiInserimento. The controls are WithEvents fields, as IForm finds them by name.
''' </summary>
Public Class FrmModifica
    Inherits Form

    ''' <summary>
    ''' Each form owns its own IForm, and the Load handler fills FormChiamante, Tabella, TipoForm
    ''' and User before calling any other IForm method on it.
    ''' </summary>
    Friend Gestore As New IForm
    Friend WithEvents ToolBar As New ToolStrip
    Friend WithEvents PnlCampi As New Panel With {.Dock = DockStyle.Fill}
    Friend WithEvents ARIDLabel As New Label
    ''' <summary>
    ''' The ID is only shown here. Carica and Salva take the record's ID from Gestore.FieldPK, not
    ''' from this box.
    ''' </summary>
    Friend WithEvents ARIDTextBox As New TextBox With {.ReadOnly = True}
    Friend WithEvents ARCODICELabel As New Label
    Friend WithEvents ARCODICETextBox As New TextBox
    Friend WithEvents ARNOMELabel As New Label
    Friend WithEvents ARNOMETextBox As New TextBox
    Friend WithEvents ARCATEGORIALabel As New Label
    Friend WithEvents ARCATEGORIATextBox As New TextBox
    Friend WithEvents ARCATEGORIALabelDesc As New Label With {.AutoSize = True}
    Friend WithEvents ARPREZZOLabel As New Label
    Friend WithEvents ARPREZZOTextBox As New TextBox
    Friend WithEvents ARFORNITORELabel As New Label
    Friend WithEvents ARFORNITORETextBox As New TextBox
    Friend WithEvents ARFORNITORELabelDesc As New Label With {.AutoSize = True}
    Friend WithEvents ARSCADENZALabel As New Label
    Friend WithEvents ARSCADENZATextBox As New TextBox
    Friend WithEvents ARATTIVOLabel As New Label
    Friend WithEvents ARATTIVOChkBox As New CheckBox
    Friend WithEvents ARCONSEGNALabel As New Label
    ''' <summary>
    ''' ShowCheckBox lets the date be left unset. The tests expect it unchecked for a record that
    ''' has no delivery date.
    ''' </summary>
    Friend WithEvents ARCONSEGNADateTimePicker As New DateTimePicker With {.ShowCheckBox = True, .Format = DateTimePickerFormat.Short}
    Friend WithEvents ARDATALabel As New Label
    Friend WithEvents ARDATATextBox As New TextBox With {.ReadOnly = True}
    ''' <summary>
    ''' CmdRicerca, ShowResult and Calendario go to InizializzaForms and serve every field. The
    ''' button moves beside the focused field, the grid lists lookup matches and the calendar picks
    ''' dates.
    ''' </summary>
    Friend WithEvents CmdRicerca As New Button
    Friend WithEvents ShowResult As New DataGridView
    Friend WithEvents Calendario As New MonthCalendar
    Friend WithEvents BarraStato As New StatusStrip
    Friend WithEvents StatusLabel As New ToolStripStatusLabel

    Public Sub New()
        ' This must run first. IForm finds each control by the name of its field (for example
        ' ARNOMETextBox), and the controls already exist because field initializers run before
        ' this body.
        NominaControlli(Me)
        Name = "FrmModifica"
        Text = "Articolo"
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(560, 400)
        ' Rows start at Y 10 and each one is 30 lower, so the ten rows sit at 10, 40, … 280.
        ' AggiungiCampo puts the field at X+115 = 125 with width 150, so it ends at 275 and the
        ' description label at 310 sits just to its right.
        Dim Y As Integer = 10
        For Each Riga As Control() In New Control()() {
                New Control() {ARIDLabel, ARIDTextBox}, New Control() {ARCODICELabel, ARCODICETextBox},
                New Control() {ARNOMELabel, ARNOMETextBox}, New Control() {ARCATEGORIALabel, ARCATEGORIATextBox, ARCATEGORIALabelDesc},
                New Control() {ARPREZZOLabel, ARPREZZOTextBox}, New Control() {ARFORNITORELabel, ARFORNITORETextBox, ARFORNITORELabelDesc},
                New Control() {ARSCADENZALabel, ARSCADENZATextBox}, New Control() {ARATTIVOLabel, ARATTIVOChkBox},
                New Control() {ARCONSEGNALabel, ARCONSEGNADateTimePicker}, New Control() {ARDATALabel, ARDATATextBox}}
            AggiungiCampo(PnlCampi, CType(Riga(0), Label), Riga(1), 10, Y)
            If Riga.Length > 2 Then
                Riga(2).Location = New Point(310, Y + 3)
                PnlCampi.Controls.Add(Riga(2))
            End If
            Y += 30
        Next
        ' The helpers share PnlCampi with the fields, so they use the same coordinates. That is
        ' how CmdRicerca.Left can equal a field's Right.
        PnlCampi.Controls.AddRange({CmdRicerca, ShowResult, Calendario})
        BarraStato.Items.Add(StatusLabel)
        ' The Fill panel is added first, so it is docked last and takes only the space the ToolBar
        ' at the top and the status strip at the bottom leave free.
        Controls.AddRange({PnlCampi, ToolBar, BarraStato})
    End Sub

    ''' <summary>
    ''' The order matters: IForm's properties first, then InizializzaForms, then the toolbar and
    ''' labels, which read setup rows for this table and form type, and the stored settings last.
    ''' </summary>
    Private Sub FrmModifica_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Gestore.FormChiamante = Me
        Gestore.Tabella = "XARA_ARTICOLI"
        Gestore.TipoForm = IForm.TipoFormEnum.FrmModifica
        Gestore.User = Environment.UserName
        Gestore.InizializzaForms(CmdRicerca, ShowResult, Calendario, StatusLabel)
        Gestore.CreaToolbar(ToolBar)
        Gestore.RicavaEtichetteRicors(Me)
        Gestore.LeggeImpostazioni()
    End Sub

    Private Sub FrmModifica_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The settings, such as the form position, are written here and read back by
        ' LeggeImpostazioni on the next Load.
        Gestore.SalvaImpostazioni()
    End Sub

    ''' <summary>
    ''' Shows the enabled record with this ID, or empty fields for a new record when ID is 0.
    ''' </summary>
    Friend Sub Carica(ByVal ID As Long)
        ' FieldPK is set before the fields are filled. Salva later passes it to EseguiInserimento,
        ' and 0 there means a new record.
        Gestore.FieldPK = ID
        If ID = 0 Then
            ' Nothing empties every field: the text boxes become "" and the check box is
            ' unchecked.
            Gestore.LeggiCampiDB(Nothing)
            Return
        End If
        Dim Record As New DataSet
        Using Connessione As New SQLiteConnection(IODataBase.ConnectionString),
              Comando As New SQLiteCommand("SELECT * FROM XARA_ARTICOLI WHERE ARID = @ID AND ARENB = 1", Connessione)
            Comando.Parameters.AddWithValue("@ID", ID)
            Using Adattatore As New SQLiteDataAdapter(Comando)
                Adattatore.Fill(Record)
            End Using
        End Using
        Gestore.LeggiCampiDB(Record)
    End Sub

    ''' <summary>
    ''' Checks every field, then saves the record and shows it again with its ID.
    ''' </summary>
    Friend Function Salva() As Boolean
        ' ValidaForm returns True when a field fails, so True here means "don't save".
        If Gestore.ValidaForm(Me) Then
            StatusLabel.Text = "Correggere i campi in rosso"
            Return False
        End If
        Dim ID As Long = Gestore.FieldPK
        ' The call writes the saved record's ID back into ID. After the three sample rows a new
        ' record comes back as 4. Carica(ID) then shows what the database stored.
        If Not Gestore.EseguiInserimento(Me, ID) Then Return False
        Carica(ID)
        StatusLabel.Text = "Articolo salvato con ID " & ID
        Return True
    End Function

    Private Sub ToolBar_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ToolBar.ItemClicked
        ' The tags are the TOKEY values of the toolbar setup rows, and a tag not listed here does
        ' nothing.
        Select Case CStr(e.ClickedItem.Tag)
            Case "SALVA"
                Salva()
            Case "NUOVO"
                Carica(0)
            Case "CHIUDI"
                Close()
        End Select
    End Sub
End Class
