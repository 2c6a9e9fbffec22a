Imports System.IO
Imports System.Reflection

''' <summary>
''' Field checks and lookups of IForm on the example's edit form.
''' </summary>
Public Class ControlliTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh edit form for each test, on its own database.
    ''' </summary>
    Private ReadOnly Modifica As FrmModifica

    Public Sub New()
        ' The GUID makes a new file, so PreparaDatabase runs the schema and sample scripts and
        ' points the shared connection string at that file.
        Programma.PreparaDatabase(Path.Combine(Path.GetTempPath(), "controlli_" & Guid.NewGuid().ToString("N") & ".db"))
        Modifica = EsempioTests.Apri(Of FrmModifica)()
        ' Carica(0) starts every test from empty fields.
        Modifica.Carica(0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Modifica.Close()
    End Sub

    ''' <summary>
    ''' Raises one of a control's protected On... event methods, as Windows Forms does.
    ''' </summary>
    Private Shared Sub Evento(ByVal Controllo As Control, ByVal Nome As String, ByVal e As EventArgs)
        ' Passing the exact type of e picks the right overload. Invoking the protected method
        ' raises the event, so IForm's handlers run as they would on user input.
        Controllo.GetType().GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(Controllo, {e})
    End Sub

    ''' <summary>
    ''' Types a value into a field and leaves it; True when the field turned red.
    ''' </summary>
    Private Function Lascia(ByVal Campo As TextBox, ByVal Testo As String) As Boolean
        Campo.Text = Testo
        ' Setting Text alone doesn't run IForm's check. It runs on the Validated event.
        Evento(Campo, "OnValidated", EventArgs.Empty)
        ' A red background is how IForm marks a failed field.
        Return Campo.BackColor = Color.Red
    End Function

    <Fact>
    Public Sub LeavingAField_ChecksItsType()
        With Modifica
            Assert.True(Lascia(.ARPREZZOTextBox, "abc"))
            Assert.Equal("Prezzo: Il Valore deve essere numerico", .StatusLabel.Text)
            ' An empty numeric field passes.
            Assert.False(Lascia(.ARPREZZOTextBox, ""))

            Assert.True(Lascia(.ARSCADENZATextBox, "domani"))
            Assert.Equal("Scadenza: Deve essere una Data", .StatusLabel.Text)
            ' A valid date with a time is written back as its date part only.
            Assert.False(Lascia(.ARSCADENZATextBox, "2027-01-05 10:30:00"))
            Assert.Equal("2027-01-05", .ARSCADENZATextBox.Text)

            ' A category is trimmed and upper-cased, or found from part of its description ("cart"
            ' gives CAR). An ambiguous "a" fails and lists its 4 matches in ShowResult.
            Assert.False(Lascia(.ARCATEGORIATextBox, " bev "))
            Assert.Equal("BEV", .ARCATEGORIATextBox.Text)
            Assert.Equal("Bevande", .ARCATEGORIALabelDesc.Text)
            Assert.False(Lascia(.ARCATEGORIATextBox, "cart"))
            Assert.Equal("CAR", .ARCATEGORIATextBox.Text)
            Assert.Equal("Cartoleria", .ARCATEGORIALabelDesc.Text)
            Assert.True(Lascia(.ARCATEGORIATextBox, "a"))
            Assert.True(.ShowResult.Visible)
            Assert.Equal(4, .ShowResult.Rows.Count)

            ' A supplier code that exists ("2") or a unique part of a name ("e fig" gives 3)
            ' passes. "4", or text with a leading "*", is refused with one message, no match gets
            ' another, and two matches ("rossi") fail with the list.
            Assert.False(Lascia(.ARFORNITORETextBox, "2"))
            Assert.Equal("Bianchi Srl", .ARFORNITORELabelDesc.Text)
            Assert.False(Lascia(.ARFORNITORETextBox, "e fig"))
            Assert.Equal("3", .ARFORNITORETextBox.Text)
            Assert.Equal("Rossi e Figli", .ARFORNITORELabelDesc.Text)
            Assert.True(Lascia(.ARFORNITORETextBox, "4"))
            Assert.Equal("Fornitore: Valore non consentito", .StatusLabel.Text)
            Assert.True(Lascia(.ARFORNITORETextBox, "nessuno"))
            Assert.Equal("Fornitore: Valore non permesso", .StatusLabel.Text)
            Assert.True(Lascia(.ARFORNITORETextBox, "rossi"))
            Assert.Equal(2, .ShowResult.Rows.Count)
            Assert.True(Lascia(.ARFORNITORETextBox, "*ros"))
            Assert.Equal("Fornitore: Valore non consentito", .StatusLabel.Text)
            ' A lookup field with no description label is still checked.
            .ARFORNITORELabelDesc = Nothing
            Assert.True(Lascia(.ARFORNITORETextBox, "4"))

            ' A code is padded with zeros to six digits, and a code another record already has
            ' fails.
            Assert.False(Lascia(.ARCODICETextBox, "42"))
            Assert.Equal("000042", .ARCODICETextBox.Text)
            Assert.True(Lascia(.ARCODICETextBox, "101"))
            Assert.Equal("Codice: Il Valore esiste di già", .StatusLabel.Text)

            ' An empty required field fails with the message under test.
            Assert.True(Lascia(.ARNOMETextBox, ""))
            Assert.Equal("Campo Descrizione obbligatorio", .StatusLabel.Text)
        End With
    End Sub

    <Fact>
    Public Sub ValidaForm_TrueWhenAFieldFails()
        With Modifica
            ' A saved record's own unique value is no clash.
            .Carica(1)
            Assert.False(.Gestore.ValidaForm(Modifica))
            .ARPREZZOTextBox.Text = "x"
            Assert.True(.Gestore.ValidaForm(Modifica))
            Assert.Equal(Color.Red, .ARPREZZOTextBox.BackColor)
            .Carica(0)
            ' Carica(0) leaves the required name empty, so the whole form fails.
            Assert.True(.Gestore.ValidaForm(Modifica))
            Assert.Equal(Color.Red, .ARNOMETextBox.BackColor)
            ' A later UDC name with one match leaves an earlier failed field failed.
            .Carica(1)
            .ARNOMETextBox.Text = ""
            ' A later field that resolves still gets written back as its code, but the failure of
            ' the empty name stays.
            .ARCATEGORIATextBox.Text = "cart"
            Assert.True(.Gestore.ValidaForm(Modifica))
            Assert.Equal("CAR", .ARCATEGORIATextBox.Text)
            .Carica(1)
            .ARFORNITORETextBox.Text = "nessuno"
            Assert.True(.Gestore.ValidaForm(Modifica))
        End With
    End Sub

    <Fact>
    Public Sub Lookups_ListAndCalendarWriteTheValueBack()
        With Modifica
            ' Focus on a lookup field shows the button with "R" at the field's right edge. A date
            ' field shows "D".
            Evento(.ARCATEGORIATextBox, "OnGotFocus", EventArgs.Empty)
            Assert.True(.CmdRicerca.Visible)
            Assert.Equal("R", .CmdRicerca.Text)
            Assert.Equal(.ARCATEGORIATextBox.Right, .CmdRicerca.Left)
            .CmdRicerca.PerformClick()
            Assert.True(.ShowResult.Visible)
            Assert.Equal(4, .ShowResult.Rows.Count)
            ' Double-clicking row 1 of the 4 matches picks BEV, hides the list and fills in the
            ' description.
            Evento(.ShowResult, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 1))
            Assert.False(.ShowResult.Visible)
            Assert.Equal("BEV", .ARCATEGORIATextBox.Text)
            Assert.Equal("Bevande", .ARCATEGORIALabelDesc.Text)

            .ARSCADENZATextBox.Text = "2027-03-04"
            Evento(.ARSCADENZATextBox, "OnGotFocus", EventArgs.Empty)
            Assert.Equal("D", .CmdRicerca.Text)
            .CmdRicerca.PerformClick()
            Assert.True(.Calendario.Visible)
            Assert.Equal(New Date(2027, 3, 4), .Calendario.SelectionStart)
            .Calendario.SetDate(New Date(2027, 4, 9))
            ' SetDate doesn't raise DateSelected, so the event is raised here. It writes the date
            ' back and hides the calendar.
            Evento(.Calendario, "OnDateSelected", New DateRangeEventArgs(New Date(2027, 4, 9), New Date(2027, 4, 9)))
            Assert.False(.Calendario.Visible)
            Assert.Equal(New Date(2027, 4, 9), CDate(.ARSCADENZATextBox.Text))

            ' Leaving the calendar or the list hides it.
            .CmdRicerca.PerformClick()
            Evento(.Calendario, "OnLostFocus", EventArgs.Empty)
            Assert.False(.Calendario.Visible)
            ' The ambiguous "a" shows the list again so that losing focus can hide it.
            Lascia(.ARCATEGORIATextBox, "a")
            Evento(.ShowResult, "OnLostFocus", EventArgs.Empty)
            Evento(.ShowResult, "OnLostFocus", EventArgs.Empty)
            Assert.False(.ShowResult.Visible)
        End With
    End Sub
End Class
