' Provides data-access helpers built on one shared connection string. Each SQLite helper opens a
' fresh connection from ConnectionString, runs one statement and closes it, so ConnectionString
' must be set before any call. The query helpers fill a DataSet or read one value. The NoResult
' helpers return an affected-row count or the last inserted row id. These helpers log failures
' through CreaLog to the XARA_LOG table, or swallow them, instead of throwing. EseguiQueryRicerca
' builds its filter from a form's text boxes via CreaCollectionCampiRicerca. ExecCommand instead
' targets SQL Server through SqlClient with its own connection string and rethrows errors. MD5Hash
' is a standalone hex digest helper.
Imports System.Data
Imports System.Data.SQLite

Public Class IODataBase

    Private Property msPasswordDB As String

    Private Const SQL_ExistDb As String = "SELECT count(name) FROM sys.databases WHERE name = @DbName"

#Region "Proprietà"
    Private Shared mConnessioneDataBase As System.Data.SqlClient.SqlConnection

    Public Shared Property ConnessioneDatabase() As System.Data.SqlClient.SqlConnection
        Get
            Return mConnessioneDataBase
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            mConnessioneDataBase = Value
        End Set
    End Property

    ''' <summary>
    ''' Every SQLite helper and CreaLog reads this value when it opens its own connection, so a
    ''' change applies only to calls made after it.
    ''' </summary>
    Public Shared Property ConnectionString As String
        Get
            Return mConnectionString
        End Get
        Set(value As String)
            mConnectionString = value
        End Set
    End Property
    Private Shared mConnectionString As String

    Public Shared Property UsaOracle As Boolean
        Get
            Return mUsaOracle
        End Get
        Set(value As Boolean)
            mUsaOracle = value
        End Set
    End Property
    Private Shared mUsaOracle As Boolean

    Public Shared Property SQLNow As String
        Get
            Return mSQLNow
        End Get
        Set(value As String)
            mSQLNow = value
        End Set
    End Property
    Private Shared mSQLNow As String

    Public Shared Property ServerIP As String
        Get
            Return mServerIP
        End Get
        Set(value As String)
            mServerIP = value
        End Set
    End Property
    Private Shared mServerIP As String

