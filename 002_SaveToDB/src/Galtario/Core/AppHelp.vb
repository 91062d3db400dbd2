Imports System.Globalization
Imports System.IO

Namespace Galtario.Core
''' <summary>
''' Finds the add-in's help file for a culture and shows its topics. Without a help file it shows
''' nothing.
''' </summary>
Friend NotInheritable Class AppHelp
    Private Sub New()
    End Sub

    Private Shared _HelpFile As String

    ''' <summary>Chooses the help file baseName.chm of helpFolder for culture.</summary>
    Friend Shared Sub Load(helpFolder As String, baseName As String, culture As CultureInfo)
        _HelpFile = FindHelpFile(helpFolder, baseName & ".chm", culture)
    End Sub

    ''' <summary>
    ''' Returns the path of the culture's version of fileName in folder (e.g. name-ru.chm for
    ''' name.chm), else of fileName itself, or Nothing when neither exists.
    ''' </summary>
    Friend Shared Function FindHelpFile(folder As String, fileName As String, culture As CultureInfo) As String
        Dim baseName = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)
        Dim names As New List(Of String)
        If culture IsNot Nothing Then
            names.Add(baseName & "-" & culture.Name & extension)
            names.Add(baseName & "-" & culture.TwoLetterISOLanguageName & extension)
        End If
        names.Add(fileName)
        For Each name In names
            Dim filePath = Path.Combine(folder, name)
            If File.Exists(filePath) Then Return filePath
        Next
        Return Nothing
    End Function

    ''' <summary>Shows a topic of the help file chosen by Load; does nothing without one.</summary>
    Friend Shared Sub ShowHelp(parent As Control, navigator As HelpNavigator, topicId As String)
        If String.IsNullOrEmpty(_HelpFile) Then Return
        Help.ShowHelp(parent, _HelpFile, navigator, topicId)
    End Sub

End Class
End Namespace
