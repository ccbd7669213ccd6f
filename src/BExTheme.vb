''' <summary>
''' One theme, kept as it was read: its name (THEMENM) and its styles.
''' </summary>
Public Class BExTheme
    Private pTheme As BExDeSer_Theme

    Friend Sub New(ByVal iTheme As BExDeSer_Theme)
        pTheme = iTheme
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return pTheme.THEMENM
        End Get
    End Property

    ''' <summary>
    ''' Gives back all that the theme was made from, its styles included.
    ''' </summary>
    Public Function Serialize() As BExDeSer_Theme
        Return pTheme
    End Function
End Class
