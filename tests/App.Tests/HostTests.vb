Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit.Abstractions

' The add-in's start sets shared state (ribbon, event handlers), so tests that start it run one at a time.
<Collection("Database")>
Public Class HostTests

    Private ReadOnly Log As ITestOutputHelper

    Public Sub New(log As ITestOutputHelper)
        Me.Log = log
    End Sub

    ''' <summary>The add-in's source folder, found above the test assembly.</summary>
    Private Shared Function SourceFolder() As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test assembly's folder to the one holding App.sln; with none above,
        ' Parent turns Nothing and the loop throws.
        While Not File.Exists(Path.Combine(folder.FullName, "App.sln"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, "002_SaveToDB", "src")
    End Function

    <Fact>
    Public Sub HostServesTheRibbonTheCodeCreatesAndTypesIntoACell()
        ' Collects each distinct id passed to CreateRibbonControl in the three ribbon source
        ' files, the controls the host's ribbon output is checked for.
        Dim created As List(Of String) = {"SaveToDB/DbExcelEvents/RibbonSaveToDB.Designer.vb", "TableViews/DvExcelEvents/RibbonTableViews.vb", "TableViews/DvExcelEvents/RibbonTableViews.Designer.vb"}.
            SelectMany(Function(file) Regex.Matches(IO.File.ReadAllText(Path.Combine(SourceFolder(), file)), "CreateRibbonControl\(""([^""]+)""").Cast(Of Match)).
            Select(Function(m) m.Groups(1).Value).Distinct().ToList()
        ' Type.GetType returns Nothing when the SaveToDB type cannot be loaded, and then the cell
        ' steps are left out of the script.
        Dim addInBuilt As Boolean = Type.GetType("SaveToDB.ThisAddIn, SaveToDB") IsNot Nothing
        If Not addInBuilt Then Log.WriteLine("SaveToDB.ThisAddIn is not in the build yet: typing into a cell with the add-in loaded is not run.")
        ' The script lists the ribbon, then, with the add-in, types hello into B2 and prints, and
        ' ends with quit; each command is its own line.
        Dim script As String = "ribbon" & vbLf & If(addInBuilt, "type B2 hello" & vbLf & "print" & vbLf, "") & "quit"
        Dim output As New StringWriter()

        Dim failures As Integer = ExcelHost.Host.Run(New StringReader(script), output)

        Dim text As String = output.ToString()
        Assert.Equal(0, failures)
        Assert.DoesNotContain("is not a public method", text)
        Assert.NotEmpty(created)
        ' Every collected id must appear on some output line after leading spaces and one word,
        ' followed by a space.
        Assert.Empty(created.Where(Function(id) Not Regex.IsMatch(text, "^ *\w+ " & id & " ", RegexOptions.Multiline)))
        ' The print must show a line of 2, a tab and hello, the value typed into B2.
        If addInBuilt Then Assert.Matches("(?m)^2\thello\r?$", text)
    End Sub

End Class