#End Region

    ''' <summary>
    ''' Resolved by reflection once, when the type initialises, to the declaring class name;
    ''' ExecCommand puts it in its error messages.
    ''' </summary>
    Private Shared ReadOnly mClassName As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name

    ''' <summary>
    ''' Fills a DataSet from a raw SQL string. The result is only assigned after Fill succeeds, so
    ''' on any error the exception is logged and the function returns Nothing, which callers must
    ''' handle.
    ''' </summary>
    Public Shared Function EseguiQuery(ByVal SQL As String) As DataSet
        Dim objConnn As New SQLiteConnection
        objConnn.ConnectionString = mConnectionString

        Dim objDataSet As New DataSet

        Try
            objConnn.Open()

            Dim objComm As New SQLiteCommand(SQL, objConnn)
            Dim objDataAdapter As New SQLiteDataAdapter(objComm)
            objDataAdapter.Fill(objDataSet)

            EseguiQuery = objDataSet

            objComm.Dispose()
            objDataAdapter.Dispose()

        Catch ex As Exception
            CreaLog("Error: " & ex.ToString, "EseguiQuery")
        Finally
            ' Closing in Finally releases the connection whether Fill succeeded or threw.
            objConnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' SQL must already contain a WHERE clause, for example "WHERE 1=1", because each filter is
    ''' appended with " AND ". SQLGroupBy is appended after the filters. Like EseguiQuery, it
    ''' returns Nothing on error.
    ''' </summary>
    Public Shared Function EseguiQueryRicerca(ByVal SQL As String, ByVal MyForm As Form, Optional ByVal SQLGroupBy As String = "") As DataSet
        Dim objConnn As New SQLiteConnection
        objConnn.ConnectionString = ConnectionString

        Dim objDataSet As New DataSet

        Dim ListaParamNomeCampo As String = ""
        Dim ListaParamValoreCampo As String = ""

        ' Both lists come back ";"-separated with a trailing ";", and names and values stay paired
        ' by position.
        CreaCollectionCampiRicerca(MyForm, ListaParamNomeCampo, ListaParamValoreCampo)

        'se necessario creo la clausola where
        Dim ArrNomeCampi() As String = ListaParamNomeCampo.Split(";")
        Dim ArrValoreCampi() As String = ListaParamValoreCampo.Split(";")

        ' The trailing ";" leaves an empty last element, hence Count > 1 and the loop to Count -
        ' 2. Example: "NOME;COD;" and "abc;12*;" give LIKE :NOME and LIKE :COD.
        If ArrNomeCampi.Count > 1 Then

            For i = 0 To (ArrNomeCampi.Count - 2)

                ' LIKE is chosen when the value starts or ends with "*" or the field name ends in
                ' NOME or DESC; otherwise the filter is an equality test. Each placeholder is the
                ' field name prefixed with ":".
                If ArrValoreCampi(i).EndsWith("*") Or ArrValoreCampi(i).StartsWith("*") _
                        Or (ArrNomeCampi(i).EndsWith("NOME") Or ArrNomeCampi(i).EndsWith("DESC")) Then
                    SQL = SQL & " AND " & ArrNomeCampi(i) & " LIKE :" & ArrNomeCampi(i)
                Else
                    SQL = SQL & " AND " & ArrNomeCampi(i) & " = :" & ArrNomeCampi(i)
                End If
            Next

        End If

        'Aggiungo l'eventuale clausola di raggruppamento dei dati
        SQL = SQL & " " & SQLGroupBy

        Try
            objConnn.Open()

            Dim objComm As New SQLiteCommand(SQL, objConnn)
            Dim objDataAdapter As New SQLiteDataAdapter(objComm)

            ' The parameters are rebuilt in the same order and with the same names as the
            ' placeholders added above, so each placeholder gets its value.
            objComm.Parameters.Clear()

            'ricreo i parametri come fatto sopra nel comando SQL
            If ArrNomeCampi.Count > 1 Then
                For i = 0 To (ArrNomeCampi.Count - 2)
                    'metodo usando AddWithValue

                    If ArrNomeCampi(i).EndsWith("NOME") Or ArrNomeCampi(i).EndsWith("DESC") Then
                        objComm.Parameters.AddWithValue(":" & ArrNomeCampi(i), "%" & ArrValoreCampi(i).Replace("*", "") & "%")
                    ElseIf ArrValoreCampi(i).ToUpper.StartsWith("UNION*") Then
                        objComm.Parameters.AddWithValue(":" & ArrNomeCampi(i), ArrValoreCampi(i))
                    Else
                        ' Otherwise "*" turns into "%", so "12*" becomes "12%", a prefix match
                        ' under LIKE, while a value without "*" is bound as it is for the equality
                        ' test.
                        objComm.Parameters.AddWithValue(":" & ArrNomeCampi(i), ArrValoreCampi(i).Replace("*", "%"))
                    End If
                Next

            End If

            objDataAdapter.Fill(objDataSet)
            EseguiQueryRicerca = objDataSet

            objComm.Dispose()
            objDataAdapter.Dispose()

        Catch ex As Exception
            ' Failures are logged under the same application label that EseguiQuery uses.
            CreaLog("Error: " & ex.ToString, "EseguiQuery")
        Finally
            objConnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Walks the control tree depth-first, in child index order. Each TextBox whose text is not "*"
    ''' appends its name with "TextBox" removed, and its text, each followed by ";". Other controls
    ''' without children add nothing.
    ''' </summary>
    Public Shared Sub CreaCollectionCampiRicerca(ByVal ctl As Control, ByRef ListaParamNomeCampo As String, ByRef ListaParamValoreCampo As String)

        Dim MyTextBox As TextBox

        MyTextBox = TryCast(ctl, TextBox)

        If MyTextBox IsNot Nothing Then
            ' A blank box is set to "*" on the form itself and then skipped, so it adds no filter.
            If MyTextBox.Text = "" Then MyTextBox.Text = "*"
            If MyTextBox.Text <> "*" Then
                ListaParamNomeCampo = ListaParamNomeCampo & MyTextBox.Name.Replace("TextBox", "") + ";"
                ListaParamValoreCampo = ListaParamValoreCampo & MyTextBox.Text + ";"
            End If
        ElseIf ctl.Controls.Count > 0 Then
            For i As Integer = 0 To ctl.Controls.Count - 1
                CreaCollectionCampiRicerca(ctl.Controls.Item(i), ListaParamNomeCampo, ListaParamValoreCampo)
            Next

            Return
        End If

    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as text. It returns "" when there are no rows,
    ''' when the value is DBNull (ToString gives ""), or on a logged error.
    ''' </summary>
    Public Shared Function EseguiQueryRicavaSingoloValore(ByVal SQL As String) As String
        Dim objConnn As New SQLiteConnection
        Dim Risultato As String = ""
        objConnn.ConnectionString = ConnectionString
        Dim objDataSet As New DataSet

        Try
            objConnn.Open()

            Dim objComm As New SQLiteCommand(SQL, objConnn)
            Dim objDataAdapter As New SQLiteDataAdapter(objComm)
            objDataAdapter.Fill(objDataSet)

            If (objDataSet.Tables.Count > 0) AndAlso (objDataSet.Tables(0).Rows.Count > 0) Then
                Risultato = objDataSet.Tables(0).Rows(0).Item(0).ToString
            End If

            objComm.Dispose()
            objDataAdapter.Dispose()

        Catch ex As Exception
            CreaLog("Error: " & ex.ToString, "EseguiQueryRicavaSingoloValore")
        Finally
            objConnn.Close()
        End Try

        Return Risultato
    End Function

    ''' <summary>
    ''' Runs the command inside a transaction and returns last_insert_rowid when at least one row
    ''' changed, or 0 otherwise. It overwrites the Connection and Transaction of the caller's
    ''' command.
    ''' </summary>
    Public Shared Function EseguiQueryNoResult1(ByVal comando As SQLite.SQLiteCommand) As Long
        Dim retVal As Object = Nothing
        Dim connessione As SQLiteConnection = Nothing
        Dim transazione As SQLiteTransaction = Nothing

        Try
            connessione = New SQLiteConnection(ConnectionString)
            connessione.Open()

            transazione = connessione.BeginTransaction()

            'ora set il comando con la connection e la transaction
            comando.Connection = connessione
            comando.Transaction = transazione

            'eseguiamo
            Dim giustiInteressati As Integer = comando.ExecuteNonQuery()
            ' A zero or negative count, such as -1 from statements that report no rows, rolls back
            ' and exits, returning the default Long value 0.
            If 0 >= giustiInteressati Then
                'rollback e poi exit
                transazione.Rollback()
                connessione.Close()
                Exit Function
            Else
                'potremmo essere interessati all'ultimo id
                Dim idCommand As New SQLiteCommand("SELECT last_insert_rowid() AS id", connessione, transazione)
                retVal = idCommand.ExecuteScalar

                transazione.Commit()

                'se qualcosa va male facciamo il rollback
                transazione.Rollback()
            End If
        Catch ex As Exception
        Finally
            Try
                ' Rollback and Close errors in cleanup are swallowed by the empty Catch blocks.
                If Not IsNothing(transazione) Then transazione.Rollback()
            Catch
            End Try
            Try
                If Not IsNothing(connessione) Then connessione.Close()
            Catch
            End Try
        End Try

        'altrimenti return di 0
        Return CInt(retVal)
    End Function

    ''' <summary>
    ''' Wraps raw SQL in a new command with no connection; the overload above supplies one.
    ''' </summary>
    Public Shared Function EseguiQueryNoResult1(ByVal sql As String) As Long
        Return EseguiQueryNoResult1(New SQLite.SQLiteCommand(sql))
    End Function

    ''' <summary>
    ''' Executes with no transaction and returns the affected row count. On failure it closes the
    ''' connection, swallows the exception and returns 0, because an Integer initialised to Nothing
    ''' is 0.
    ''' </summary>
    Public Shared Function EseguiQueryNoResult(ByVal comando As SQLite.SQLiteCommand) As Integer
        Dim retVal As Integer = Nothing
        Dim connessione As SQLiteConnection = Nothing

        Try
            connessione = New SQLiteConnection(ConnectionString)
            connessione.Open()

            comando.Connection = connessione

            'eseguiamo
            retVal = comando.ExecuteNonQuery()
            ' The command is disposed only on the success path.
            comando.Dispose()
            connessione.Close()

        Catch ex As Exception
            Try
                If Not IsNothing(connessione) Then connessione.Close()
            Catch
            End Try
        End Try

        'altrimenti return di 0
        Return retVal
    End Function

    Public Shared Function EseguiQueryNoResult(ByVal sql As String) As Integer
        Return EseguiQueryNoResult(New SQLite.SQLiteCommand(sql))
    End Function

    ''' <summary>
    ''' Passes Nothing so that no parameters are added.
    ''' </summary>
    Public Shared Sub ExecCommand(ByVal cnString As String, ByVal command As String, _
    ByVal type As System.Data.CommandType)
        ExecCommand(cnString, command, type, Nothing)
    End Sub

    ''' <summary>
    ''' Targets SQL Server through the caller's connection string, not the shared one. Errors are
    ''' rethrown as an ApplicationException whose message joins mClassName and the running method
    ''' name, with the original exception as InnerException.
    ''' </summary>
    Public Shared Sub ExecCommand(ByVal cnString As String, ByVal command As String, _
    ByVal type As System.Data.CommandType, ByVal params() As System.Data.SqlClient.SqlParameter)
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim cmd As System.Data.SqlClient.SqlCommand
        Try
            cn = New System.Data.SqlClient.SqlConnection()
            cn.ConnectionString = cnString
            cmd = New System.Data.SqlClient.SqlCommand()
            cmd.Connection = cn
            cmd.CommandText = command
            cmd.CommandType = type
            If Not params Is Nothing Then _
            cmd.Parameters.AddRange(params)
            cn.Open()
            cmd.ExecuteNonQuery()
            Return
        Catch ex As Exception
            Throw New ApplicationException(" " & mClassName & "." & _
            System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        Finally
            ' Closes only an opened connection, since the constructor or Open may have failed
            ' first.
            If Not cn Is Nothing AndAlso _
            cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one XARA_LOG row stamped with SQLite local time. Type and the fixed UserID 1 are
    ''' concatenated in as numbers, and the text fields are bound as parameters with Nothing
    ''' replaced by "". Every failure is swallowed, so calling this from a Catch block cannot throw.
    ''' </summary>
    Public Shared Sub CreaLog(ByVal Testo As String, ByVal Applicazione As String, Optional ByVal Type As Integer = 0, Optional ByVal CodPV As String = "")
        Dim objConnn As New SQLiteConnection
        Dim SQL As String
        Dim UserID As Long = 1

        objConnn.ConnectionString = ConnectionString

        SQL = "INSERT INTO XARA_LOG (LGDATE,LGTYPE,LGAPP,LGTEXT,LGUSERID,LGPV) " &
              "VALUES(datetime('now','localtime')," & Type & ",@LGAPP,@LGTEXT," &
              UserID & ",@LGPV)"
        Try

            objConnn.Open()
            Dim objComm As New SQLiteCommand(SQL, objConnn)
            objComm.Parameters.AddWithValue("@LGAPP", If(Applicazione, ""))
            objComm.Parameters.AddWithValue("@LGTEXT", If(Testo, ""))
            objComm.Parameters.AddWithValue("@LGPV", If(CodPV, ""))
            objComm.ExecuteNonQuery()
            objComm.Dispose()
        Catch ex As Exception
        Finally
            objConnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the lowercase hex MD5 of the input's ASCII bytes; ASCIIEncoding turns non-ASCII
    ''' characters into "?" before hashing. On any exception, for example Nothing input, it returns
    ''' "0".
    ''' </summary>
    Public Shared Function MD5Hash(ByVal InputStr As String) As String
        Dim StringBuilder As System.Text.StringBuilder
        Dim inputBytes() As Byte
        Dim hash() As Byte
        Dim L As Integer

        Try

            'Create instance to MD5CryptoServiceProvider class
            Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider()

            'Convert the InputStr Parameter to array of bytes
            inputBytes = System.Text.Encoding.ASCII.GetBytes(InputStr)

            'Compute the hash value from the source
            hash = md5Obj.ComputeHash(inputBytes)

            'Create StringBuilder instance and assign length as double of the Hash bytes length
            L = CInt(hash.Length * 2 + (hash.Length / 8))
            ' A 16-byte hash gives a capacity of 16*2 + 16/8 = 34, enough for the 32 hex
            ' characters.
            StringBuilder = New System.Text.StringBuilder(L)

            'Convert each hash byte from source to hexadecimal string
            For L = 0 To hash.Length - 1
                ' Converting a single byte gives two uppercase hex digits with no dash, for
                ' example 171 gives "AB"; the result is lowercased on return.
                StringBuilder.Append(System.BitConverter.ToString(hash, L, 1))
            Next
            'Return the Hexadecimal string value
            Return StringBuilder.ToString.TrimEnd(" "c).ToLower
        Catch ex As Exception
            Return "0"
        End Try

    End Function

End Class
