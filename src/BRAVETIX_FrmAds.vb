''' <summary>
''' The trial's dialog: the full version's, with an advertisement. Ad services are not rebuilt: a
''' plain label stands in for the advertisement.
''' </summary>
Public Class BRAVETIX_FrmAds
    Inherits BRAVETIX_FrmNoAds

    Friend WithEvents LabelAd As Label

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.LabelAd = New Label()
        Me.LabelAd.AutoSize = True
        Me.LabelAd.Location = New System.Drawing.Point(12, 262)
        Me.LabelAd.Text = "广告位"
        Me.ClientSize = New System.Drawing.Size(472, 285)
        Me.Controls.Add(Me.LabelAd)
        Me.Text = "图纸拆分（试用版）"
    End Sub

End Class
