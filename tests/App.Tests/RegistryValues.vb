Imports Microsoft.Win32
Imports SaveToDB.AppReg

''' <summary>
''' Takes values out of the add-in's registry key for a test and, when disposed, puts back those
''' found before.
''' </summary>
Friend NotInheritable Class RegistryValues
    Implements IDisposable

    Private ReadOnly _SavedValues As New Dictionary(Of String, Object)

    Friend Sub New(ParamArray names As String())
        Using key = Registry.CurrentUser.CreateSubKey(DbRegistry.SubKeyName)
            For Each name In names
                _SavedValues(name) = key.GetValue(name)
                key.DeleteValue(name, False)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.CurrentUser.CreateSubKey(DbRegistry.SubKeyName)
            For Each saved In _SavedValues
                If saved.Value Is Nothing Then key.DeleteValue(saved.Key, False) Else key.SetValue(saved.Key, saved.Value)
            Next
        End Using
    End Sub

End Class
