Namespace Galtario.Data

    ''' <summary>
    ''' The status of the last loader call.
    ''' </summary>
    Friend Enum DbExecuteStatus
        Success
        Failed
        UserCanceled
    End Enum

End Namespace
