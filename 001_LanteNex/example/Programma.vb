Imports System.IO

''' <summary>
''' Example of LanteNex: a search form and an edit form for the XARA_ARTICOLI table. The optional
''' argument is the database file, made on first start from XaraSchema.sql and Esempio.sql.
''' </summary>
Public Module Programma
    Sub Main(ByVal args As String())
        PreparaDatabase(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "esempio.db")))
        Application.Run(New FrmRicerca)
    End Sub

    Public Sub PreparaDatabase(ByVal Percorso As String)
        Dim Nuovo As Boolean = Not File.Exists(Percorso)
        IODataBase.ConnectionString = "Data Source=" & Percorso
        If Nuovo Then
            Dim Cartella As String = AppDomain.CurrentDomain.BaseDirectory
            IODataBase.EseguiQueryNoResult(File.ReadAllText(Path.Combine(Cartella, "XaraSchema.sql")) & File.ReadAllText(Path.Combine(Cartella, "Esempio.sql")))
        End If
    End Sub

    ''' <summary>
    ''' Names each control after its WithEvents field, as the designer does; IForm finds fields by
    ''' these names.
    ''' </summary>
    Friend Sub NominaControlli(ByVal Modulo As Form)
        For Each Campo In Modulo.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim Controllo As Control = TryCast(Campo.GetValue(Modulo), Control)
            If Controllo IsNot Nothing AndAlso Campo.Name.StartsWith("_") Then Controllo.Name = Campo.Name.Substring(1)
        Next
    End Sub

    ''' <summary>
    ''' Puts a caption label and its field on one row of a container.
    ''' </summary>
    Friend Sub AggiungiCampo(ByVal Contenitore As Control, ByVal Etichetta As Label, ByVal Campo As Control, ByVal X As Integer, ByVal Y As Integer)
        Etichetta.SetBounds(X, Y + 3, 110, 20)
        Campo.SetBounds(X + 115, Y, 150, 22)
        Contenitore.Controls.Add(Etichetta)
        Contenitore.Controls.Add(Campo)
    End Sub
End Module
