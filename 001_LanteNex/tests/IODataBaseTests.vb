''' <summary>
''' Tests IODataBase's SQLite helpers on a small XARA_CLIENTI table. Each test rebuilds the database
''' with TestDb.Nuovo. A bad query returns Nothing and writes a row to XARA_LOG. The single-value
''' call returns "" when no row comes back, and the two no-result calls return affected rows or the
''' new row's id. EseguiQueryRicerca adds filters from text boxes named after columns, wherever
''' those boxes sit in the form.
''' </summary>
Public Class IODataBaseTests

    ''' <summary>
    ''' CLPK is an INTEGER PRIMARY KEY, so the three rows get ids 1 to 3 and later inserts get 4 and
    ''' 5.
    ''' </summary>
    Private Const Clienti As String = "CREATE TABLE XARA_CLIENTI (CLPK INTEGER PRIMARY KEY, CLCOD TEXT, CLNOME TEXT);" &
        "INSERT INTO XARA_CLIENTI (CLCOD, CLNOME) VALUES ('AB1', 'Rossi Mario'), ('AB2', 'Bianchi Anna'), ('CD1', 'Verdi Mario');"

    <Fact>
    Public Sub EseguiQuery_ReturnsRows_AndLogsBadSql()
        TestDb.Nuovo(Clienti)
        Dim ds As DataSet = IODataBase.EseguiQuery("SELECT CLCOD FROM XARA_CLIENTI ORDER BY CLCOD")
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        Assert.Equal("AB1", ds.Tables(0).Rows(0).Item(0))

        ' The failed query leaves one log row with LGAPP "EseguiQuery" and text that contains the
        ' SQL.
        Assert.Null(IODataBase.EseguiQuery("SELECT * FROM NON_ESISTE"))
        Dim log As DataSet = IODataBase.EseguiQuery("SELECT LGAPP, LGTEXT, LGUSERID FROM XARA_LOG")
        Assert.Equal(1, log.Tables(0).Rows.Count)
        Assert.Equal("EseguiQuery", log.Tables(0).Rows(0).Item(0))
        Assert.Contains("NON_ESISTE", CStr(log.Tables(0).Rows(0).Item(1)))
    End Sub

    <Fact>
    Public Sub EseguiQueryRicavaSingoloValore_FirstValueOrEmpty()
        TestDb.Nuovo(Clienti)
        ' Only the first column of the first row is returned.
        Assert.Equal("Bianchi Anna", IODataBase.EseguiQueryRicavaSingoloValore("SELECT CLNOME, CLCOD FROM XARA_CLIENTI WHERE CLCOD = 'AB2'"))
        Assert.Equal("", IODataBase.EseguiQueryRicavaSingoloValore("SELECT CLNOME FROM XARA_CLIENTI WHERE CLCOD = 'ZZ'"))
    End Sub

    <Fact>
    Public Sub EseguiQueryNoResult_ReturnsAffectedRows_NoResult1TheNewId()
        TestDb.Nuovo(Clienti)
        ' Two codes start with AB, so 2 rows change.
        Assert.Equal(2, IODataBase.EseguiQueryNoResult("UPDATE XARA_CLIENTI SET CLNOME = 'X' WHERE CLCOD LIKE 'AB%'"))

        Assert.Equal(4L, IODataBase.EseguiQueryNoResult1("INSERT INTO XARA_CLIENTI (CLCOD, CLNOME) VALUES ('EF1', 'Neri')"))
        Dim cmd As New System.Data.SQLite.SQLiteCommand("INSERT INTO XARA_CLIENTI (CLCOD, CLNOME) VALUES (@c, 'Gialli')")
        cmd.Parameters.AddWithValue("@c", "EF2")
        Assert.Equal(5L, IODataBase.EseguiQueryNoResult1(cmd))
        Assert.Equal("EF2", IODataBase.EseguiQueryRicavaSingoloValore("SELECT CLCOD FROM XARA_CLIENTI WHERE CLPK = 5"))
        ' Nothing changed: no id.
        Assert.Equal(0L, IODataBase.EseguiQueryNoResult1("DELETE FROM XARA_CLIENTI WHERE CLCOD = 'ZZ'"))
    End Sub

    Private Function Ricerca(ByVal Cod As String, ByVal Nome As String) As DataSet
        Using f As New Form
            Dim pannello As New Panel
            f.Controls.Add(pannello)
            ' One box is inside a panel and one is on the form itself, so the search looks through
            ' nested containers.
            pannello.Controls.Add(New TextBox With {.Name = "CLCODTextBox", .Text = Cod})
            f.Controls.Add(New TextBox With {.Name = "CLNOMETextBox", .Text = Nome})
            Dim ds As DataSet = IODataBase.EseguiQueryRicerca("SELECT CLCOD FROM XARA_CLIENTI WHERE 1 = 1", f, "ORDER BY CLCOD")
            ' An empty filter box is rewritten as "*".
            If Cod = "" Then Assert.Equal("*", pannello.Controls(0).Text)
            Return ds
        End Using
    End Function

    Private Function Codici(ByVal ds As DataSet) As String
        Return String.Join(",", ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r.Item(0))))
    End Function

    <Fact>
    Public Sub EseguiQueryRicerca_FiltersFromTheFormTextBoxes()
        TestDb.Nuovo(Clienti)
        Assert.Equal("AB1,AB2,CD1", Codici(Ricerca("", "*")))
        ' A trailing "*" matches by prefix. "mario" matches both names that contain Mario,
        ' whatever the case.
        Assert.Equal("AB1,AB2", Codici(Ricerca("AB*", "*")))
        Assert.Equal("AB2", Codici(Ricerca("AB2", "")))
        Assert.Equal("AB1,CD1", Codici(Ricerca("", "mario")))
    End Sub

    <Fact>
    Public Sub MD5Hash_HexDigitsOrZero()
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", IODataBase.MD5Hash("abc"))
        ' Nothing gives "0" instead of a digest.
        Assert.Equal("0", IODataBase.MD5Hash(Nothing))
    End Sub
End Class
