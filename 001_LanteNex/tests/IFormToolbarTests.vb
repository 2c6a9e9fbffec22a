''' <summary>
''' Tests IForm on its own, with no example form, over a database filled by TestDb.Nuovo with the
''' Setup rows. CreaToolbar picks its buttons from the toolbar setup by table, form type and
''' language, falls back to GENERICO rows, and as a last resort gives one placeholder button.
''' RicavaEtichetteRicors sets each label from a table alias or a GENERICO alias, or else writes a
''' notice.
''' </summary>
Public Class IFormToolbarTests

    ''' <summary>
    ''' The two IT rows for XARA_CLIENTI are inserted out of order (2 before 1) and one has an
    ''' unknown image. The only GENERICO toolbar row is EN for FrmModifica. The label aliases cover
    ''' CLNOME directly and, through GENERICO, names ending in NOME and COD.
    ''' </summary>
    Private Const Setup As String =
        "INSERT INTO XARA_SETUP_TOOLBAR (TOTABLE, TOFORM, TOLANG, TOORDER, TOKEY, TOIMAGE, TOTOOLTIP) VALUES " &
        "('XARA_CLIENTI', 'FrmRicerca', 'IT', 2, 'SALVA', 'Salva', 'Salva il record'), " &
        "('XARA_CLIENTI', 'FrmRicerca', 'IT', 1, 'NUOVO', 'NonEsiste', 'Nuovo record'), " &
        "('XARA_CLIENTI', 'FrmRicerca', 'EN', 1, 'NEW', 'Nuovo', 'New record'), " &
        "('GENERICO', 'FrmModifica', 'EN', 1, 'CHIUDI', 'Chiudi', 'Chiudi');" &
        "INSERT INTO XARA_SETUP_LABEL (LBTABLE, LBFIELD, LBALIAS) VALUES " &
        "('XARA_CLIENTI', 'CLNOME', 'Nome cliente'), ('GENERICO', 'ZZNOME', 'Nome'), ('GENERICO', 'ZZCOD', 'Codice');"

    Private Shared Function Toolbar(ByVal Tabella As String, ByVal Tipo As IForm.TipoFormEnum, Optional ByVal Eng As Boolean = False) As ToolStrip
        ' LanguageENG picks the EN rows instead of the IT ones.
        Dim f As New IForm With {.Tabella = Tabella, .TipoForm = Tipo, .LanguageENG = Eng}
        Dim ts As New ToolStrip
        f.CreaToolbar(ts)
        Return ts
    End Function

    <Fact>
    Public Sub CreaToolbar_ButtonsFromSetupWithFallbacks()
        TestDb.Nuovo(Setup)
        Dim ts As ToolStrip = Toolbar("XARA_CLIENTI", IForm.TipoFormEnum.FrmRicerca)
        ' The buttons are sorted by TOORDER, so NUOVO (1) comes before SALVA (2), and each shows
        ' its key as its text.
        Assert.Equal(New String() {"NUOVO", "SALVA"}, ts.Items.Cast(Of ToolStripItem).Select(Function(i) CStr(i.Tag)).ToArray())
        Assert.Equal("Nuovo record", ts.Items(0).ToolTipText)
        Assert.Equal("NUOVO", ts.Items(0).Text)
        ' An unknown image key still gets the XARA image.
        Assert.NotNull(ts.Items(0).Image)
        Assert.NotNull(ts.Items(1).Image)
        ' The ImageList holds 20 images whatever the rows ask for.
        Assert.Equal(20, ts.ImageList.Images.Count)

        Assert.Equal("NEW", Toolbar("XARA_CLIENTI", IForm.TipoFormEnum.FrmRicerca, True).Items(0).Tag)
        ' No rows for the table: the GENERICO rows of the form type, whatever their language.
        Assert.Equal("CHIUDI", Toolbar("XARA_ALTRO", IForm.TipoFormEnum.FrmModifica).Items(0).Tag)
        ' No rows at all: one placeholder button.
        ts = Toolbar("XARA_ALTRO", IForm.TipoFormEnum.FrmMain)
        Assert.Equal(1, ts.Items.Count)
        Assert.NotNull(ts.Items(0).Image)
    End Sub

    <Fact>
    Public Sub RicavaEtichetteRicors_AliasGenericoOrNotice()
        TestDb.Nuovo(Setup)
        Using frm As New Form
            Dim pannello As New Panel
            frm.Controls.Add(pannello)
            For Each nome In {"CLNOMELabel", "CLCODLabel", "CLTELLabel", "Titolo"}
                pannello.Controls.Add(New Label With {.Name = nome, .Text = "x"})
            Next
            Dim f As New IForm With {.FormChiamante = frm, .Tabella = "XARA_CLIENTI"}
            f.RicavaEtichetteRicors(frm)
            ' CLCOD takes the GENERICO "Codice", CLTEL has no alias and gets the notice with its
            ' field name, and Titolo ends up empty.
            Assert.Equal("Nome cliente", pannello.Controls("CLNOMELabel").Text)
            Assert.Equal("Codice", pannello.Controls("CLCODLabel").Text)
            Assert.Equal("(CLTEL) Etichetta Non Dispobile", pannello.Controls("CLTELLabel").Text)
            Assert.Equal("", pannello.Controls("Titolo").Text)
        End Using
    End Sub
End Class
