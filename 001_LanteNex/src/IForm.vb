' Binds a Windows Forms form to one database table whose behaviour is driven by setup tables:
' per-field types, mandatory fields, labels, toolbar buttons and per-user layout. InizializzaForms
' needs FormChiamante, Tabella and TipoForm set first. It wires every TextBox, so focus and
' validation events run VerificaCampi. That call moves a shared button, lookup grid and calendar
' beside the active field. LeggiCampiDB or SvuotaCampi fill the control values and build the
' SQLInsertField/SQLInsertValue lists, which EseguiInserimento then turns into a parameterised
' INSERT. Controls are found by name through reflection on the calling form, so naming conventions
' such as column + "TextBox" carry the data flow.
Option Explicit On

Imports System.Data.SQLite

Public Class IForm
    ''' <summary>
    ''' Indexed with CInt(TipoForm) in the toolbar and user-option queries, so its order must match
    ''' the TipoFormEnum values 0 to 8. For example, FrmModifica = 1 selects "FrmModifica".
    ''' </summary>
    Public Shared TipoFormString As String() =
    {
        "FrmRicerca",
        "FrmModifica",
        "FrmMain",
        "FrmUDC",
        "FrmTelefoni",
        "FrmCampiObbligatori",
        "FrmScaricoOre",
        "FrmDettaglio",
        "FrmRicercaDeleted"
    }

    ''' <summary>
    ''' The form whose controls are walked and whose fields IndividuoControlloDalNome reads by
    ''' reflection. It must be set before InizializzaForms, LeggiCampiDB and any event handler runs.
    ''' </summary>
    Private m_FormChiamante As Form
    Private m_User As String
    Private m_Tabella As String
    ''' <summary>
    ''' Filled from XARA_SETUP_FORM in InizializzaForms, but only when TipoForm is FrmRicerca.
    ''' </summary>
    Private m_SQLRicerca As String
    ''' <summary>
    ''' Column-name prefix. The code forms column names as prefix + "ID", "PK", "ENB", "USER",
    ''' "DATA" and "DATACHANGE", so every table handled here must follow that layout.
    ''' </summary>
    Private m_Prefisso As String
    Private m_Icona As String
    Private m_TipoForm As TipoFormEnum
    ''' <summary>
    ''' One-shot flag. It is set when ValidaCampi_Type opens the grid, so the grid's next LostFocus
    ''' pulls focus back instead of hiding it. ValidaCampi_Type clears it on every run.
    ''' </summary>
    Private m_NonNascondereShowResult As Boolean
    ''' <summary>
    ''' This button and the grid, calendar and status label below are single shared instances.
    ''' GotFocus moves them into the container of whichever TextBox is active.
    ''' </summary>
    Private m_CmdRicerca As Button
    Private m_ShowResult As DataGridView
    Private m_Calendario As MonthCalendar
    Private m_MyStatusBar As ToolStripStatusLabel
    ''' <summary>
    ''' True only while Evento_CmdRicerca_Click validates. It makes UDC and RICERCAID lookups list
    ''' every row instead of filtering on the typed text. Every other path resets it to False.
    ''' </summary>
    Private m_RicercaTutto As Boolean
    Private m_LanguageENG As Boolean

    ''' <summary>
    ''' True means at least one field failed. Checks only ever set it to True (the UDC branch may
    ''' put back the value it had before), so ValidaForm clears it before each run.
    ''' </summary>
    Private Property CheckValidaCampi As Boolean
    ''' <summary>
    ''' Each VerificaCampi call clears it. After a recursive walk it therefore holds only what the
    ''' last visited TextBox left.
    ''' </summary>
    Private Property m_MsgErrore As String

    ''' <summary>
    ''' Comma-terminated column list, for example "ABID, ABNOME, ". The matching value list is
    ''' ":ABID, :ABNOME, ". Both are built by CreaSQLInsert in control-visiting order, and
    ''' EseguiInserimento appends the audit columns after the trailing comma.
    ''' </summary>
    Public Property SQLInsertField As String
    Public Property SQLInsertValue As String
    ''' <summary>
    ''' Used by the UNIVOCO check to leave the current record out of the duplicate search. It is
    ''' compared with the prefix + "ID" column.
    ''' </summary>
    Public Property FieldPK As Long
    Public Property FieldID As Long
    Public Property FieldInfo As String

    Public Property FormChiamante() As Form
        Get
            Return m_FormChiamante
        End Get
        Set(ByVal value As Form)
            m_FormChiamante = value
        End Set
    End Property
    Public Property User() As String
        Get
            Return m_User
        End Get
        Set(ByVal value As String)
            m_User = value
        End Set
    End Property
    Public Property Tabella() As String
        Get
            Return m_Tabella
        End Get
        Set(ByVal value As String)
            m_Tabella = value
        End Set
    End Property
    Public Property SQLRicerca() As String
        Get
            Return m_SQLRicerca
        End Get
        Set(ByVal value As String)
            m_SQLRicerca = value
        End Set
    End Property
    Public Property Prefisso() As String
        Get
            Return m_Prefisso
        End Get
        Set(ByVal value As String)
            m_Prefisso = value
        End Set
    End Property
    Public Property Icona() As String
        Get
            Return m_Icona
        End Get
        Set(ByVal value As String)
            m_Icona = value
        End Set
    End Property
    Public Property TipoForm() As TipoFormEnum
        Get
            Return m_TipoForm
        End Get
        Set(ByVal value As TipoFormEnum)
            m_TipoForm = value
        End Set
    End Property
    Public Property NonNascondereShowResult() As Boolean
        Get
            Return m_NonNascondereShowResult
        End Get
        Set(ByVal value As Boolean)
            m_NonNascondereShowResult = value
        End Set
    End Property
    Public Property CmdRicerca() As Button
        Get
            Return m_CmdRicerca
        End Get
        Set(ByVal value As Button)
            m_CmdRicerca = value
        End Set
    End Property
    Public Property ShowResult() As DataGridView
        Get
            Return m_ShowResult
        End Get
        Set(ByVal value As DataGridView)
            m_ShowResult = value
        End Set
    End Property
    Public Property Calendario() As MonthCalendar
        Get
            Return m_Calendario
        End Get
        Set(ByVal value As MonthCalendar)
            m_Calendario = value
        End Set
    End Property
    Public Property MyStatusBar() As ToolStripStatusLabel
        Get
            Return m_MyStatusBar
        End Get
        Set(ByVal value As ToolStripStatusLabel)
            m_MyStatusBar = value
        End Set
    End Property
    Public Property RicercaTutto() As Boolean
        Get
            Return m_RicercaTutto
        End Get
        Set(ByVal value As Boolean)
            m_RicercaTutto = value
        End Set
    End Property
    Public Property LanguageENG() As Boolean
        Get
            Return m_LanguageENG
        End Get
        Set(ByVal value As Boolean)
            m_LanguageENG = value
        End Set
    End Property


    'Evento On GotFocus della TextBox
    Public Sub Evento_TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Hides both pop-ups, then looks up the field type. Only UDC, RICERCAID and DATA fields
        ' get the button placed flush to the right of the box. For example, a box with Left 100
        ' and Width 150 puts the 27-wide button at 250 and the calendar or grid at 277.
        Dim myParameter As String
        Dim TipoCampo As String

        Dim thisTextBox As TextBox = DirectCast(sender, TextBox)

        myParameter = ""
        CmdRicerca.Visible = False
        Calendario.Visible = False
        TipoCampo = RicavaTipoCampo(thisTextBox, myParameter)

        If TipoCampo = "UDC" Or TipoCampo = "RICERCAID" Or TipoCampo = "DATA" Then
            ' Adding a control to another container's Controls moves it there, so one button
            ' serves every field. The Tag keeps the TextBox name for the click handler to resolve.
            thisTextBox.Parent.Controls.Add(CmdRicerca)
            CmdRicerca.Top = thisTextBox.Top
            CmdRicerca.Left = thisTextBox.Left + thisTextBox.Width
            CmdRicerca.Tag = thisTextBox.Name
            CmdRicerca.Visible = True

            If TipoCampo = "DATA" Then
                ' Evento_CmdRicerca_Click reads this caption to choose between calendar ("D") and
                ' grid ("R"), so the two must stay in step.
                CmdRicerca.Text = "D"
                thisTextBox.Parent.Controls.Add(Calendario)
                Calendario.Top = CmdRicerca.Top
                Calendario.Left = CmdRicerca.Left + CmdRicerca.Width
                Calendario.Tag = thisTextBox.Name
            Else
                CmdRicerca.Text = "R"
                ' The grid is only positioned here and stays hidden. ValidaCampi_Type decides
                ' whether to show it and fills it.
                thisTextBox.Parent.Controls.Add(ShowResult)
                ShowResult.Top = CmdRicerca.Top
                ShowResult.Left = CmdRicerca.Left + CmdRicerca.Width
                CmdRicerca.Tag = thisTextBox.Name
            End If
        End If
    End Sub
    ''' <summary>
    ''' The first focus loss after the grid was opened by validation clears the flag and refocuses
    ''' the grid. Any later loss hides it, so the grid survives the focus change that accompanies
    ''' its opening.
    ''' </summary>
    Public Sub Evento_ShowResult_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_NonNascondereShowResult And ShowResult.Visible Then
            m_NonNascondereShowResult = False
            ShowResult.Focus()
        Else
            ShowResult.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' A header double-click gives RowIndex -1, so the grid closes without a pick. Otherwise column
    ''' 0, the code or ID, is copied into the field and validated again so its description label and
    ''' status message refresh.
    ''' </summary>
    Public Sub Evento_ShowResult_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        ShowResult.Visible = False
        m_RicercaTutto = False
        If e.RowIndex = -1 Then
            Exit Sub
        End If
        ' ShowResult.Tag holds the full control name, such as "ABTIPOTextBox", set when
        ' ValidaCampi_Type opened the grid.
        Dim myControl As Control = Me.IndividuoControlloDalNome(CStr(ShowResult.Tag))
        myControl.Text = CType(ShowResult.Rows(e.RowIndex).Cells(0).Value, String)

        VerificaCampi(myControl)
        MyStatusBar.Text = m_MsgErrore
    End Sub
    ''' <summary>
    ''' Runs validation in search-all mode, so a lookup field fills the grid with every candidate
    ''' row, then resets the flag so later validations filter again. For a date field the calendar
    ''' opens on the field's date, or today when the text is not a date.
    ''' </summary>
    Public Sub Evento_CmdRicerca_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tmpButton As Button = DirectCast(sender, Button)
        Dim myControl As Control
        myControl = Me.IndividuoControlloDalNome(CStr(tmpButton.Tag))

        m_RicercaTutto = True
        VerificaCampi(myControl)
        m_RicercaTutto = False

        If tmpButton.Text = "D" Then
            If IsDate(myControl.Text) Then
                Calendario.SelectionStart = CDate(myControl.Text)
            Else
                Calendario.SelectionStart = DateTime.Now
            End If
            Calendario.Visible = True
            Calendario.BringToFront()
            Calendario.Focus()
        Else
            ShowResult.BringToFront()
        End If

    End Sub
    ''' <summary>
    ''' SelectionStart.Date has no time part, so CStr yields only the date in the current culture.
    ''' Returning focus to the box lets its Validated handler run the DATA check on the written
    ''' text.
    ''' </summary>
    Public Sub Evento_Calendario_DateSelected(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs)
        Calendario.Visible = False
        Dim myControl As Control = Me.IndividuoControlloDalNome(CStr(Calendario.Tag))
        myControl.Text = CStr(Calendario.SelectionStart.Date)
        myControl.Focus()
    End Sub
    Public Sub Evento_Calendario_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Calendario.Visible = False
    End Sub
    ''' <summary>
    ''' Validates the field the user just left in normal filtered mode and shows its message, or
    ''' clears the status text when the message is empty.
    ''' </summary>
    Public Sub Evento_TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        m_RicercaTutto = False
        VerificaCampi(CType(sender, Control))
        m_MyStatusBar.Text = m_MsgErrore
    End Sub
    ''' <summary>
    ''' Returns the first open form whose Name equals nomeForm, or Nothing when none does.
    ''' </summary>
    Public Shared Function VerificaFormAperto(ByVal nomeForm As String) As System.Windows.Forms.Form
        For Each myActiveForm As Form In Application.OpenForms
            If myActiveForm.Name = nomeForm Then
                Return myActiveForm
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' AddHandler does not check for existing subscriptions, so calling this twice on the same
    ''' controls makes every handler run twice. The setup query runs last and needs Tabella already
    ''' set.
    ''' </summary>
    Public Sub InizializzaForms(ByVal CmdRicerca As Button, ByVal ShowResult As DataGridView, ByVal Calendario As MonthCalendar, ByVal MyStatusBar As ToolStripStatusLabel)

        '----CmdRicerca
        CmdRicerca.Visible = False
        ' The button width also sets where the calendar and grid start in GotFocus.
        CmdRicerca.Width = 27
        CmdRicerca.Height = 27
        AddHandler CmdRicerca.Click, AddressOf Evento_CmdRicerca_Click
        m_CmdRicerca = CmdRicerca

        '-----ShowResult
        ShowResult.Visible = False
        ShowResult.ColumnHeadersVisible = False
        ShowResult.RowHeadersVisible = False
        ShowResult.AllowUserToAddRows = False
        ShowResult.AllowUserToDeleteRows = False
        ShowResult.AllowUserToResizeColumns = False
        ShowResult.AllowUserToResizeRows = False
        ' A read-only, single, full-row selection makes the grid a plain pick list for the
        ' double-click handler.
        ShowResult.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ShowResult.ReadOnly = True
        ShowResult.MultiSelect = False
        AddHandler ShowResult.CellDoubleClick, AddressOf Evento_ShowResult_CellDoubleClick
        AddHandler ShowResult.LostFocus, AddressOf Evento_ShowResult_LostFocus
        m_ShowResult = ShowResult

        Calendario.Visible = False
        Calendario.MaxSelectionCount = 1
        AddHandler Calendario.DateSelected, AddressOf Evento_Calendario_DateSelected
        AddHandler Calendario.LostFocus, AddressOf Evento_Calendario_LostFocus
        m_Calendario = Calendario

        m_MyStatusBar = MyStatusBar


        ' Needs FormChiamante set; the walk starts from its Controls.
        UpdateEventiCampiTXT(m_FormChiamante)

        Dim myds As DataSet = Nothing
        ' Only the first matching row is read. When no row exists, SQLRicerca and Prefisso keep
        ' whatever values they had.
        myds = IODataBase.EseguiQuery("SELECT FOSQL_QUERY, FOPREFIX FROM XARA_SETUP_FORM WHERE FOTABLE = '" & m_Tabella & "'")
        If myds.Tables.Count > 0 Then
            If myds.Tables(0).Rows.Count > 0 Then
                If Me.m_TipoForm = TipoFormEnum.FrmRicerca Then
                    m_SQLRicerca = myds.Tables(0).Rows(0).Item(0).ToString
                End If
                m_Prefisso = myds.Tables(0).Rows(0).Item(1).ToString
            End If
        End If
        myds = Nothing

    End Sub

    'Chiamate dalla Selezione Modifica
    Public Sub LeggiCampiDB(ByVal ds As DataSet)
        ' Both lists are emptied before CaricaValori appends one entry per bound control. Without
        ' the reset, a second load would repeat every column in the INSERT.
        SQLInsertField = ""
        SQLInsertValue = ""

        'Questa sub pulisce tutte le Txtbox stabilmente sta solo nel recordset Modifica
        CaricaValori(m_FormChiamante, ds)
    End Sub

    ''' <summary>
    ''' Clears only TextBoxes under ctl and appends their names to the insert lists without emptying
    ''' them first.
    ''' </summary>
    Public Sub SvuotaCampi(ByVal ctl As Control)
        PulisciTextBox(ctl)
    End Sub

    ''' <summary>
    ''' A positive key means an edit. The current row is copied into the history table, a new row is
    ''' inserted with the same ID, and the old row is deleted by its PK. Zero means a new record
    ''' whose ID is max + 1. On success ChiavePrimaria receives the ID and the result is True; every
    ''' failure path restores the cursor and returns False.
    ''' </summary>
    Public Function EseguiInserimento(ByVal FormUsata As Form, ByRef ChiavePrimaria As Long) As Boolean
        ' The loops below retry while the count is 0 and Retry is at most MAX_RETRY. That gives
        ' three attempts in all: the first, then Retry 1, then Retry 2.
        Const MAX_RETRY As Integer = 1
        Dim Retry As Integer
        Dim Risultato As Long
        Dim MyQuery As String
        FormUsata.Cursor = Cursors.WaitCursor
        Dim CHKBX As CheckBox
        Dim DATEPTX As DateTimePicker
        Dim TXT As TextBox
        Dim VecchiaPK As String = ""
        Dim Newpk As String = ""

        If ChiavePrimaria > 0 Then
            ' Replace turns every "XARA" in the table name into "REV", so XARA_T is copied to
            ' REV_T. INSERT … SELECT * matches columns by position, so both tables need the same
            ' column layout.
            MyQuery = "INSERT INTO " & m_Tabella.Replace("XARA", "REV") & " SELECT * FROM " & m_Tabella & " WHERE " & m_Prefisso & "ID = " & ChiavePrimaria
            Risultato = IODataBase.EseguiQueryNoResult(MyQuery)
            While Not (Risultato > 0 Or Retry > MAX_RETRY)
                Retry += 1
                IODataBase.CreaLog("Update fallito nr. " & Retry.ToString & " SQL= " & MyQuery, "Errore Update", 0, "")
                Risultato = IODataBase.EseguiQueryNoResult(MyQuery)
            End While
            ' Failing the history copy stops before any insert, leaving the table untouched.
            If Risultato = 0 Then
                FormUsata.Cursor = Cursors.Default
                Return False
            End If

            'Recupero PK
            VecchiaPK = IODataBase.EseguiQueryRicavaSingoloValore("SELECT " & m_Prefisso & "PK FROM " & m_Tabella & " WHERE " & m_Prefisso & "ID = " & ChiavePrimaria) 'Al momento è un semplice valore
        Else
            '-----Vado a vedere che record c'è prima e restituisco il dato
            Dim SQLQuery As String
            ' Gives the highest ID. The code treats an empty result as an empty table and starts
            ' numbering at 1.
            SQLQuery = "SELECT max(" & m_Prefisso & "ID) FROM " & m_Tabella & "  ORDER BY " & m_Prefisso & "ID DESC"
            Newpk = IODataBase.EseguiQueryRicavaSingoloValore(SQLQuery)

            ' For new rows the creation-date placeholder becomes SQLite's local current time. This
            ' relies on CreaSQLInsert's ":NAME, " format, and the binding loop skips that same
            ' field.
            SQLInsertValue = SQLInsertValue.Replace(":" & m_Prefisso & "DATA,", "datetime('now','localtime'),")
        End If

        ' With prefix AB and fields ABID, ABNOME this becomes INSERT INTO T (ABID, ABNOME,
        ' ABDATACHANGE, ABENB, ABUSER) values (:ABID, :ABNOME,  datetime('now','localtime'), 1,
        ' 'user'). Quotes in the user name are doubled by TestoSQL.
        MyQuery = "INSERT INTO " & m_Tabella & " (" & SQLInsertField & " " & m_Prefisso & "DATACHANGE, " & m_Prefisso & "ENB, " & m_Prefisso & "USER) values (" & SQLInsertValue & " datetime('now','localtime'), 1, '" & TestoSQL(m_User) & "')"

        ' This connection and transaction cover only the INSERT. The history copy and the later
        ' delete go through IODataBase on their own.
        Dim scSrc As New SQLiteConnection(IODataBase.ConnectionString)
        Dim mySQLCmd As SQLiteCommand
        Try
            scSrc.Open()

            mySQLCmd = New SQLiteCommand(MyQuery, scSrc)


            Dim trsSrc As SQLiteTransaction
            trsSrc = scSrc.BeginTransaction

            mySQLCmd.Parameters.Clear()

            ' Each listed field is bound from the control named field + "TextBox", else +
            ' "ChkBox", else + "DateTimePicker". A field with none of these gets no parameter.
            ' Retry is reused here as the loop index, which is why it is reset before the delete
            ' retries.
            Dim vecID() As String = SQLInsertField.Split(","c)
            For Retry = 0 To UBound(vecID, 1)
                If vecID(Retry).Trim <> "" Then
                    If ChiavePrimaria = 0 And vecID(Retry).Trim = m_Prefisso & "DATA" Then

                    Else
                        TXT = CType(Me.IndividuoControlloDalNome(vecID(Retry).Trim & "TextBox"), TextBox)
                        If TXT IsNot Nothing Then
                            ' Text of a DATA field that parses as a date is bound as a DateTime,
                            ' and anything else as text.
                            If IsDate(TXT.Text) AndAlso RicavaTipoCampo(TXT, "") = "DATA" Then
                                mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, DateTime.Parse(TXT.Text))
                            Else
                                mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, TXT.Text)
                            End If
                        Else
                            ' Check boxes are stored as the strings "1" and "0", matching
                            ' CaricaValori, which checks the box only for "1".
                            CHKBX = CType(Me.IndividuoControlloDalNome(vecID(Retry).Trim & "ChkBox"), CheckBox)
                            If CHKBX IsNot Nothing Then
                                If CHKBX.Checked Then
                                    mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, "1")
                                Else
                                    mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, "0")
                                End If
                            Else
                                DATEPTX = CType(Me.IndividuoControlloDalNome(vecID(Retry).Trim & "DateTimePicker"), DateTimePicker)
                                If DATEPTX IsNot Nothing Then
                                    ' An unchecked picker writes DBNull, which CaricaValori later
                                    ' reads back as unchecked.
                                    If DATEPTX.Checked Then
                                        mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, DateTime.Parse(DATEPTX.Text))
                                    Else
                                        mySQLCmd.Parameters.AddWithValue(":" & vecID(Retry).Trim, DBNull.Value)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' For example, a stored maximum of "41" gives 42. The ID parameter is overwritten, so
            ' this needs the ID column among the bound fields. The new ID is written into the ID
            ' box so the form shows it.
            If ChiavePrimaria = 0 Then
                If (Newpk = "") Then
                    Newpk = "1"
                Else
                    Newpk = (CDbl(Newpk) + 1).ToString
                End If
                mySQLCmd.Parameters(":" & m_Prefisso & "ID").Value = CDbl(Newpk)
                TXT = CType(Me.IndividuoControlloDalNome(m_Prefisso & "IDTextBox"), TextBox)
                TXT.Text = Newpk
            Else
                ' An edit keeps the same ID, because the record is replaced by a new row rather
                ' than updated in place.
                Newpk = CStr(ChiavePrimaria)
            End If

            ' Commit happens only after ExecuteNonQuery succeeds. Any exception goes to the Catch,
            ' which logs the SQL, shows the error and returns False without committing.
            mySQLCmd.Transaction = trsSrc
            mySQLCmd.ExecuteNonQuery()

            trsSrc.Commit()

            trsSrc.Dispose()
            mySQLCmd.Dispose()
        Catch ex As Exception
            IODataBase.CreaLog("Errore Salvataggio Record " & m_Tabella & " ID = " & ChiavePrimaria & "Errore: " & ex.ToString, "Inserimento", 0, "")
            IODataBase.CreaLog("SQL = " & MyQuery, "Inserimento", 0, "")
            MessageBox.Show("Errore durante l'inserimento:" & ex.ToString)
            scSrc.Close()
            FormUsata.Cursor = Cursors.Default
            Return False
        Finally
            scSrc.Close()
        End Try

        ' Runs only after the new row is committed, so until this delete succeeds the old and new
        ' rows share the same ID. If all three attempts fail, the method returns False with the
        ' new row already saved.
        If ChiavePrimaria > 0 Then
            Retry = 0
            MyQuery = "DELETE FROM " & m_Tabella & " WHERE " & m_Prefisso & "PK = " & VecchiaPK
            Risultato = IODataBase.EseguiQueryNoResult(MyQuery)
            While Not (Risultato > 0 Or Retry > MAX_RETRY)
                Retry += 1
                IODataBase.CreaLog("DELETE fallito nr. " & Retry.ToString & " SQL= " & MyQuery, "Errore Update", 0, "")
                Risultato = IODataBase.EseguiQueryNoResult(MyQuery)
            End While
            If Risultato = 0 Then
                FormUsata.Cursor = Cursors.Default
                Return False
            End If
        End If
        ' Passes the assigned or kept ID back through the ByRef argument.
        ChiavePrimaria = CLng(Newpk)
        FormUsata.Cursor = Cursors.Default
        Return True
    End Function
    ' E' solo la creazione della Barra degli Strumeni dia la visualizzazione non vi è GoTo
    Public Sub CreaToolbar(ByVal ToolBar As ToolStrip)
        ' Buttons come from XARA_SETUP_TOOLBAR rows for this table, form type and language, in
        ' TOORDER order. When there are none, the 'GENERICO' rows for the form type are used. If
        ' even those are empty, a single "XARA" image button is added.
        Dim myDS As DataSet = Nothing
        Dim myimg As Image
        Dim FiltroLingua As String

        'Lingua
        If Me.LanguageENG = False Then
            FiltroLingua = " AND TOLANG = 'IT' "
        Else
            FiltroLingua = " AND TOLANG = 'EN' "
        End If

        ' For example, Tabella T on FrmModifica in Italian selects rows with TOTABLE 'T', TOFORM
        ' 'FrmModifica' and TOLANG 'IT'.
        Dim SQLToolBar As String = "SELECT * FROM XARA_SETUP_TOOLBAR WHERE TOTABLE = '" & m_Tabella & "' AND TOFORM = '" & TipoFormString(CInt(m_TipoForm)) & "'" & FiltroLingua & " ORDER BY TOORDER"

        myDS = IODataBase.EseguiQuery(SQLToolBar)
        If myDS.Tables.Count > 0 Then
            If myDS.Tables(0).Rows.Count = 0 Then
                ' The fallback query has no language filter, so generic rows for every language
                ' are loaded.
                SQLToolBar = "SELECT * FROM XARA_SETUP_TOOLBAR WHERE TOTABLE = 'GENERICO' AND TOFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "' ORDER BY TOORDER"
                myDS = IODataBase.EseguiQuery(SQLToolBar)
            End If
        Else
            SQLToolBar = "SELECT * FROM XARA_SETUP_TOOLBAR WHERE TOTABLE = 'GENERICO' AND TOFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "' ORDER BY TOORDER"
            myDS = IODataBase.EseguiQuery(SQLToolBar)

        End If

        ' The ImageList is replaced and the items cleared on each call, so calling again rebuilds
        ' the toolbar rather than appending.
        Dim MyImmagini As New Immagini
        ToolBar.ImageList = MyImmagini.ImgToolBar
        ToolBar.Items.Clear()
        Dim MyInd As Integer

        If myDS.Tables(0).Rows.Count > 0 Then
            With myDS.Tables(0)
                For MyInd = 0 To .Rows.Count - 1
                    ' ImageList.Images by key gives Nothing for an unknown key; such rows get the
                    ' "XARA" image instead.
                    myimg = MyImmagini.ImgToolBar.Images(.Rows(MyInd).Item("TOIMAGE").ToString)
                    If myimg Is Nothing Then
                        ToolBar.Items.Add(.Rows(MyInd).Item("TOKEY").ToString, MyImmagini.ImgToolBar.Images.Item("XARA"))
                    Else
                        ToolBar.Items.Add(.Rows(MyInd).Item("TOKEY").ToString, MyImmagini.ImgToolBar.Images.Item(.Rows(MyInd).Item("TOIMAGE").ToString))
                    End If

                    ' The just-added item is at Count - 1. Its Tag carries TOKEY so click handlers
                    ' can tell buttons apart.
                    ToolBar.Items.Item(ToolBar.Items.Count - 1).Tag = .Rows(MyInd).Item("TOKEY").ToString()
                    ToolBar.Items.Item(ToolBar.Items.Count - 1).ToolTipText = .Rows(MyInd).Item("TOTOOLTIP").ToString
                    ToolBar.Items.Item(ToolBar.Items.Count - 1).TextImageRelation = TextImageRelation.ImageAboveText
                Next
            End With
        Else
            ToolBar.Items.Add(MyImmagini.ImgToolBar.Images.Item("XARA"))
        End If

    End Sub

    ''' <summary>
    ''' VerificaCampi on a container checks every nested TextBox, so the result covers the whole
    ''' subtree of ctl.
    ''' </summary>
    Public Function ValidaForm(ByVal ctl As Control) As Boolean
        CheckValidaCampi = False
        VerificaCampi(ctl)
        Return CheckValidaCampi
    End Function
    ' Verifica i Campi ed attività SQL facoltative
    Public Sub VerificaCampi(ByVal ctl As Control)

        ' With Resume Next, an exception inside any check, such as a missing label or a failed
        ' query, skips that statement and continues. A broken field therefore does not stop the
        ' walk.
        On Error Resume Next
        m_MsgErrore = ""

        'Verifica se il controllo è un TextBox
        Dim TXT As TextBox = TryCast(ctl, TextBox)
        If TXT IsNot Nothing Then
            ' Resetting to white first means a field is red only if it failed during this run.
            ctl.BackColor = Color.White
            'Verifica se il campo è Obligatorio Campi obbligatori  FrmModifica
            If m_TipoForm = TipoFormEnum.FrmModifica Then
                ValidaCampi_Obbligatori(ctl)
            End If
            ValidaCampi_Type(ctl)
        Else
            ' Only non-TextBox controls are recursed into; a TextBox's own children are not
            ' visited.
            If ctl.Controls.Count > 0 Then
                For i As Integer = 0 To ctl.Controls.Count - 1
                    VerificaCampi(ctl.Controls(i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' A label whose name ends in "Label" gets its caption from the setup tables; for example,
    ''' ABNOMELabel uses field ABNOME. Every other label, including the "LabelDesc" description
    ''' labels, is blanked.
    ''' </summary>
    Public Sub RicavaEtichetteRicors(ByVal ctl As Control)
        On Error Resume Next
        Dim lbl As Label = TryCast(ctl, Label)
        If lbl IsNot Nothing Then
            If lbl.Name.Remove(0, lbl.Name.Length - 5) = "Label" Then
                lbl.Text = RicavaEtichette(Tabella, lbl.Name.Replace("Label", ""))
            Else
                lbl.Text = ""
            End If
        Else
            If ctl.Controls.Count > 0 Then
                For i As Integer = 0 To ctl.Controls.Count - 1
                    RicavaEtichetteRicors(ctl.Controls(i))
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Looks for the exact table/field alias or a generic one named "ZZ" plus the field without its
    ''' first two characters, so ABNOME also matches generic ZZNOME. Sorting on LBFIELD takes the
    ''' first row, so ABNOME wins over ZZNOME when both exist. When neither exists the fallback text
    ''' is returned, not an empty string.
    ''' </summary>
    Public Function RicavaEtichette(ByVal Tabella As String, ByVal NomeCampo As String) As String
        Dim SQLQuery As String
        Dim MyDs As DataSet
        SQLQuery = "SELECT LBALIAS FROM XARA_SETUP_LABEL WHERE (LBTABLE ='" & Tabella & "' AND LBFIELD ='" & NomeCampo & "') OR (LBTABLE ='GENERICO' AND LBFIELD='ZZ" & NomeCampo.Substring(2, NomeCampo.Length - 2) & "') ORDER BY LBFIELD ASC"
        MyDs = IODataBase.EseguiQuery(SQLQuery)
        If MyDs.Tables.Count > 0 Then
            If MyDs.Tables(0).Rows.Count > 0 Then
                Return MyDs.Tables(0).Rows(0).Item(0).ToString
            End If
        End If
        Return "(" & NomeCampo & ") Etichetta Non Dispobile"
    End Function

    ''' <summary>
    ''' Keyed on the control name without "TextBox". When no row exists, the result is "" and
    ''' Parameter is left unchanged. It queries the database on every focus and validation of a
    ''' field.
    ''' </summary>
    Public Function RicavaTipoCampo(ByVal ctl As Control, ByRef Parameter As String) As String
        Dim SQLQuery As String
        Dim MyDs As DataSet
        SQLQuery = "SELECT FTTYPE, FTPARAM FROM XARA_SETUP_FIELDTYPE WHERE (FTTABLE ='" & Tabella & "' AND FTFIELD='" & ctl.Name.Replace("TextBox", "") & "')"
        MyDs = IODataBase.EseguiQuery(SQLQuery)
        If MyDs.Tables.Count > 0 Then
            If MyDs.Tables(0).Rows.Count > 0 Then
                Parameter = MyDs.Tables(0).Rows(0).Item(1).ToString
                Return MyDs.Tables(0).Rows(0).Item(0).ToString
            End If
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Relies on the form storing each control in an instance field named "_" + control name. Case
    ''' is ignored and private fields are included. A name with no such field returns Nothing, and
    ''' callers check for that.
    ''' </summary>
    Public Function IndividuoControlloDalNome(ByVal Nome As String) As Control
        Dim field As System.Reflection.FieldInfo = Me.m_FormChiamante.GetType().GetField("_" & Nome, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Public)

        If field Is Nothing Then Return Nothing

        Dim valore As Object = field.GetValue(m_FormChiamante)
        Return CType(valore, Control)

    End Function

#Region "Informazione di Sistema:: non Modificabili da parte dell'Utente"
    ''' <summary>
    ''' Only UPDATEs are issued, so the rows must already exist; LeggeImpostazioni inserts them on
    ''' first load. For grid forms Griglia must be passed, because its columns are saved by index j.
    ''' Window state and location are saved for every form type.
    ''' </summary>
    Public Sub SalvaImpostazioni(Optional ByVal Griglia As DataGridView = Nothing)
        If Me.TipoForm = TipoFormEnum.FrmRicerca Or Me.TipoForm = TipoFormEnum.FrmTelefoni Or Me.TipoForm = TipoFormEnum.FrmDettaglio Or
        Me.TipoForm = TipoFormEnum.FrmRicercaDeleted Then
            Dim j As Integer
            For j = 0 To Griglia.ColumnCount - 1
                ''''---- UPDATE COLONNE WIDTH <-----
                IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & Griglia.Columns(j).Width & "' WHERE UPTYPE = 'COLUMSWIDTH' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPVALUE1 = '" & j & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
                ''''---- UPDATE POSIZIONI <-----
                IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & Griglia.Columns(j).DisplayIndex & "' WHERE UPTYPE = 'COLUMSPOS' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPVALUE1 = '" & j & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            Next
            If Griglia.SortedColumn Is Nothing Then
                '''''---UPDATE COlonna su cui applicare L'ORDINAMENTO <-----
                IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '-1' WHERE UPTYPE = 'COLUMS_ORDER' AND UPVALUE1 = 'COLUMS' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            Else
                ' When no column is sorted, -1 is stored, and LeggeImpostazioni then skips
                ' sorting.
                IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & Griglia.SortedColumn.Index & "' WHERE UPTYPE = 'COLUMS_ORDER' AND UPVALUE1 = 'COLUMS' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
                '''''---UPDATE TIPO  -- ASC = 0 / DESC = 1 -->
                IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & CInt(Griglia.SortOrder) & "' WHERE UPTYPE = 'COLUMS_ORDER' AND UPVALUE1 = 'TYPE' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            End If
        End If
        '''' -----UPDATE STATO SCHERMO <-----
        IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & CInt(m_FormChiamante.WindowState) & "' WHERE UPTYPE = 'WINDOWS_FORM' AND UPVALUE1 = 'STATE' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
        ''''----UPDATE Posizione X e Y <-----
        IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & m_FormChiamante.Location.X & "' WHERE UPTYPE = 'WINDOWS_FORM' AND UPVALUE1 = 'POSITION_X' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
        IODataBase.EseguiQueryNoResult("UPDATE XARA_USER_OPTION SET UPVALUE2 = '" & m_FormChiamante.Location.Y & "' WHERE UPTYPE = 'WINDOWS_FORM' AND UPVALUE1 = 'POSITION_Y' AND UPNAME = '" & m_Tabella & "' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
    End Sub
    ''' <summary>
    ''' Each setting is read back. When a setting is missing, the current value is inserted as its
    ''' default and Def is set, which stops the sort or location from being applied on that run. Def
    ''' is not cleared before the window section, so a freshly created sort row also skips restoring
    ''' the location.
    ''' </summary>
    Public Sub LeggeImpostazioni(Optional ByRef Griglia As DataGridView = Nothing)
        Dim mydt As DataSet = Nothing
        Dim i As Integer ' kee trak of Index
        Dim Def As Boolean '----qui mi dice se ha definito tutto 
        Dim Posx As Integer
        Dim Posy As Integer

        If Me.TipoForm = TipoFormEnum.FrmRicerca Or Me.TipoForm = TipoFormEnum.FrmTelefoni Or Me.TipoForm = TipoFormEnum.FrmDettaglio Or
        Me.TipoForm = TipoFormEnum.FrmRicercaDeleted Then
            Dim j As Integer
            '''----estraggo la larghezza delle colonne<-----
            mydt = IODataBase.EseguiQuery("SELECT UPVALUE1, UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'COLUMSWIDTH' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            If mydt.Tables.Count > 0 Then
                If mydt.Tables(0).Rows.Count > 0 Then
                    For i = 0 To mydt.Tables(0).Rows.Count - 1 '--assegno i valori della larghezza colonne e poso. colonne<-----
                        ' UPVALUE1 holds the column index. Saved indexes at or beyond the current
                        ' column count are ignored, so a grid with fewer columns still loads.
                        j = CType(mydt.Tables(0).Rows(i).Item(0).ToString, Int32)
                        If j < Griglia.Columns.Count Then
                            Griglia.Columns(j).Width = CType(mydt.Tables(0).Rows(i).Item(1).ToString, Int32)
                        End If
                    Next
                Else
                    For j = 0 To Griglia.Columns.Count - 1
                        ''''''----Creo colonna Width <----
                        IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPNAME, UPUSER, UPVALUE1, UPVALUE2, UPFORM )" & _
                                                        "VALUES ('COLUMSWIDTH','" & m_Tabella & "','" & TestoSQL(m_User) & "','" & j & "','" & Griglia.Columns(j).Width & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")

                    Next

                End If
            End If
            '''----estraggo le posizioni colonne<-----
            mydt = IODataBase.EseguiQuery("SELECT UPVALUE1, UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'COLUMSPOS' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CType(Me.TipoForm, Integer)) & "'")
            If mydt.Tables.Count > 0 Then
                If mydt.Tables(0).Rows.Count > 0 Then '' --assegno i valori dei  Displays  colonne <-----
                    For i = 0 To mydt.Tables(0).Rows.Count - 1
                        j = CType(mydt.Tables(0).Rows(i).Item(0).ToString, Int32)
                        If j < Griglia.Columns.Count Then
                            Griglia.Columns(j).DisplayIndex = CType(mydt.Tables(0).Rows(i).Item(1).ToString, Int32)
                        End If
                    Next
                Else
                    For j = 0 To Griglia.Columns.Count - 1
                        IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPNAME, UPUSER, UPVALUE1, UPVALUE2, UPFORM )" & _
                                                        "VALUES ('COLUMSPOS','" & m_Tabella & "', '" & TestoSQL(m_User) & "','" & j & "', '" & Griglia.Columns(j).DisplayIndex & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
                    Next
                End If
            End If
            ' by default il Def è false
            Def = False
            '''----estraggo la colonna  per Ordinare<-----
            mydt = IODataBase.EseguiQuery("SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'COLUMS_ORDER' AND UPVALUE1 = 'COLUMS' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            If mydt.Tables.Count > 0 Then
                If mydt.Tables(0).Rows.Count > 0 Then
                    ' Posx and Posy hold the sort column and direction here, then are reused for
                    ' the window X and Y.
                    Posx = CType(mydt.Tables(0).Rows(0).Item(0).ToString, Int32)
                Else
                    IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPVALUE1, UPVALUE2, UPNAME, UPUSER, UPFORM )" & _
                                                    "VALUES ('COLUMS_ORDER', 'COLUMS', '-1', '" & m_Tabella & "','" & TestoSQL(m_User) & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
                    Def = True
                End If
            End If
            '''--estraggo il sistema di ordinamento 0 . Asc = 1 Desc<-----
            mydt = IODataBase.EseguiQuery("SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'COLUMS_ORDER' AND UPVALUE1 = 'TYPE' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
            If mydt.Tables.Count > 0 Then
                If mydt.Tables(0).Rows.Count > 0 Then
                    Posy = CType(mydt.Tables(0).Rows(0).Item(0).ToString, Int32)
                Else
                    IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPVALUE1, UPVALUE2, UPNAME, UPUSER, UPFORM )" & _
                                                      "VALUES ('COLUMS_ORDER', 'TYPE', '0', '" & m_Tabella & "','" & TestoSQL(m_User) & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
                    Def = True
                End If
            End If
            ' For example, a stored column of 2 with type 2 sorts Columns(2) by 2 - 1 =
            ' Descending. A stored column of -1 leaves the grid unsorted.
            If Def = False Then
                If Posx <> -1 Then ' default è -1 cio di non applicare nulla'
                    Griglia.Sort(Griglia.Columns(Posx), CType(Posy - 1, System.ComponentModel.ListSortDirection))
                End If
            End If
        End If
        '''----estraggo lo stato Schermo <-----
        mydt = IODataBase.EseguiQuery("SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'WINDOWS_FORM' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPVALUE1 = 'STATE' AND UPFORM = '" & TipoFormString(CType(Me.TipoForm, Integer)) & "'")
        If mydt.Tables.Count > 0 Then
            If mydt.Tables(0).Rows.Count > 0 Then
                ' The stored integer is used as a FormWindowState: 0 Normal, 1 Minimized, 2
                ' Maximized.
                m_FormChiamante.WindowState = CType(mydt.Tables(0).Rows(0).Item(0).ToString, Int32)
            Else
                IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPVALUE1, UPVALUE2, UPNAME, UPUSER, UPFORM )" & _
                                                "VALUES ('WINDOWS_FORM', 'STATE', '" & CInt(m_FormChiamante.WindowState) & "', '" & m_Tabella & "','" & TestoSQL(m_User) & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
            End If
        End If

        ' le posizioni
        '''----estraggo la Posizione X <-----
        mydt = IODataBase.EseguiQuery("SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'WINDOWS_FORM' AND UPVALUE1 = 'POSITION_X' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
        If mydt.Tables.Count > 0 Then
            If mydt.Tables(0).Rows.Count > 0 Then
                Posx = CType(mydt.Tables(0).Rows(0).Item(0).ToString, Int32)
            Else
                IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPVALUE1, UPVALUE2, UPNAME, UPUSER, UPFORM )" & _
                                                "VALUES ('WINDOWS_FORM', 'POSITION_X', '" & m_FormChiamante.Location.X & "', '" & m_Tabella & "','" & TestoSQL(m_User) & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
                Def = True
            End If
        End If

        '''----estraggo la Posizione Y <-----
        mydt = IODataBase.EseguiQuery("SELECT UPVALUE2 FROM XARA_USER_OPTION WHERE UPTYPE = 'WINDOWS_FORM' AND UPVALUE1 = 'POSITION_Y' AND UPUSER = '" & TestoSQL(m_User) & "' AND UPNAME = '" & m_Tabella & "' AND UPFORM = '" & TipoFormString(CInt(Me.TipoForm)) & "'")
        If mydt.Tables.Count > 0 Then
            If mydt.Tables(0).Rows.Count > 0 Then
                Posy = CType(mydt.Tables(0).Rows(0).Item(0).ToString, Int32)
            Else
                IODataBase.EseguiQueryNoResult("INSERT INTO XARA_USER_OPTION (UPTYPE, UPVALUE1, UPVALUE2, UPNAME, UPUSER, UPFORM )" & _
                                                "VALUES ('WINDOWS_FORM', 'POSITION_Y', '" & m_FormChiamante.Location.Y & "', '" & m_Tabella & "','" & TestoSQL(m_User) & "', '" & TipoFormString(CInt(Me.TipoForm)) & "')")
                Def = True
            End If
        End If
        ' The location is restored only when both X and Y rows already existed.
        If Def = False Then ' non applicare se formbale a default '
            m_FormChiamante.Location = New Point(Posx, Posy)
        End If
    End Sub
#End Region

#Region "PRIVATE"
    ''' <summary>
    ''' Only TextBoxes are cleared and added to the insert lists. A list built by this alone has no
    ''' check box or picker columns.
    ''' </summary>
    Private Sub PulisciTextBox(ByVal ctl As Control)
        Dim thisTextBox As TextBox = TryCast(ctl, TextBox)
        If thisTextBox IsNot Nothing Then
            thisTextBox.Text = String.Empty
            CreaSQLInsert(thisTextBox.Name.Replace("TextBox", ""))
        Else
            If ctl.Controls.Count > 0 Then
                For i As Integer = 0 To ctl.Controls.Count - 1
                    PulisciTextBox(ctl.Controls(i))
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads only the first row of the first table into controls named column + suffix. A Nothing
    ''' DataSet clears TextBoxes and CheckBoxes and sets DateTimePickers to now and unchecked.
    ''' </summary>
    Private Sub CaricaValori(ByVal ctl As Control, ByVal ds As DataSet)
        ' With Resume Next, a control whose name has no matching column keeps its old value. Its
        ' name is still appended to the insert lists.
        On Error Resume Next
        Dim thisTextBox As TextBox = TryCast(ctl, TextBox)
        Dim myDateTimePicker As DateTimePicker
        Dim myCheckBox As CheckBox

        myDateTimePicker = TryCast(ctl, DateTimePicker)
        myCheckBox = TryCast(ctl, CheckBox)

        If thisTextBox IsNot Nothing Then
            ' We found a textbox
            If thisTextBox.Name.IndexOf("TextBox") > 0 Then
                If ds IsNot Nothing Then
                    thisTextBox.Text = ds.Tables(0).Rows(0).Item(thisTextBox.Name.Replace("TextBox", "")).ToString
                Else
                    thisTextBox.Text = ""
                End If
                ' Loaded values go through the type check, so lookup fields get their description
                ' labels and codes are normalised on load.
                ValidaCampi_Type(ctl)
                CreaSQLInsert(thisTextBox.Name.Replace("TextBox", ""))
            End If
        Else
            If myCheckBox IsNot Nothing Then
                If myCheckBox.Name.IndexOf("ChkBox") > 0 Then
                    ' Only the stored value "1" checks the box; any other value, or no record,
                    ' clears it.
                    If ds IsNot Nothing Then
                        myCheckBox.Checked = (ds.Tables(0).Rows(0).Item(myCheckBox.Name.Replace("ChkBox", "")).ToString = "1")
                    Else
                        myCheckBox.Checked = False
                    End If
                    CreaSQLInsert(myCheckBox.Name.Replace("ChkBox", ""))
                End If
            Else
                If myDateTimePicker IsNot Nothing Then
                    If ds IsNot Nothing Then
                        ' A null date shows the current time but leaves the picker unchecked, so
                        ' saving writes DBNull back rather than that time.
                        If Not (IsDBNull(ds.Tables(0).Rows(0).Item(myDateTimePicker.Name.Replace("DateTimePicker", "")))) Then
                            myDateTimePicker.Value = CDate(ds.Tables(0).Rows(0).Item(myDateTimePicker.Name.Replace("DateTimePicker", "")))
                            myDateTimePicker.Checked = True
                        Else
                            myDateTimePicker.Value = Now
                            myDateTimePicker.Checked = False
                        End If
                    Else
                        myDateTimePicker.Value = Now
                        myDateTimePicker.Checked = False
                    End If
                    CreaSQLInsert(myDateTimePicker.Name.Replace("DateTimePicker", ""))
                Else
                    ' Recursion happens only into controls that are none of the three bound types.
                    If ctl.Controls.Count > 0 Then
                        For i As Integer = 0 To ctl.Controls.Count - 1
                            CaricaValori(ctl.Controls(i), ds)
                        Next
                    End If
                End If
            End If
        End If
    End Sub
    ' Crea Query Iserimento
    Private Sub CreaSQLInsert(ByVal NomeCampo As String)
        ' For example, ABNOME adds "ABNOME, " and ":ABNOME, ". Placeholder names equal column
        ' names with a colon, which EseguiInserimento relies on when binding each field.
        SQLInsertField += NomeCampo & ", "
        SQLInsertValue += ":" & NomeCampo & ", "
    End Sub
    ' Raddoppia gli apici di un valore da inserire tra apici in una query
    Private Function TestoSQL(ByVal valore As String) As String
        ' Nothing becomes an empty string. Otherwise each quote is doubled, so it's becomes it''s
        ' for use inside a quoted SQL literal.
        If valore Is Nothing Then
            Return ""
        End If
        Return valore.Replace("'", "''")
    End Function
    Private Sub ValidaCampi_Obbligatori(ByVal ctl As Control)
        ' A field with any text passes without a query. An empty one fails only when
        ' XARA_SETUP_CampiObbligatori lists this table and field.
        If ctl.Text <> "" Then
            Exit Sub
        End If
        Dim SQLQuery As String
        Dim MyDs As DataSet
        SQLQuery = "SELECT * FROM XARA_SETUP_CampiObbligatori WHERE (COTABLE ='" & Tabella & "' AND COFIELD='" & ctl.Name.Replace("TextBox", "") & "')"
        MyDs = IODataBase.EseguiQuery(SQLQuery)

        If MyDs.Tables.Count > 0 Then
            If MyDs.Tables(0).Rows.Count > 0 Then
                ctl.BackColor = Color.Red
                CheckValidaCampi = True
                m_MsgErrore = "Campo " & RicavaEtichette(Tabella, ctl.Name.Replace("TextBox", "")) & " obbligatorio"
            End If
        End If

    End Sub
    Private Sub ValidaCampi_Type(ByVal ctl As Control)
        Dim MyDs As DataSet
        Dim Parameter As String = ""
        ' Cleared on every check, so a grid opened by an earlier field does not resist hiding.
        ' Only opening the grid below sets it again.
        m_NonNascondereShowResult = False
        Dim TipoCampo As String = RicavaTipoCampo(ctl, Parameter)
        Dim NomeCampon As String
        Dim lbl As Label
        Dim tmptxt As String
        Dim OrderBy As Boolean

        ' Outside search-all mode, an empty lookup field on edit forms, or "*" (any value) on the
        ' search form, is accepted and only its description label is cleared.
        If Not m_RicercaTutto AndAlso ((ctl.Text = "*" And m_TipoForm = TipoFormEnum.FrmRicerca) Or (ctl.Text = "" And Not m_TipoForm = TipoFormEnum.FrmRicerca)) AndAlso (TipoCampo = "UDC" Or TipoCampo = "RICERCAID") Then '-- se è un texbox  con *
            lbl = CType(Me.IndividuoControlloDalNome(ctl.Name.Replace("TextBox", "LabelDesc")), Label)
            If lbl IsNot Nothing Then
                lbl.Text = ""
            End If
        Else
            ' A field with no configured type is not checked and keeps no message.
            If TipoCampo = "" Then
                Exit Sub
            End If
            MyDs = Nothing
            Select Case TipoCampo
                Case "UDC"
                    Dim SQLQueryBase As String
                    Dim FallitoPrima As Boolean = CheckValidaCampi
                    ' On the search form an empty field does not meet the earlier test, so the
                    ' second Exit here accepts it.
                    If m_RicercaTutto = False Then
                        If ctl.Text = "*" And m_TipoForm = TipoFormEnum.FrmRicerca Then
                            Exit Sub
                        End If
                        If ctl.Text = "" Then
                            Exit Sub
                        End If
                    End If
                    ' The code is trimmed and upper-cased in the box itself before it is looked
                    ' up. The Parameter from the field-type table is the UDC type.
                    ctl.Text = ctl.Text.Trim.ToUpper
                    SQLQueryBase = "SELECT UDCID,UDCNAME from XARA_UDC WHERE UDCTYPE = '" & Parameter & "'"
                    'verifico se esiste il campo Descrizione e nel caso modifica la descrizione
                    lbl = CType(Me.IndividuoControlloDalNome(ctl.Name.Replace("TextBox", "LabelDesc")), Label)
                    ' Exactly one row is a match and fills the description. Zero rows mark the
                    ' field red, which the name search below may undo.
                    MyDs = IODataBase.EseguiQuery(SQLQueryBase & " AND UDCID = '" & ctl.Text.Replace("'", "''") & "'")
                    If MyDs.Tables.Count > 0 Then

                        If MyDs.Tables(0).Rows.Count = 1 Then
                            If lbl IsNot Nothing Then
                                lbl.Text = MyDs.Tables(0).Rows(0).Item(1).ToString
                            End If
                        Else
                            ctl.BackColor = Color.Red
                            CheckValidaCampi = True
                            m_MsgErrore = "Valore non consentito"
                        End If
                        ' In search-all mode every code of this type is reloaded ordered by name
                        ' for the grid, whatever the exact match found.
                        If m_RicercaTutto Then
                            SQLQueryBase = SQLQueryBase & " ORDER BY UDCNAME"
                            MyDs = IODataBase.EseguiQuery(SQLQueryBase)
                            OrderBy = True

                        Else ' ricerca per Parametri
                            ' After a failed exact match the text is searched as part of the name.
                            ' One hit adopts that code and clears the error. Several hits, or
                            ' none, leave the field red and open the grid with the candidates.
                            If ctl.BackColor = Color.Red Then
                                SQLQueryBase = SQLQueryBase & " AND UDCNAME LIKE '%" & ctl.Text.Replace("'", "''") & "%'"
                                SQLQueryBase = SQLQueryBase & " ORDER BY UDCNAME"
                                MyDs = IODataBase.EseguiQuery(SQLQueryBase)
                                If MyDs.Tables(0).Rows.Count = 1 Then
                                    ctl.Text = MyDs.Tables(0).Rows(0).Item(0).ToString
                                    ' The flag goes back to its value before the failed exact
                                    ' match above, so an earlier failed field still counts.
                                    CheckValidaCampi = FallitoPrima
                                    ctl.BackColor = Color.White
                                    If lbl IsNot Nothing Then
                                        lbl.Text = MyDs.Tables(0).Rows(0).Item(1).ToString
                                    End If
                                Else
                                    OrderBy = True
                                End If
                            End If
                        End If
                    End If
                Case "NUMBER"
                    ' An empty value passes. Only non-empty text that IsNumeric rejects fails.
                    If IsNumeric(ctl.Text) = False And ctl.Text <> "" Then
                        ctl.BackColor = Color.Red
                        CheckValidaCampi = True
                        m_MsgErrore = "Il Valore deve essere numerico"
                    End If
                Case "UNIVOCO"
                    If m_TipoForm = TipoFormEnum.FrmModifica Then
                        'controllo che il campo non sia a Null oppure vuoto
                        If ctl.Text = "" Then
                            Exit Sub
                        End If

                        Dim vecparameter() As String
                        ' Parameter is "length,char". For example, 6,"0" pads "42" to "000042";
                        ' the quotes around the character are stripped before CChar.
                        If Parameter <> "" Then
                            'riempio a sinistra il valore solo se parameter non è vuoto
                            vecparameter = Parameter.Split(","c)
                            tmptxt = ctl.Text
                            If tmptxt.Length < CInt(vecparameter(0)) Then
                                ctl.Text = tmptxt.PadLeft(CInt(vecparameter(0)), CChar(vecparameter(1).Replace(Chr(34), "")))
                            End If
                        End If

                        NomeCampon = ctl.Name.Replace("TextBox", "")
                        ' Only enabled rows (ENB = 1) count as duplicates, and the current record
                        ' is left out through FieldPK.
                        tmptxt = "SELECT * FROM " & Tabella & " WHERE " & Prefisso & "ENB = 1 AND " & NomeCampon & " = '" & ctl.Text.Replace("'", "''") & "' AND " & Prefisso & "ID <> " & FieldPK
                        MyDs = IODataBase.EseguiQuery(tmptxt)
                        If MyDs.Tables.Count > 0 Then
                            If MyDs.Tables(0).Rows.Count > 0 Then
                                ctl.BackColor = Color.Red
                                CheckValidaCampi = True
                                m_MsgErrore = "Il Valore esiste di già"
                            End If
                        End If
                    End If
                Case "RICERCAID"
                    Dim vecparameter() As String
                    Dim NomeTabella As String
                    Dim NomeCampo As String
                    Dim SQLwhere As String = ""
                    If m_RicercaTutto = False Then
                        If ctl.Text = "*" And m_TipoForm = TipoFormEnum.FrmRicerca Then
                            Exit Sub
                        End If
                        If ctl.Text = "" Then
                            Exit Sub
                        End If
                    End If
                    ' Parameter is "TABLE;PREFIX" with an optional third part appended as an extra
                    ' AND condition. For example, "T;AB" builds SELECT ABID, ABNOME FROM T WHERE
                    ' ABENB = 1.
                    vecparameter = Parameter.Split(";"c)
                    NomeTabella = vecparameter(0)
                    NomeCampo = vecparameter(1)
                    If UBound(vecparameter) > 1 Then
                        SQLwhere = vecparameter(2)
                    End If
                    Dim SQLQuery As String = "SELECT " & NomeCampo & "ID, " & NomeCampo & "NOME FROM " & NomeTabella & " WHERE " & NomeCampo & "ENB = 1"
                    If SQLwhere <> "" Then
                        SQLQuery &= " AND " & SQLwhere
                    End If

                    'verifico se esiste il campo Descrizione e nel caso modifica la descrizione
                    lbl = CType(Me.IndividuoControlloDalNome(ctl.Name.Replace("TextBox", "LabelDesc")), Label)
                    ' The description is cleared before the lookup, so a failed lookup never
                    ' leaves a stale name.
                    If lbl IsNot Nothing Then lbl.Text = ""

                    ' Numeric text is looked up by ID. Text starting with "*" but longer than "*"
                    ' is looked up by the ALKY column, only for controls named ZAALKY…. Anything
                    ' else is treated as part of a name.
                    If IsNumeric(ctl.Text) Or (ctl.Text.StartsWith("*") And ctl.Text <> "*") Then ' Ricerca per ID (numerico) o Nomekey (inizia per *)
                        If IsNumeric(ctl.Text) Then
                            ' Formatting with "R" and the invariant culture writes the number with
                            ' a dot decimal separator whatever the user's locale.
                            MyDs = IODataBase.EseguiQuery(SQLQuery & " AND " & NomeCampo & "ID = " & CDbl(ctl.Text).ToString("R", System.Globalization.CultureInfo.InvariantCulture))
                        ElseIf ctl.Name.StartsWith("ZAALKY") Then

                            ctl.Text = ctl.Text.ToUpper
                            MyDs = IODataBase.EseguiQuery(SQLQuery & " AND " & NomeCampo & "ALKY = '" & ctl.Text.Replace("*", "").Replace("'", "''") & "'")
                        End If
                        ' With no lookup run ("*key" on a field other than ZAALKY) MyDs stays
                        ' Nothing, and the value is rejected as no match.
                        If MyDs Is Nothing OrElse MyDs.Tables.Count > 0 Then
                            If MyDs IsNot Nothing AndAlso MyDs.Tables(0).Rows.Count = 1 Then
                                If lbl IsNot Nothing Then
                                    lbl.Text = MyDs.Tables(0).Rows(0).Item(1).ToString
                                End If
                                ' A "*key" match replaces the text with the found ID, so only IDs
                                ' are saved.
                                If ctl.Text.StartsWith("*") Then
                                    ctl.Text = MyDs.Tables(0).Rows(0).Item(0).ToString
                                End If
                            Else
                                ctl.BackColor = Color.Red
                                CheckValidaCampi = True
                                m_MsgErrore = "Valore non consentito"
                            End If
                            ' In search-all mode the grid then lists every enabled row ordered by
                            ' ID, after the single-value check above.
                            If m_RicercaTutto Then
                                SQLQuery &= " ORDER BY " & NomeCampo & "ID"
                                MyDs = IODataBase.EseguiQuery(SQLQuery)
                                OrderBy = True
                            End If
                        End If
                    Else ' Ricerca per NOME con % 
                        ' The name search needs the grid. Without it the field is simply marked
                        ' red.
                        If ShowResult IsNot Nothing Then
                            If m_RicercaTutto = False Then
                                ' For example, "ros" adds AND ABNOME LIKE '%ros%' ORDER BY ABNOME.
                                ' In search-all mode there is no name filter and rows are ordered
                                ' by ID.
                                SQLQuery = SQLQuery & " AND " & NomeCampo & "NOME LIKE '%" & ctl.Text.Replace("'", "''") & "%'"
                                SQLQuery &= " ORDER BY " & NomeCampo & "NOME"
                            Else
                                SQLQuery &= " ORDER BY " & NomeCampo & "ID"
                            End If
                            ' Ricerca via showresult
                            MyDs = IODataBase.EseguiQuery(SQLQuery)
                            If MyDs.Tables.Count > 0 Then
                                ' One hit adopts its ID and description. No hits is an error with
                                ' a message. Several hits mark the field red without a message and
                                ' open the grid to choose.
                                If MyDs.Tables(0).Rows.Count = 1 Then
                                    If lbl IsNot Nothing Then
                                        lbl.Text = MyDs.Tables(0).Rows(0).Item(1).ToString
                                    End If
                                    ctl.Text = MyDs.Tables(0).Rows(0).Item(0).ToString
                                ElseIf MyDs.Tables(0).Rows.Count = 0 Then
                                    ctl.BackColor = Color.Red
                                    CheckValidaCampi = True
                                    m_MsgErrore = "Valore non permesso"
                                Else
                                    OrderBy = True
                                    ctl.BackColor = Color.Red
                                    CheckValidaCampi = True
                                End If
                            Else
                                ShowResult.DataSource = Nothing
                            End If
                        Else
                            If IsNumeric(ctl.Text) = False Then
                                m_MsgErrore = "Il Valore deve essere numerico"
                            Else
                                m_MsgErrore = "Valore non consentito"
                            End If
                            ctl.BackColor = Color.Red
                            CheckValidaCampi = True
                        End If
                    End If

                Case "DATA"
                    ' An empty field, and "*" on the search form, skip the date check.
                    If ctl.Text <> "" And Not (ctl.Text = "*" And m_TipoForm = TipoFormEnum.FrmRicerca) Then
                        If IsDate(ctl.Text) Then
                            ' A valid date longer than 10 characters keeps only the text before
                            ' its first space, which drops a time part.
                            If ctl.Text.Length > 10 Then
                                ctl.Text = ctl.Text.Split(" "c)(0)
                            End If
                        Else
                            m_MsgErrore = "Deve essere una Data"
                            ctl.BackColor = Color.Red
                            CheckValidaCampi = True
                        End If
                    End If
            End Select

            'Visualizzazione dei dati trovati
            If OrderBy = True Then
                If MyDs.Tables.Count > 0 Then
                    ShowResult.DataSource = MyDs.Tables(0).DefaultView
                    ShowResult.Tag = ctl.Name
                    ShowResult.Columns(0).Width = 40
                    ShowResult.Columns(1).Width = 240
                    Dim rRighe As Long = MyDs.Tables(0).Rows.Count
                    If rRighe > 5 Then
                        ShowResult.Height = 110
                    Else
                        ShowResult.Height = CInt(22 * rRighe)
                    End If
                    ShowResult.Width = 300
                    ShowResult.Visible = True
                    ' Set after the grid takes focus, so its next LostFocus refocuses the grid
                    ' instead of hiding it.
                    m_NonNascondereShowResult = True
                    ShowResult.BringToFront()
                    ShowResult.Focus()
                End If
            End If

            ' The message is prefixed with the field's label, as in "Nome: Valore non consentito".
            ' RicavaEtichette returns its fallback text rather than "" when no label row exists,
            ' so the control name is used only for an empty alias.
            If m_MsgErrore <> "" Then
                NomeCampon = ctl.Name.Replace("TextBox", "")
                tmptxt = RicavaEtichette(Tabella, NomeCampon)
                If tmptxt = "" Then
                    m_MsgErrore = ctl.Name & ": " & m_MsgErrore
                Else
                    m_MsgErrore = tmptxt & ": " & m_MsgErrore
                End If
            End If
        End If

    End Sub
    Private Sub UpdateEventiCampiTXT(ByVal myControlIN As Control)
        ' Recursion runs before the type test, so every TextBox at any depth is wired, except the
        ' one named TxtSearch.
        For Each controllo As Control In myControlIN.Controls
            UpdateEventiCampiTXT(controllo)
            If TypeOf controllo Is TextBox Then
                If controllo.Name <> "TxtSearch" Then
                    AddHandler controllo.Validated, AddressOf Evento_TextBox_Validated
                    AddHandler controllo.GotFocus, AddressOf Evento_TextBox_GotFocus
                End If
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The values are indexes into TipoFormString. Member 5 is named CampiObbligatori, but queries
    ''' use the array text "FrmCampiObbligatori".
    ''' </summary>
    Public Enum TipoFormEnum
        FrmRicerca = 0
        FrmModifica = 1
        FrmMain = 2
        FrmUDC = 3
        FrmTelefoni = 4
        CampiObbligatori = 5
        FrmScaricoOre = 6
        FrmDettaglio = 7
        FrmRicercaDeleted = 8

    End Enum
End Class
