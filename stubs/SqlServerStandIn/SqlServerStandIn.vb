' Stand-in for SQL Server, for IODataBase.ExecCommand where no server can be had. It speaks only
' the part of TDS 7.4 that SqlClient uses for ExecCommand (prelogin, login, SQL batch, and an RPC
' to sp_executesql) and runs each statement in a SQLite file. Not a database server.
' Usage: mono SqlServerStandIn.exe <port> <sqlite file>; it listens on 127.0.0.1 only.
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module SqlServerStandIn
    Private Const SpExecuteSql As Integer = 10
    Private ReadOnly Collazione As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private FileDati As String

    Sub Main(ByVal args As String())
        FileDati = args(1)
        Dim Ascolto As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Ascolto.Start()
        Console.WriteLine("In ascolto su 127.0.0.1," & args(0))
        Do
            Dim Client As TcpClient = Ascolto.AcceptTcpClient()
            Dim Servizio As New Thread(Sub() Servi(Client)) With {.IsBackground = True}
            Servizio.Start()
        Loop
    End Sub

    Private Sub Servi(ByVal Client As TcpClient)
        Try
            Using Flusso As NetworkStream = Client.GetStream()
                Dim Tipo As Byte
                Dim Dati As Byte() = Nothing
                While LeggiMessaggio(Flusso, Tipo, Dati)
                    Select Case Tipo
                        Case &H12 : Invia(Flusso, Prelogin())
                        Case &H10 : Invia(Flusso, Login())
                        Case &H1 : Invia(Flusso, Esegui(TestoBatch(Dati), New List(Of SQLiteParameter)))
                        Case &H3 : Invia(Flusso, Rpc(Dati))
                    End Select
                End While
            End Using
        Catch ex As IOException
        Finally
            Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The text of a SQL batch: ALL_HEADERS, whose first four bytes give its length, then UCS-2.
    ''' </summary>
    Private Function TestoBatch(ByVal Dati As Byte()) As String
        Dim Intestazioni As Integer = CInt(BitConverter.ToUInt32(Dati, 0))
        Return Encoding.Unicode.GetString(Dati, Intestazioni, Dati.Length - Intestazioni)
    End Function

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message.
    ''' </summary>
    Private Function LeggiMessaggio(ByVal Flusso As Stream, ByRef Tipo As Byte, ByRef Dati As Byte()) As Boolean
        Dim Messaggio As New MemoryStream
        Dim Intestazione(7) As Byte
        Do
            If Not Leggi(Flusso, Intestazione) Then Return False
            Tipo = Intestazione(0)
            Dim Corpo((Intestazione(2) * 256 + Intestazione(3)) - 9) As Byte
            If Not Leggi(Flusso, Corpo) Then Return False
            Messaggio.Write(Corpo, 0, Corpo.Length)
        Loop Until (Intestazione(1) And 1) = 1
        Dati = Messaggio.ToArray()
        Return True
    End Function

    Private Function Leggi(ByVal Flusso As Stream, ByVal Buffer As Byte()) As Boolean
        Dim Letti As Integer = 0
        While Letti < Buffer.Length
            Dim n As Integer = Flusso.Read(Buffer, Letti, Buffer.Length - Letti)
            If n = 0 Then Return False
            Letti += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends one reply as a single tabular-result packet.
    ''' </summary>
    Private Sub Invia(ByVal Flusso As Stream, ByVal Dati As Byte())
        Dim Lunghezza As Integer = Dati.Length + 8
        Dim Pacchetto As New List(Of Byte) From {&H4, &H1, CByte(Lunghezza >> 8), CByte(Lunghezza And &HFF), 0, 0, 1, 0}
        Pacchetto.AddRange(Dati)
        Flusso.Write(Pacchetto.ToArray(), 0, Pacchetto.Count)
    End Sub

    ''' <summary>
    ''' Version and "encryption not supported", so the client stays in plain text.
    ''' </summary>
    Private Function Prelogin() As Byte()
        Return {&H0, 0, 11, 0, 6, &H1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, &H2}
    End Function

    Private Function Login() As Byte()
        Dim Risposta As New BinaryWriter(New MemoryStream)
        ' ENVCHANGE: the collation that string parameters are sent with.
        Risposta.Write(CByte(&HE3)) : Risposta.Write(CUShort(8)) : Risposta.Write(CByte(7))
        Risposta.Write(CByte(5)) : Risposta.Write(Collazione) : Risposta.Write(CByte(0))
        ' LOGINACK: T-SQL, TDS 7.4, program name and version.
        Dim Nome As Byte() = Encoding.Unicode.GetBytes("SqlServerStandIn")
        Risposta.Write(CByte(&HAD)) : Risposta.Write(CUShort(1 + 4 + 1 + Nome.Length + 4)) : Risposta.Write(CByte(1))
        Risposta.Write(New Byte() {&H74, 0, 0, &H4}) : Risposta.Write(CByte(Nome.Length \ 2)) : Risposta.Write(Nome)
        Risposta.Write(New Byte() {16, 0, 0, 0})
        Fine(Risposta, 0, 0)
        Return CType(Risposta.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' DONE token with its status and row count.
    ''' </summary>
    Private Sub Fine(ByVal Risposta As BinaryWriter, ByVal Stato As UShort, ByVal Righe As Long)
        Risposta.Write(CByte(&HFD)) : Risposta.Write(Stato) : Risposta.Write(CUShort(0)) : Risposta.Write(Righe)
    End Sub

    ''' <summary>
    ''' ERROR token followed by DONE with the error flag.
    ''' </summary>
    Private Function Errore(ByVal Numero As Integer, ByVal Testo As String) As Byte()
        Dim Risposta As New BinaryWriter(New MemoryStream)
        Dim Messaggio As Byte() = Encoding.Unicode.GetBytes(Testo)
        Risposta.Write(CByte(&HAA)) : Risposta.Write(CUShort(4 + 1 + 1 + 2 + Messaggio.Length + 1 + 1 + 4))
        Risposta.Write(Numero) : Risposta.Write(CByte(1)) : Risposta.Write(CByte(16))
        Risposta.Write(CUShort(Testo.Length)) : Risposta.Write(Messaggio)
        Risposta.Write(CByte(0)) : Risposta.Write(CByte(0)) : Risposta.Write(1)
        Fine(Risposta, 2, 0)
        Return CType(Risposta.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Runs the statement in SQLite and answers with its affected row count or its error.
    ''' </summary>
    Private Function Esegui(ByVal Sql As String, ByVal Parametri As List(Of SQLiteParameter)) As Byte()
        Try
            Dim Righe As Integer
            Using Connessione As New SQLiteConnection("Data Source=" & FileDati), Comando As New SQLiteCommand(Sql, Connessione)
                Connessione.Open()
                Comando.Parameters.AddRange(Parametri.ToArray())
                Righe = Math.Max(Comando.ExecuteNonQuery(), 0)
            End Using
            Dim Risposta As New BinaryWriter(New MemoryStream)
            Fine(Risposta, &H10, Righe)
            Return CType(Risposta.BaseStream, MemoryStream).ToArray()
        Catch ex As SQLiteException
            Return Errore(50000, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An RPC: sp_executesql with the statement, its declarations and the parameters; a stored
    ''' procedure by name is not found, since SQLite has none.
    ''' </summary>
    Private Function Rpc(ByVal Dati As Byte()) As Byte()
        Dim Lettore As New BinaryReader(New MemoryStream(Dati))
        Lettore.BaseStream.Position = Lettore.ReadUInt32()
        Dim LunghezzaNome As UShort = Lettore.ReadUInt16()
        If LunghezzaNome <> &HFFFF Then
            Return Errore(2812, "Could not find stored procedure '" & Encoding.Unicode.GetString(Lettore.ReadBytes(LunghezzaNome * 2)) & "'.")
        End If
        If Lettore.ReadUInt16() <> SpExecuteSql Then Return Errore(2812, "Only sp_executesql is served.")
        Lettore.ReadUInt16()
        Dim Valori As New List(Of SQLiteParameter)
        While Lettore.BaseStream.Position < Dati.Length
            Dim Nome As String = Encoding.Unicode.GetString(Lettore.ReadBytes(Lettore.ReadByte() * 2))
            Lettore.ReadByte()
            Valori.Add(New SQLiteParameter(Nome, LeggiValore(Lettore)))
        End While
        ' The first two are the statement and its declarations.
        Dim Sql As String = CStr(Valori(0).Value)
        Valori.RemoveRange(0, 2)
        Return Esegui(Sql, Valori)
    End Function

    ''' <summary>
    ''' One parameter's TYPE_INFO and value, for the types SqlClient sends here: int, nvarchar (a
    ''' null of any type comes as nvarchar), datetime and float.
    ''' </summary>
    Private Function LeggiValore(ByVal Lettore As BinaryReader) As Object
        Select Case Lettore.ReadByte()
            Case &H26
                Lettore.ReadByte()
                Select Case Lettore.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CInt(Lettore.ReadByte())
                    Case 2 : Return CInt(Lettore.ReadInt16())
                    Case 4 : Return Lettore.ReadInt32()
                    Case Else : Return Lettore.ReadInt64()
                End Select
            Case &HE7
                Lettore.ReadUInt16()
                Lettore.ReadBytes(5)
                Dim Lunghezza As UShort = Lettore.ReadUInt16()
                If Lunghezza = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Lettore.ReadBytes(Lunghezza))
            Case &H6F
                Lettore.ReadByte()
                If Lettore.ReadByte() = 0 Then Return DBNull.Value
                Dim Giorni As Integer = Lettore.ReadInt32()
                Return New DateTime(1900, 1, 1).AddDays(Giorni).AddMilliseconds(Lettore.ReadUInt32() * 10.0 / 3.0)
            Case &H6D
                Lettore.ReadByte()
                Select Case Lettore.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return CDbl(Lettore.ReadSingle())
                    Case Else : Return Lettore.ReadDouble()
                End Select
            Case Else
                Throw New NotSupportedException("Tipo di parametro non gestito")
        End Select
    End Function
End Module
