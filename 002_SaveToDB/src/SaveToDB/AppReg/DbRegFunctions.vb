Option Strict On
Imports System.Globalization
Imports System.IO
Imports Microsoft.Win32

Namespace SaveToDB.AppReg
''' <summary>
''' The trial and the product code check. The trial runs TrialDays days from the install date that
''' DbRegistry writes at first start; only a stored product code that PCode verifies lifts it.
''' </summary>
Friend NotInheritable Class DbRegFunctions
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Length of the trial in days, the install day included.
    ''' </summary>
    Friend Const TrialDays As Integer = 30

    ''' <summary>
    ''' PCode product bytes of the editions FormAbout names: 100 Express, 101 Enterprise, 102 Personal.
    ''' </summary>
    Private Shared ReadOnly ProductBytes As Byte() = {100, 101, 102}

    Private Shared _RegVersion As Integer

#Region "Trial"
    ''' <summary>
    ''' The date GetDaysLeft counts from. CheckActivationCode and FormAbout set it from
    ''' DbRegistry.InstallDate; unset, it is Date.MinValue and the trial counts as expired.
    ''' </summary>
    Friend Shared Property RegInstallDate As Date

    ''' <summary>
    ''' Reads the install date (written there at first start) and verifies the stored product code.
    ''' </summary>
    Friend Shared Sub CheckActivationCode()
        RegInstallDate = DbRegistry.InstallDate
        _RegVersion = If(IsCodeOK(), -1, 0)
    End Sub

    ''' <summary>
    ''' -1 when CheckActivationCode found a verified product code: the ribbon then hides its info
    ''' group and runs no auto-registration. 0 otherwise.
    ''' </summary>
    Friend Shared ReadOnly Property RegVersion As Integer
        Get
            Return _RegVersion
        End Get
    End Property

    ''' <summary>
    ''' Days left in the trial: TrialDays on the install day, 1 on the last day, 0 when expired.
    ''' A today before the install date counts as expired, so setting the clock back extends nothing.
    ''' A verified product code gives Integer.MaxValue.
    ''' </summary>
    Friend Shared Function GetDaysLeft() As Integer
        If IsCodeOK() Then Return Integer.MaxValue
        Dim today As Date = Date.Today
        If today < RegInstallDate Then Return 0
        Return Math.Max(0, TrialDays - (today - RegInstallDate).Days)
    End Function
#End Region

#Region "Product code"
    ''' <summary>
    ''' True when the stored product code passes PCode's CRC and key checks and names a SaveToDB edition.
    ''' </summary>
    Friend Shared Function IsCodeOK() As Boolean
        Dim code As New PCode(DbRegRegistry.ProductCode)
        Return code.IsCrcOk AndAlso code.VerifyCode() AndAlso Array.IndexOf(ProductBytes, code.Product) >= 0
    End Function
#End Region

#Region "Ini file"
    ''' <summary>
    ''' Copies the values under DbRegistry's key into SaveToDB.ini in the user's application data
    ''' folder (Galtario\SaveToDB), one name=value line each under [SaveToDB].
    ''' </summary>
    Friend Shared Sub SaveRegIniFile()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(DbRegistry.SubKeyName)
            If key Is Nothing Then Return
            Dim lines As New List(Of String) From {"[SaveToDB]"}
            For Each name As String In key.GetValueNames()
                lines.Add(name & "=" & Convert.ToString(key.GetValue(name), CultureInfo.InvariantCulture))
            Next
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Galtario", "SaveToDB")
            Try
                Directory.CreateDirectory(folder)
                File.WriteAllLines(Path.Combine(folder, "SaveToDB.ini"), lines)
            Catch ex As IOException
                ' The copy is left as it was; the dialogs that call this still open.
            End Try
        End Using
    End Sub
#End Region
End Class
End Namespace
