''' <summary>
''' Search form: the filter boxes are named after their columns, IForm reads the search query from
''' XARA_SETUP_FORM and IODataBase.EseguiQueryRicerca adds one filter for each box.
''' </summary>
Public Class FrmRicerca
    Inherits Form

    Friend Gestore As New IForm
    Friend WithEvents ToolBar As New ToolStrip
    ''' <summary>
    ''' The height of 64 holds the two filter rows, placed at Y 5 and 33.
    ''' </summary>
    Friend WithEvents PnlFiltri As New Panel With {.Dock = DockStyle.Top, .Height = 64}
    Friend WithEvents ARCODICELabel As New Label
    Friend WithEvents ARCODICETextBox As New TextBox
    Friend WithEvents ARNOMELabel As New Label
    Friend WithEvents ARNOMETextBox As New TextBox
    Friend WithEvents ARCATEGORIALabel As New Label
    Friend WithEvents ARCATEGORIATextBox As New TextBox
    ''' <summary>
    ''' Single full-row selection makes CurrentRow the one record that MODIFICA opens.
    ''' </summary>
    Friend WithEvents GrigliaRisultati As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToOrderColumns = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Friend WithEvents CmdRicerca As New Button
    Friend WithEvents ShowResult As New DataGridView
    Friend WithEvents Calendario As New MonthCalendar
    Friend WithEvents BarraStato As New StatusStrip
    Friend WithEvents StatusLabel As New ToolStripStatusLabel

    Public Sub New()
        ' EseguiQueryRicerca matches each filter box to its column by the box's name, so the names
        ' must be set before anything else.
        NominaControlli(Me)
        Name = "FrmRicerca"
        Text = "Ricerca articoli"
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(640, 420)
        AggiungiCampo(PnlFiltri, ARCODICELabel, ARCODICETextBox, 5, 5)
        AggiungiCampo(PnlFiltri, ARNOMELabel, ARNOMETextBox, 5, 33)
        AggiungiCampo(PnlFiltri, ARCATEGORIALabel, ARCATEGORIATextBox, 300, 5)
        PnlFiltri.Controls.AddRange({CmdRicerca, ShowResult, Calendario})
        BarraStato.Items.Add(StatusLabel)
        ' The Fill grid is added first, so it is docked last and fills what the filter panel,
        ' toolbar and status bar leave free.
        Controls.AddRange({GrigliaRisultati, PnlFiltri, ToolBar, BarraStato})
    End Sub

    Private Sub FrmRicerca_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Gestore.FormChiamante = Me
        Gestore.Tabella = "XARA_ARTICOLI"
        Gestore.TipoForm = IForm.TipoFormEnum.FrmRicerca
        Gestore.User = Environment.UserName
        Gestore.InizializzaForms(CmdRicerca, ShowResult, Calendario, StatusLabel)
        Gestore.CreaToolbar(ToolBar)
        Gestore.RicavaEtichetteRicors(Me)
        ' Cerca runs before LeggeImpostazioni so the grid already has its columns when their
        ' widths, order and sort are restored.
        Cerca()
        Gestore.LeggeImpostazioni(GrigliaRisultati)
    End Sub

    Private Sub FrmRicerca_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Gestore.SalvaImpostazioni(GrigliaRisultati)
    End Sub

    Friend Sub Cerca()
        ' SQLRicerca comes from the setup rows read by InizializzaForms. EseguiQueryRicerca adds
        ' one filter per box to it, and the boxes are combined.
        GrigliaRisultati.DataSource = IODataBase.EseguiQueryRicerca(Gestore.SQLRicerca, Me).Tables(0)
    End Sub

    ''' <summary>
    ''' Opens the edit form, or brings back the one already open, on a record (0 for a new one).
    ''' </summary>
    Friend Function ApriModifica(ByVal ID As Long) As FrmModifica
        ' The form is found by the Name that FrmModifica's constructor sets, so only one edit form
        ' is open at a time and a second call reuses it.
        Dim Modifica As FrmModifica = CType(IForm.VerificaFormAperto("FrmModifica"), FrmModifica)
        If Modifica Is Nothing Then
            Modifica = New FrmModifica
            ' Show runs the Load handler, which sets up the form's IForm, before Carica fills its
            ' fields.
            Modifica.Show()
        End If
        Modifica.Carica(ID)
        Modifica.Activate()
        Return Modifica
    End Function

    Private Sub ToolBar_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ToolBar.ItemClicked
        Select Case CStr(e.ClickedItem.Tag)
            Case "CERCA"
                Cerca()
            Case "NUOVO"
                ApriModifica(0)
            Case "MODIFICA"
                ' ARID must be a column of the search query, or this cell lookup fails.
                If GrigliaRisultati.CurrentRow IsNot Nothing Then ApriModifica(CLng(GrigliaRisultati.CurrentRow.Cells("ARID").Value))
            Case "CHIUDI"
                Close()
        End Select
    End Sub

    Private Sub GrigliaRisultati_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles GrigliaRisultati.CellDoubleClick
        ' A RowIndex of -1 is the header row, which has no record.
        If e.RowIndex >= 0 Then ApriModifica(CLng(GrigliaRisultati.Rows(e.RowIndex).Cells("ARID").Value))
    End Sub
End Class
