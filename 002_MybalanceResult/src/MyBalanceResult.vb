''' <summary>
''' Turns four corner weight readings into a left/right split and a front/back split for each foot,
''' shown as text labels and foot images. Callers set the four corner properties and the limit
''' properties, then call DisegnaImmagine, or call Reset to go back to equal readings.
''' DisegnaImmagine first forces non-positive readings up to 0.1. It then works out the left side's
''' share of the total and colours the two totals against LimiteDxSx. Last, for each foot it works
''' out the front share and picks a red, yellow or green image using the top and bottom limits.
''' </summary>
Public Class MyBalanceResult

    ''' <summary>
    ''' Number of decimal places used when the readings are rounded for the Kg labels.
    ''' </summary>
    Dim CifreDecimali = 1

#Region "Proprietà"
    Dim mTopLeft As Double
    Public Property TopLeft() As Double
        Get
            Return Me.mTopLeft
        End Get
        Set(ByVal value As Double)
            Me.mTopLeft = value
        End Set
    End Property
    Dim mBottomLeft As Double
    Public Property BottomLeft() As Double
        Get
            Return Me.mBottomLeft
        End Get
        Set(ByVal value As Double)
            Me.mBottomLeft = value
        End Set
    End Property
    Dim mTopRight As Double
    Public Property TopRight() As Double
        Get
            Return Me.mTopRight
        End Get
        Set(ByVal value As Double)
            Me.mTopRight = value
        End Set
    End Property
    Dim mBottomRight As Double
    Public Property BottomRight() As Double
        Get
            Return Me.mBottomRight
        End Get
        Set(ByVal value As Double)
            Me.mBottomRight = value
        End Set
    End Property

    Dim mLimiteTopRosso As Integer
    Public Property LimiteTopRosso As Integer
        Get
            Return mLimiteTopRosso
        End Get
        Set(value As Integer)
            mLimiteTopRosso = value
        End Set
    End Property
    Dim mLimiteTopGiallo As Integer
    Public Property LimiteTopGiallo As Integer
        Get
            Return mLimiteTopGiallo
        End Get
        Set(value As Integer)
            mLimiteTopGiallo = value
        End Set
    End Property

    Dim mLimiteBottomRosso As Integer
    Public Property LimiteBottomRosso As Integer
        Get
            Return mLimiteBottomRosso
        End Get
        Set(value As Integer)
            mLimiteBottomRosso = value
        End Set
    End Property
    Dim mLimiteBottomGiallo As Integer
    Public Property LimiteBottomGiallo As Integer
        Get
            Return mLimiteBottomGiallo
        End Get
        Set(value As Integer)
            mLimiteBottomGiallo = value
        End Set
    End Property

    Dim mLimiteDxSx As Integer
    Public Property LimiteDxSx As Integer
        Get
            Return mLimiteDxSx
        End Get
        Set(value As Integer)
            mLimiteDxSx = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Uses 0.1 rather than 0, so every reading is still positive when the redraw runs. Equal
    ''' readings give 50 % on each total.
    ''' </summary>
    Public Sub Reset()
        mTopLeft = 0.1
        mBottomLeft = 0.1
        mTopRight = 0.1
        mBottomRight = 0.1
        DisegnaImmagine()
    End Sub

    Public Sub DisegnaImmagine()

        Dim Valore As Integer

        ' Keeps each corner positive, so the sum used as a divisor below can never be zero.
        If mTopLeft <= 0 Then
            mTopLeft = 0.1
        End If
        If mBottomLeft <= 0 Then
            mBottomLeft = 0.1
        End If
        If mTopRight <= 0 Then
            mTopRight = 0.1
        End If
        If mBottomRight <= 0 Then
            mBottomRight = 0.1
        End If

        ' Left share of all four corners, rounded to a whole percent. For example, readings 30, 30
        ' on the left and 20, 20 on the right give 60 / 100 * 100 = 60, so the labels show 60 %
        ' and 40 %.
        Valore = CInt(Math.Round(((mTopLeft + mBottomLeft) / (mTopRight + mBottomRight + mTopLeft + mBottomLeft)) * 100))
        LblSxTot.Text = Valore.ToString & " %"
        LblDxTot.Text = (100 - Valore).ToString & " %"

        'Coloro in rosso quello che è fuori dai limiti impostati
        If Valore >= (50 - LimiteDxSx) And Valore <= (50 + LimiteDxSx) Then
            LblSxTot.ForeColor = Color.Black
            LblDxTot.ForeColor = Color.Black
        ElseIf Valore > (50 - LimiteDxSx) Then
            LblSxTot.ForeColor = Color.Red
            LblDxTot.ForeColor = Color.Black
        Else
            LblSxTot.ForeColor = Color.Black
            LblDxTot.ForeColor = Color.Red
        End If

        If ((mTopLeft + mBottomLeft) = 0) Then
            Valore = 0
        Else
            ' Front share of the left foot. Readings of 30 at the top and 10 at the bottom give 75
            ' %, and the bottom label shows the remaining 25 %.
            Valore = CInt(Math.Round(((mTopLeft / (mTopLeft + mBottomLeft)) * 100)))
        End If

        ' Each reading is divided by 4 before it is shown in Kg. For example, 30 is shown as 7.5
        ' Kg.
        lblTopLeft.Text = Math.Round(mTopLeft / 4, CifreDecimali) & " Kg. (" & Valore.ToString & " %)"
        lblBottomLeft.Text = Math.Round(mBottomLeft / 4, CifreDecimali) & " Kg. (" & (100 - Valore).ToString & " %)"

        ' Above 50 the front is heavier, so that share is tested against the top limits. Otherwise
        ' the back share (100 - Valore) is tested against the bottom limits. Red is checked first,
        ' so yellow can only be chosen when the red limit is above the yellow one. For example, 75
        ' with limits of 70 (red) and 60 (yellow) shows the red front image.
        If (Valore > 50) Then
            Select Case Valore
                Case Is > mLimiteTopRosso
                    PicPiedeSx.Image = My.Resources.SX_Anteriore_Rosso
                Case Is > mLimiteTopGiallo
                    PicPiedeSx.Image = My.Resources.SX_Anteriore_Giallo
                Case Else
                    PicPiedeSx.Image = My.Resources.SX_Verde
            End Select
        Else
            Select Case 100 - Valore
                Case Is > mLimiteBottomRosso
                    PicPiedeSx.Image = My.Resources.SX_Posteriore_Rosso
                Case Is > mLimiteBottomGiallo
                    PicPiedeSx.Image = My.Resources.SX_Posteriore_Giallo
                Case Else
                    PicPiedeSx.Image = My.Resources.SX_Verde
            End Select
        End If

        ' Same steps for the right foot. It reads the limit properties, which return the same
        ' fields the left foot uses.
        If ((mTopRight + mBottomRight) = 0) Then
            Valore = 0
        Else
            Valore = CInt(Math.Round(((mTopRight / (mTopRight + mBottomRight)) * 100)))
        End If

        lblTopRight.Text = Math.Round(mTopRight / 4, CifreDecimali) & " Kg. (" & Valore.ToString & " %)"
        lblBottomRight.Text = Math.Round(mBottomRight / 4, CifreDecimali) & " Kg. (" & (100 - Valore).ToString & " %)"
        If (Valore > 50) Then
            Select Case Valore
                Case Is > LimiteTopRosso
                    PicPiedeDx.Image = My.Resources.DX_Anteriore_Rosso
                Case Is > LimiteTopGiallo
                    PicPiedeDx.Image = My.Resources.DX_Anteriore_Giallo
                Case Else
                    PicPiedeDx.Image = My.Resources.DX_Verde
            End Select
        Else
            Select Case 100 - Valore
                Case Is > LimiteBottomRosso
                    PicPiedeDx.Image = My.Resources.DX_Posteriore_Rosso
                Case Is > LimiteBottomGiallo
                    PicPiedeDx.Image = My.Resources.DX_Posteriore_Giallo
                Case Else
                    PicPiedeDx.Image = My.Resources.DX_Verde
            End Select
        End If
    End Sub

End Class
