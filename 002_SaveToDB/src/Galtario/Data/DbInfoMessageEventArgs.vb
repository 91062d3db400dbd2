Namespace Galtario.Data

    ''' <summary>
    ''' An information message sent by the server while a command runs.
    ''' </summary>
    Friend Class DbInfoMessageEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal message As String)
            _Message = message
        End Sub

        Friend ReadOnly Property Message As String

    End Class

End Namespace
