''' <summary>
''' Shows the profile that was loaded.
''' </summary>
Class MainWindow

    Public ReadOnly Property ProfileName As String = My.Application.ProfileName

    Public Sub New()
        InitializeComponent()
        Title = $"{GetApplicationTitle()} - {ProfileName}"
    End Sub

End Class
