Namespace Galtario.WinAPI
''' <summary>The Windows hook kinds the add-in installs.</summary>
Friend Enum HookType As Integer
    WH_CBT = 5
    WH_FOREGROUNDIDLE = 11
End Enum
End Namespace
