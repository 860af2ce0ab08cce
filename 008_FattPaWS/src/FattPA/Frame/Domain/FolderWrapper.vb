Namespace FattPA.Frame.Domain

    ''' <summary>
    ''' Cartella di un utente, col nome relativo alla cartella base.
    ''' </summary>
    Public Class FolderWrapper
        Public Sub New(ByVal name As String)
            FolderName = name
        End Sub

        Public Property FolderName As String
    End Class

End Namespace
