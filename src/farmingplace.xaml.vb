''' <summary>
''' Interaktionslogik für FarmingPlace.xaml
''' </summary>
Public Class FarmingPlace

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal isLegal As Boolean)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        IMG_pushpin.Source = Me.FindResource("PushPin." & If(isLegal, "Legal", "Illegal"))
        LBL_name.Foreground = If(isLegal, Brushes.Lime, Brushes.Orange)
        LBL_nr.Foreground = If(isLegal, Brushes.Lime, Brushes.Orange)
        LBL_nr.Text = id
        LBL_name.Text = name

    End Sub
End Class
