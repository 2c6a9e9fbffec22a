Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh SQLite file made from the LanteNex schema, set as IODataBase.ConnectionString.
''' </summary>
Public Module TestDb
    Public Function Nuovo(Optional ByVal ExtraSql As String = "") As String
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "lantenex_" & Guid.NewGuid().ToString("N") & ".db")
        IODataBase.ConnectionString = "Data Source=" & path
        Dim schema As String = File.ReadAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XaraSchema.sql"))
        IODataBase.EseguiQueryNoResult(schema & ExtraSql)
        Return path
    End Function
End Module
