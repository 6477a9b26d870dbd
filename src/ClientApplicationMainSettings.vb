''' <summary>
''' Holds fixed shared startup settings; the private constructor prevents creating instances.
''' </summary>
Friend Class ClientApplicationMainSettings

    Public Shared ReadOnly StartupTypeName As String = Nothing
    Public Shared ReadOnly AllowUIInteraction As Boolean = True

    Private Sub New()

    End Sub

End Class
