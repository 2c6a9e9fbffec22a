Imports System.IO

''' <summary>
''' IForm driven through the example's own search and edit forms, on a fresh example database.
''' </summary>
Public Class EsempioTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own database file.
    ''' </summary>
    Private ReadOnly Percorso As String = Path.Combine(Path.GetTempPath(), "esempio_" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' This sets the shared connection string, so every IODataBase call in the test uses this
        ' file.
        Programma.PreparaDatabase(Percorso)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the list first, because closing a form removes it from OpenForms during
        ' the loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Close()
        Next
    End Sub

    Friend Shared Function Apri(Of T As {Form, New})() As T
        ' Show runs the form's Load handler, which sets up its IForm. DoEvents then handles
        ' pending messages before the test reads the form.
        Dim f As New T
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Valore(ByVal SQL As String) As String
        ' An empty string comes back when the query returns no row.
        Return IODataBase.EseguiQueryRicavaSingoloValore(SQL)
    End Function

    <Fact>
    Public Sub InizializzaForms_ReadsSetupForEachFormType()
        Dim Ricerca = Apri(Of FrmRicerca)()
        ' The search query and the label captions come from the setup rows for this table and form
        ' type. The edit form gets no search query (Nothing).
        Assert.Equal("SELECT ARID, ARCODICE, ARNOME, ARCATEGORIA, ARPREZZO FROM XARA_ARTICOLI WHERE ARENB = 1", Ricerca.Gestore.SQLRicerca)
        Assert.Equal("AR", Ricerca.Gestore.Prefisso)
        Assert.Equal("Codice", Ricerca.ARCODICELabel.Text)
        ' The buttons follow the order of the setup rows.
        Assert.Equal(New String() {"CERCA", "NUOVO", "MODIFICA", "CHIUDI"}, Ricerca.ToolBar.Items.Cast(Of ToolStripItem).Select(Function(i) CStr(i.Tag)).ToArray())
        Dim Modifica = Apri(Of FrmModifica)()
        Assert.Null(Modifica.Gestore.SQLRicerca)
        Assert.Equal("AR", Modifica.Gestore.Prefisso)
    End Sub

    <Fact>
    Public Sub Cerca_FiltersFromTheSearchBoxes()
        Dim Ricerca = Apri(Of FrmRicerca)()
        ' Empty boxes match everything, so all three enabled sample rows show.
        Assert.Equal(3, Ricerca.GrigliaRisultati.Rows.Count)
        ' A trailing "*" matches codes that start with 0001, which gives 2 rows. Adding the name
        ' filter "a di", a substring of one name, leaves 1 row because both filters apply.
        Ricerca.ARCODICETextBox.Text = "0001*"
        Ricerca.Cerca()
        Assert.Equal(2, Ricerca.GrigliaRisultati.Rows.Count)
        Ricerca.ARNOMETextBox.Text = "a di"
        Ricerca.Cerca()
        Assert.Equal("Pasta di semola", Ricerca.GrigliaRisultati.Rows(0).Cells("ARNOME").Value)
        Assert.Equal(1, Ricerca.GrigliaRisultati.Rows.Count)
    End Sub

    <Fact>
    Public Sub LeggiCampiDB_LoadsTheRowOrClears()
        Dim Modifica = Apri(Of FrmRicerca)().ApriModifica(2)
        Assert.Equal("Pasta di semola", Modifica.ARNOMETextBox.Text)
        Assert.Equal("Alimentari", Modifica.ARCATEGORIALabelDesc.Text)
        Assert.Equal("Bianchi Srl", Modifica.ARFORNITORELabelDesc.Text)
        Assert.True(Modifica.ARATTIVOChkBox.Checked)
        Assert.True(Modifica.ARCONSEGNADateTimePicker.Checked)
        Assert.Equal(New Date(2026, 12, 20), Modifica.ARCONSEGNADateTimePicker.Value.Date)
        ' The test turns "ARIDTextBox" into "ARID, ", so it checks that LeggiCampiDB builds the
        ' insert field list starting with the ID column.
        Assert.StartsWith("ARIDTextBox".Replace("TextBox", ", "), Modifica.Gestore.SQLInsertField)

        Modifica.Carica(3)
        Assert.False(Modifica.ARATTIVOChkBox.Checked)
        Modifica.Carica(1)
        Assert.False(Modifica.ARCONSEGNADateTimePicker.Checked)
        Modifica.Carica(0)
        Assert.False(Modifica.ARATTIVOChkBox.Checked)
        Assert.Equal("", Modifica.ARNOMETextBox.Text)
        Assert.Equal("", Modifica.ARIDTextBox.Text)
        ' The field list is also built for a new record and includes the date picker's column.
        Assert.Contains("ARCONSEGNA, ", Modifica.Gestore.SQLInsertField)
    End Sub

    <Fact>
    Public Sub EseguiInserimento_NewRecordsAndEdits()
        Dim Modifica = Apri(Of FrmRicerca)().ApriModifica(0)
        Modifica.ARCODICETextBox.Text = "000300"
        Modifica.ARNOMETextBox.Text = "Penna"
        Modifica.ARATTIVOChkBox.Checked = True
        Assert.True(Modifica.Salva())
        ' After the three sample rows, the new record gets ID 4. Its ARENB is 1 and its ARUSER is
        ' the User set in Load.
        Assert.Equal("4", Modifica.ARIDTextBox.Text)
        Assert.Equal("Penna|1|1|" & Environment.UserName, Valore("SELECT ARNOME || '|' || ARATTIVO || '|' || ARENB || '|' || ARUSER FROM XARA_ARTICOLI WHERE ARID = 4"))
        Assert.NotEqual("", Valore("SELECT ARDATA FROM XARA_ARTICOLI WHERE ARID = 4"))

        ' An edit keeps the ID: the old row goes to REV_ARTICOLI and one row with that ID is left.
        Dim VecchioPK As String = Valore("SELECT ARPK FROM XARA_ARTICOLI WHERE ARID = 2")
        Modifica.Carica(2)
        Modifica.ARNOMETextBox.Text = "Pasta integrale"
        Assert.True(Modifica.Salva())
        Assert.Equal("2", Modifica.ARIDTextBox.Text)
        Assert.Equal("1", Valore("SELECT count(*) FROM XARA_ARTICOLI WHERE ARID = 2"))
        Assert.Equal("Pasta integrale", Valore("SELECT ARNOME FROM XARA_ARTICOLI WHERE ARID = 2"))
        Assert.Equal("Pasta di semola|" & VecchioPK, Valore("SELECT ARNOME || '|' || ARPK FROM REV_ARTICOLI WHERE ARID = 2"))
        Assert.Equal("", Valore("SELECT ARID FROM XARA_ARTICOLI WHERE ARPK = " & VecchioPK))

        ' A DELETE of the old row that fails once is tried again.
        IODataBase.EseguiQueryNoResult("CREATE TABLE FALLITO (N INTEGER); INSERT INTO FALLITO VALUES (0); " &
            "CREATE TRIGGER UNA_VOLTA BEFORE DELETE ON XARA_ARTICOLI WHEN (SELECT N FROM FALLITO) = 0 BEGIN UPDATE FALLITO SET N = 1; SELECT RAISE(IGNORE); END;")
        Modifica.Carica(3)
        Assert.True(Modifica.Salva())
        Assert.Equal("1", Valore("SELECT count(*) FROM XARA_ARTICOLI WHERE ARID = 3"))

        ' The first record of an empty table gets ID 1.
        IODataBase.EseguiQueryNoResult("DELETE FROM XARA_ARTICOLI")
        Modifica.Carica(0)
        Modifica.ARNOMETextBox.Text = "Gomma"
        Assert.True(Modifica.Salva())
        Assert.Equal("Gomma", Valore("SELECT ARNOME FROM XARA_ARTICOLI WHERE ARID = 1"))
    End Sub

    <Fact>
    Public Sub Impostazioni_StoredOnCloseAndRestoredOnOpen()
        Dim Ricerca = Apri(Of FrmRicerca)()
        With Ricerca.GrigliaRisultati
            ' The width, column order and sort are changed here so the test can check they are
            ' stored on Close.
            .Columns(0).Width = 77
            .Columns(1).DisplayIndex = 0
            .Sort(.Columns(2), System.ComponentModel.ListSortDirection.Descending)
        End With
        Dim Posizioni As String = String.Join(",", Ricerca.GrigliaRisultati.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DisplayIndex))
        Ricerca.Location = New Point(30, 40)
        Ricerca.Close()
        ' Each column is one COLUMSPOS row, with its index in UPVALUE1 and its display position in
        ' UPVALUE2. The cast sorts "10" after "9".
        Assert.Equal(Posizioni, Valore("SELECT group_concat(UPVALUE2) FROM (SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'COLUMSPOS' ORDER BY CAST(UPVALUE1 AS INTEGER))"))

        Ricerca = Apri(Of FrmRicerca)()
        With Ricerca.GrigliaRisultati
            ' A new form reads the stored width, sort and location back.
            Assert.Equal(77, .Columns(0).Width)
            Assert.Same(.Columns(2), .SortedColumn)
            Assert.Equal(SortOrder.Descending, .SortOrder)
        End With
        Assert.Equal(New Point(30, 40), Ricerca.Location)
    End Sub

    <Fact>
    Public Sub VerificaFormAperto_FindsTheOpenEditForm()
        Dim Ricerca = Apri(Of FrmRicerca)()
        Assert.Null(IForm.VerificaFormAperto("FrmModifica"))
        Dim Modifica = Ricerca.ApriModifica(1)
        Assert.Same(Modifica, IForm.VerificaFormAperto("FrmModifica"))
        ' The open edit form is reused and loads record 3 instead of a new form opening.
        Assert.Same(Modifica, Ricerca.ApriModifica(3))
        Assert.Equal("Quaderno a righe", Modifica.ARNOMETextBox.Text)
        Modifica.Close()
        ' A closed form is no longer found by name.
        Assert.Null(IForm.VerificaFormAperto("FrmModifica"))
    End Sub
End Class
