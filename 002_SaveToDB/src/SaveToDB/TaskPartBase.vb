Namespace SaveToDB
''' <summary>
''' Bază pentru conținutul panourilor din TaskControl
''' </summary>
Public Class TaskPartBase
    Inherits UserControl

    ''' <summary>
    ''' Informațiile asociate formularului
    ''' </summary>
    Friend Property Info As TaskPartInfo

    ''' <summary>
    ''' La execuția unei acțiuni alese dintr-un formular afișat în secțiunea curentă și 
    ''' la trecerea de pe o acțiune pe alta, TaskControl va apela operația Clear pentru formularul 
    ''' asociat opțiunii afișate anterior.
    ''' </summary>
    Public Overridable Sub Clear()

    End Sub
End Class
End Namespace
