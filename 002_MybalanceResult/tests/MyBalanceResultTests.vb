''' <summary>
''' Checks the MyBalanceResult control by building it from four readings and its limits, drawing it,
''' then reading back its labels and foot pictures by control name. Nuovo builds and draws, Testo
''' and Rosso read a label's text and whether it is red, and Piede maps the centre pixel of a foot
''' picture to a colour name through Colori. In the expected values, a side's share is its two
''' readings over all four, a foot's share is front over front plus back, and the Kg shown is a
''' quarter of each reading.
''' </summary>
Public Class MyBalanceResultTests

    ' The placeholder pictures are plain colours: green, yellow or red, the back ones darker.
    Private Shared ReadOnly Colori As New Dictionary(Of Integer, String) From {
        {Color.FromArgb(0, 200, 0).ToArgb, "Verde"},
        {Color.FromArgb(255, 220, 0).ToArgb, "Anteriore_Giallo"},
        {Color.FromArgb(200, 170, 0).ToArgb, "Posteriore_Giallo"},
        {Color.FromArgb(255, 0, 0).ToArgb, "Anteriore_Rosso"},
        {Color.FromArgb(180, 0, 0).ToArgb, "Posteriore_Rosso"}}

    ''' <summary>
    ''' Sets the same red and yellow limits for front and back and a side limit of 5, and draws
    ''' before returning so that callers read the finished labels.
    ''' </summary>
    Private Shared Function Nuovo(ByVal tl As Double, ByVal bl As Double, ByVal tr As Double, ByVal br As Double,
                                  Optional ByVal Rosso As Integer = 70, Optional ByVal Giallo As Integer = 60) As Global.MybalanceResult.MyBalanceResult
        Dim b As New Global.MybalanceResult.MyBalanceResult With {
            .TopLeft = tl, .BottomLeft = bl, .TopRight = tr, .BottomRight = br, .LimiteDxSx = 5,
            .LimiteTopRosso = Rosso, .LimiteTopGiallo = Giallo, .LimiteBottomRosso = Rosso, .LimiteBottomGiallo = Giallo}
        b.DisegnaImmagine()
        Return b
    End Function

    Private Shared Function Testo(ByVal b As Control, ByVal nome As String) As String
        ' Searches all nested controls and takes the first match, so a missing name throws.
        Return b.Controls.Find(nome, True)(0).Text
    End Function

    Private Shared Function Rosso(ByVal b As Control, ByVal nome As String) As Boolean
        Return b.Controls.Find(nome, True)(0).ForeColor = Color.Red
    End Function

    Private Shared Function Piede(ByVal b As Control, ByVal nome As String) As String
        Dim img As Bitmap = CType(CType(b.Controls.Find(nome, True)(0), PictureBox).Image, Bitmap)
        ' Any pixel colour not listed in Colori throws KeyNotFoundException.
        Return Colori(img.GetPixel(img.Width \ 2, img.Height \ 2).ToArgb)
    End Function

    <Fact>
    Public Sub DisegnaImmagine_ShowsKgSharesAndTotals()
        Dim b = Nuovo(40, 40, 20, 20)
        ' The left side is 80 of 120, which gives 67 %. That is past 50 plus the side limit of 5,
        ' so it turns red.
        Assert.Equal("67 %", Testo(b, "LblSxTot"))
        Assert.Equal("33 %", Testo(b, "LblDxTot"))
        Assert.True(Rosso(b, "LblSxTot"))
        Assert.False(Rosso(b, "LblDxTot"))
        Assert.Equal("10 Kg. (50 %)", Testo(b, "lblTopLeft"))
        Assert.Equal("10 Kg. (50 %)", Testo(b, "lblBottomLeft"))
        Assert.Equal("5 Kg. (50 %)", Testo(b, "lblTopRight"))
        Assert.Equal("5 Kg. (50 %)", Testo(b, "lblBottomRight"))
        Assert.Equal("Verde", Piede(b, "PicPiedeSx"))
        Assert.Equal("Verde", Piede(b, "PicPiedeDx"))

        ' Right side past the limit, and a front share on each foot.
        b = Nuovo(12, 8, 32, 48)
        Assert.Equal("20 %", Testo(b, "LblSxTot"))
        Assert.False(Rosso(b, "LblSxTot"))
        Assert.True(Rosso(b, "LblDxTot"))
        ' The left foot is 12 front of 20, which gives 60 %, shown as 3 Kg.
        Assert.Equal("3 Kg. (60 %)", Testo(b, "lblTopLeft"))
        Assert.Equal("2 Kg. (40 %)", Testo(b, "lblBottomLeft"))
        Assert.Equal("8 Kg. (40 %)", Testo(b, "lblTopRight"))
        Assert.Equal("12 Kg. (60 %)", Testo(b, "lblBottomRight"))
    End Sub

    <Fact>
    Public Sub Reset_AndEmptyReadings_GiveFiftyPercentAndGreen()
        Dim b = Nuovo(30, 10, 5, 15)
        b.Reset()
        For Each nome In {"lblTopLeft", "lblBottomLeft", "lblTopRight", "lblBottomRight"}
            Assert.Equal("0 Kg. (50 %)", Testo(b, nome))
        Next
        Assert.Equal("50 %", Testo(b, "LblSxTot"))
        Assert.Equal("50 %", Testo(b, "LblDxTot"))
        Assert.False(Rosso(b, "LblSxTot") Or Rosso(b, "LblDxTot"))
        Assert.Equal("Verde", Piede(b, "PicPiedeSx"))
        Assert.Equal("Verde", Piede(b, "PicPiedeDx"))

        ' Zero and negative readings count as 0.1.
        b = Nuovo(0, -4, 0, 0)
        Assert.Equal("50 %", Testo(b, "LblSxTot"))
        ' Each reading of 0.1 divided by four rounds to 0 Kg.
        Assert.Equal("0 Kg. (50 %)", Testo(b, "lblBottomLeft"))
    End Sub

    <Fact>
    Public Sub FootPictures_FollowTheLimits()
        ' Red is tested before yellow, front when the front share is above 50.
        Dim b = Nuovo(32, 8, 13, 7)
        ' The left front is 32 of 40, or 80 %, over 70. The right front is 13 of 20, or 65 %,
        ' between 60 and 70.
        Assert.Equal("Anteriore_Rosso", Piede(b, "PicPiedeSx"))
        Assert.Equal("Anteriore_Giallo", Piede(b, "PicPiedeDx"))
        b = Nuovo(4, 16, 6, 14)
        Assert.Equal("Posteriore_Rosso", Piede(b, "PicPiedeSx"))
        ' The right back is exactly 70 %, 14 of 20, and still gives yellow, so red needs more than
        ' the limit.
        Assert.Equal("Posteriore_Giallo", Piede(b, "PicPiedeDx"))
        ' An even 50 % is tested against the back limits.
        b = Nuovo(10, 10, 10, 10, Rosso:=40, Giallo:=30)
        Assert.Equal("Posteriore_Rosso", Piede(b, "PicPiedeSx"))
        Assert.Equal("Posteriore_Rosso", Piede(b, "PicPiedeDx"))
    End Sub
End Class
