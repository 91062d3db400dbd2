Option Strict On
Imports Microsoft.Win32

Namespace SaveToDB.AppReg
''' <summary>
''' The registration the registration tool stores beside the settings: owner and product code.
''' Nothing here writes them.
''' </summary>
Friend NotInheritable Class DbRegRegistry
    Private Sub New()
    End Sub

    Private Const KeyName As String = "HKEY_CURRENT_USER\" & DbRegistry.SubKeyName

    Friend Shared ReadOnly Property FirstName() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "FirstName", Nothing))
        End Get
    End Property

    Friend Shared ReadOnly Property LastName() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "LastName", Nothing))
        End Get
    End Property

    Friend Shared ReadOnly Property Company() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "Company", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' The stored product code as entered, checked by DbRegFunctions.IsCodeOK.
    ''' </summary>
    Friend Shared ReadOnly Property ProductCode() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "ProductCode", Nothing))
        End Get
    End Property
End Class
End Namespace
