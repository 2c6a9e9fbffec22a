Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' IODataBase.ExecCommand against the SQL Server stand-in of stubs/, started on a free loopback
''' port with its own SQLite file.
''' </summary>
Public Class ExecCommandTests
    Implements IDisposable

    Private ReadOnly Server As Process
    Private ReadOnly Connessione As String
    Private ReadOnly FileDati As String = Path.Combine(Path.GetTempPath(), "server_" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' Port 0 lets the system pick a free port. The listener is stopped so the server process
        ' can bind that port.
        Dim Libera As New TcpListener(IPAddress.Loopback, 0)
        Libera.Start()
        Dim Porta As Integer = CType(Libera.LocalEndpoint, IPEndPoint).Port
        Libera.Stop()
        ' The server runs under mono with the port and its data file as arguments. The quotes keep
        ' paths with spaces whole.
        Server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe") & """ " & Porta & " """ & FileDati & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server prints its first line, so no test connects before then.
        Server.StandardOutput.ReadLine()
        ' Pooling=false makes every ExecCommand open its own connection, and Connect Timeout=5
        ' limits the wait once the server has been killed.
        Connessione = "Server=127.0.0.1," & Porta & ";User ID=sa;Password=prova;Pooling=false;Connect Timeout=5"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ExecCommand_WrapsServerErrors kills the server itself, so Kill is skipped when it has
        ' already exited.
        If Server.HasExited Then Return
        Server.Kill()
        Server.WaitForExit()
    End Sub

    <Fact>
    Public Sub ExecCommand_RunsStatementsOnTheServer()
        IODataBase.ExecCommand(Connessione, "CREATE TABLE CLIENTI (ID INTEGER, NOME TEXT, NATO TEXT, NOTE TEXT)", CommandType.Text)
        IODataBase.ExecCommand(Connessione, "INSERT INTO CLIENTI VALUES (1, 'Rossi', NULL, 'senza parametri')", CommandType.Text)
        ' Parameters cover an integer, text, a DateTime with a time, and DBNull.
        IODataBase.ExecCommand(Connessione, "INSERT INTO CLIENTI VALUES (@ID, @NOME, @NATO, @NOTE)", CommandType.Text, {
            New SqlParameter("@ID", 2), New SqlParameter("@NOME", "Bianchi"),
            New SqlParameter("@NATO", New DateTime(1980, 5, 17, 10, 30, 0)), New SqlParameter("@NOTE", DBNull.Value)})

        ' The rows are checked by reading the server's SQLite file directly through IODataBase.
        IODataBase.ConnectionString = "Data Source=" & FileDati
        Dim ds As DataSet = IODataBase.EseguiQuery("SELECT ID, NOME, NATO, NOTE IS NULL FROM CLIENTI ORDER BY ID")
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal("Rossi", ds.Tables(0).Rows(0).Item(1))
        Dim Riga As DataRow = ds.Tables(0).Rows(1)
        ' "NOTE IS NULL" gives 1, so the DBNull parameter was stored as NULL.
        Assert.Equal({"2", "Bianchi", "1"}, {Riga.Item(0).ToString(), Riga.Item(1).ToString(), Riga.Item(3).ToString()})
        Assert.Equal(New DateTime(1980, 5, 17, 10, 30, 0), CDate(Riga.Item(2)))
    End Sub

    <Fact>
    Public Sub ExecCommand_WrapsServerErrors()
        Dim Errore = Assert.Throws(Of ApplicationException)(Sub() IODataBase.ExecCommand(Connessione, "INSERT INTO MANCA VALUES (1)", CommandType.Text))
        ' Every failure becomes an ApplicationException with this fixed message, and the
        ' SqlException is kept as its inner exception.
        Assert.Equal(" IODataBase.ExecCommand", Errore.Message)
        Assert.Contains("no such table: MANCA", CType(Errore.InnerException, SqlException).Errors(0).Message)

        Errore = Assert.Throws(Of ApplicationException)(Sub() IODataBase.ExecCommand(Connessione, "sp_manca", CommandType.StoredProcedure))
        Assert.Equal("Could not find stored procedure 'sp_manca'.", CType(Errore.InnerException, SqlException).Errors(0).Message)

        Server.Kill()
        Server.WaitForExit()
        ' With the server gone, the connection fails within the timeout and is wrapped the same
        ' way.
        Errore = Assert.Throws(Of ApplicationException)(Sub() IODataBase.ExecCommand(Connessione, "SELECT 1", CommandType.Text))
        Assert.Equal(" IODataBase.ExecCommand", Errore.Message)
        Assert.IsType(Of SqlException)(Errore.InnerException)
    End Sub
End Class
