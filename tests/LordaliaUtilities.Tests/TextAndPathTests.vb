Imports System.IO
Imports Lordalia.Utilities.Assembly
Imports Lordalia.Utilities.Exceptions
Imports Lordalia.Utilities.TranslatableE3Texts
Imports Xunit

Public Class TextAndPathTests

    <Fact>
    Public Sub Parse_TurnsReferencesIntoFormatItemsAndBack()
        Dim parser As New Parser
        ' "&#42;/3" is a numeric reference with project languages 3, and "&Main Line;" is a
        ' description reference; they become {0} and {1} in order of appearance.
        parser.Parse("Pump &#42;/3 on &Main Line;")

        Assert.Equal("Pump {0} on {1}", parser.FormatText)
        Assert.Equal(2, parser.TranslatableTexts.Count)
        Dim numeric = Assert.IsType(Of TranslatableTextNumeric)(parser.TranslatableTexts(0))
        Assert.Equal("42", numeric.Value)
        Assert.Equal(3, numeric.ProjectLanguages)
        Dim description = Assert.IsType(Of TranslatableTextDescription)(parser.TranslatableTexts(1))
        Assert.Equal("Main Line", description.Value)
        Assert.Equal(TranslatableText.NoProjectLanguage, description.ProjectLanguages)
        ' ToString rebuilds the original input from FormatText and the references, including the
        ' "/3" suffix.
        Assert.Equal("Pump &#42;/3 on &Main Line;", parser.ToString)

        ' The same parser is reused; the literal braces in "{x}" must survive the round trip
        ' without being taken as a format item.
        parser.Parse("Set {x} to &#42;")
        Assert.Equal("Set {x} to &#42;", parser.ToString)
    End Sub

    <Fact>
    Public Sub Parse_RejectsNothingAndGivesNoTextsForEmpty()
        Dim parser As New Parser
        ' Nothing is rejected, while an empty string is accepted and clears the texts left by the
        ' previous parse of "&#1;".
        Assert.Throws(Of ArgumentNullException)(Sub() parser.Parse(Nothing))
        parser.Parse("&#1;")
        parser.Parse("")
        Assert.Empty(parser.TranslatableTexts)
        Assert.Equal("", parser.FormatText)
    End Sub

    <Fact>
    Public Sub TranslatableText_ReadsOneReferenceAndWritesItBack()
        ' The "/2" suffix becomes ProjectLanguages and is written back by ToString.
        Dim description As New TranslatableTextDescription("&Main Line;/2")
        Assert.Equal("Main Line", description.Value)
        Assert.Equal(2, description.ProjectLanguages)
        Assert.Equal("&Main Line;/2", description.ToString)

        ' Without a suffix the value is NoProjectLanguage, and ToString writes no suffix either.
        Dim numeric As New TranslatableTextNumeric("&#42;")
        Assert.Equal("42", numeric.Value)
        Assert.Equal(TranslatableText.NoProjectLanguage, numeric.ProjectLanguages)
        Assert.Equal("&#42;", numeric.ToString)
    End Sub

    <Fact>
    Public Sub GetDissolvedPath_ResolvesRelativeAgainstLibraryFolderAndKeepsRooted()
        ' Relative paths resolve against the folder of the assembly that defines Functions, not
        ' the current directory.
        Dim libraryFolder = Path.GetDirectoryName(GetType(Functions).Assembly.Location)
        Assert.Equal(Path.Combine(libraryFolder, "some", "file.txt"), Functions.GetDissolvedPath(Path.Combine("some", "file.txt")))
        Dim rooted = Path.Combine(Path.GetTempPath, "file.txt")
        Assert.Equal(rooted, Functions.GetDissolvedPath(rooted))
        Assert.Throws(Of ArgumentNullException)(Function() Functions.GetDissolvedPath(Nothing))
        ' The installation path is expected to be the folder holding the test assembly.
        Assert.Equal(Path.GetDirectoryName(GetType(TextAndPathTests).Assembly.Location), Functions.GetInstallationPath)
    End Sub

    <Fact>
    Public Sub PropertyNotFoundException_NamesClassAndProperty()
        ' The message joins the class name and the property name with a dot after a fixed prefix.
        Assert.Equal("Property not found exception: Plugin.Width", New PropertyNotFoundException("Plugin", "Width").Message)
    End Sub

End Class
