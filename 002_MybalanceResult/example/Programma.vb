''' <summary>
''' Shows one MyBalanceResult with the readings and limits given on the command line:
''' TopLeft BottomLeft TopRight BottomRight LimiteDxSx LimiteTopRosso LimiteTopGiallo
''' LimiteBottomRosso LimiteBottomGiallo. Missing ones keep the defaults below.
''' </summary>
Module Programma
    Sub Main(ByVal args As String())
        Dim valori() As Double = {40, 40, 20, 20, 5, 70, 60, 70, 60}
        For i As Integer = 0 To Math.Min(args.Length, valori.Length) - 1
            valori(i) = Double.Parse(args(i), Globalization.CultureInfo.InvariantCulture)
        Next

        Dim bilancia As New Global.MybalanceResult.MyBalanceResult With {
            .Dock = DockStyle.Fill,
            .TopLeft = valori(0), .BottomLeft = valori(1), .TopRight = valori(2), .BottomRight = valori(3),
            .LimiteDxSx = CInt(valori(4)),
            .LimiteTopRosso = CInt(valori(5)), .LimiteTopGiallo = CInt(valori(6)),
            .LimiteBottomRosso = CInt(valori(7)), .LimiteBottomGiallo = CInt(valori(8))}
        bilancia.DisegnaImmagine()

        Dim finestra As New Form With {.Text = "MyBalanceResult", .ClientSize = bilancia.Size}
        finestra.Controls.Add(bilancia)
        Application.Run(finestra)
    End Sub
End Module
