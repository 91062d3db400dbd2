Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SaveToDB.AppReg
Imports SaveToDB.Forms
Imports Galtario.Helpers

''' <summary>
''' The trial and product code rules as the ribbon info group (DbRibbonUpdate.UpdateRibbonInfo) and
''' FormAbout read them, and the add-in's .reg texts. Each test starts without an install date or
''' product code; the values found before are put back afterwards.
''' </summary>
<Collection("Database")>
Public Class AppRegTests
    Implements IDisposable

    ''' <summary>
    ''' The registry path in the form Registry.GetValue and SetValue take: the current-user hive
    ''' joined to DbRegistry.SubKeyName, so the tests read and write the key that subkey name points
    ''' to.
    ''' </summary>
    Private Const KeyName As String = "HKEY_CURRENT_USER\" & DbRegistry.SubKeyName
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own RegistryValues for
    ''' these two names, and Dispose hands back what was there before.
    ''' </summary>
    Private ReadOnly _TestedValues As New RegistryValues("InstallDate", "ProductCode")

    ''' <summary>
    ''' xUnit calls this after every test, which puts the saved InstallDate and ProductCode values
    ''' back.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _TestedValues.Dispose()
    End Sub

    ''' <summary>What UpdateRibbonInfo reads: the ribbon is switched off when days left is 0.</summary>
    Private Shared Function RibbonDaysLeft() As Integer
        ' Every case here expects no registered version, so RegVersion must be 0 after the check
        ' and the days left come from the trial alone.
        DbRegFunctions.CheckActivationCode()
        Assert.Equal(0, DbRegFunctions.RegVersion)
        Return DbRegFunctions.GetDaysLeft()
    End Function

    ''' <summary>What FormAbout shows when it opens: the trial's state, unless a product code verifies.</summary>
    Private Shared Function AboutText() As String
        Using about As New FormAbout
            ' OnLoad is protected on Form, so it is invoked by reflection to run the form's load
            ' logic without showing the window.
            GetType(Form).GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(about, {EventArgs.Empty})
            Return about.LabelCopyrightExpire.Text
        End Using
    End Function

    ''' <summary>
    ''' The label text expected for a number of days: 0 and 1 have their own wording, and 5, for
    ''' example, gives "Trial period expires in 5 days".
    ''' </summary>
    Private Shared Function TrialText(daysLeft As Integer) As String
        If daysLeft = 0 Then Return "Trial period has expired"
        If daysLeft = 1 Then Return "Trial period expires today"
        Return String.Format("Trial period expires in {0} days", daysLeft)
    End Function

    <Fact>
    Public Sub FirstStartWritesInstallDateAndStartsTrial()
        ' No install date exists at the start, so the first read writes today's date as yyyy-MM-dd
        ' and returns the full TrialDays.
        Assert.Equal(DbRegFunctions.TrialDays, RibbonDaysLeft())
        Assert.Equal(Date.Today.ToString("yyyy-MM-dd"), Registry.GetValue(KeyName, "InstallDate", Nothing))
        Assert.Equal(TrialText(DbRegFunctions.TrialDays), AboutText())
    End Sub

    ''' <summary>
    ''' Worked cases: an install 10 days ago leaves TrialDays - 10; TrialDays - 1 days ago leaves 1
    ''' ("expires today"); exactly TrialDays ago gives 0; 400 days ago stays at 0 rather than going
    ''' negative; a date one day in the future also gives 0.
    ''' </summary>
    <Theory>
    <InlineData(-10, DbRegFunctions.TrialDays - 10)>
    <InlineData(-(DbRegFunctions.TrialDays - 1), 1)>
    <InlineData(-DbRegFunctions.TrialDays, 0)>
    <InlineData(-400, 0)>
    <InlineData(1, 0)>
    Public Sub DaysLeftCountFromStoredInstallDate(installDayOffset As Integer, expectedDaysLeft As Integer)
        ' The date is stored in the same yyyy-MM-dd text that the first start writes.
        Registry.SetValue(KeyName, "InstallDate", Date.Today.AddDays(installDayOffset).ToString("yyyy-MM-dd"))
        Assert.Equal(expectedDaysLeft, RibbonDaysLeft())
        Assert.Equal(TrialText(expectedDaysLeft), AboutText())
    End Sub

    <Fact>
    Public Sub InstallDateThatDoesNotParseIsExpiredAndKept()
        ' A value that is not a date counts as expired and is not overwritten with today's date.
        Registry.SetValue(KeyName, "InstallDate", "soon")
        Assert.Equal(0, RibbonDaysLeft())
        Assert.Equal("soon", Registry.GetValue(KeyName, "InstallDate", Nothing))
    End Sub

    <Theory>
    <InlineData("BC-DF")>
    <InlineData("222222-2222222-22222")>
    <InlineData("AAAAAA-AAAAAAA-AAAAA")>
    Public Sub ProductCodeFailingPCodeDoesNotRegister(productCode As String)
        ' The install date is 400 days back, so the trial is over and only a product code that
        ' verifies could give days.
        Registry.SetValue(KeyName, "InstallDate", Date.Today.AddDays(-400).ToString("yyyy-MM-dd"))
        Registry.SetValue(KeyName, "ProductCode", productCode)
        Assert.Equal(0, RibbonDaysLeft())
        ' Each code fails: one is short, one is a single repeated digit, one is a single repeated
        ' letter.
        Assert.False(DbRegFunctions.IsCodeOK())
        Assert.Equal(TrialText(0), AboutText())
    End Sub

    <Fact>
    Public Sub RegFileTextsHoldTheAddInKeys()
        ' The description's double quotes come out escaped as \" in the .reg text, LoadBehavior is
        ' written as dword 3, and the manifest URL is kept exactly as given.
        Dim text = OfficeAddInRegisterHelper.GetMachineRegFileText("SaveToDB", "A ""quoted"" add-in", "file:///C:/Add-in/SaveToDB.vsto|vstolocal")
        Assert.Equal(
            "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf &
            "[HKEY_LOCAL_MACHINE\Software\Microsoft\Office\Excel\Addins\SaveToDB]" & vbCrLf &
            """FriendlyName""=""SaveToDB""" & vbCrLf &
            """Description""=""A \""quoted\"" add-in""" & vbCrLf &
            """LoadBehavior""=dword:00000003" & vbCrLf &
            """Manifest""=""file:///C:/Add-in/SaveToDB.vsto|vstolocal""" & vbCrLf, text)
        ' In the user text, the backslashes of a path are doubled, as .reg string values require,
        ' and no |vstolocal is added to a plain path.
        Dim userText = OfficeAddInRegisterHelper.GetUserRegFileText("SaveToDB", "D", "C:\Add-in\SaveToDB.vsto")
        Assert.Contains("[HKEY_CURRENT_USER\Software\Microsoft\Office\Excel\Addins\SaveToDB]" & vbCrLf, userText)
        Assert.Contains("""Manifest""=""C:\\Add-in\\SaveToDB.vsto""", userText)
        ' The add-in's own manifest is expected to end with the .vsto file name plus the
        ' |vstolocal suffix.
        Assert.EndsWith("SaveToDB.vsto|vstolocal", OfficeAddInRegisterHelper.GetAddInManifest())
    End Sub

End Class
