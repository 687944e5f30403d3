''' <summary>
''' Checks how BrilariaTheme finds colours. An element's own colour comes first, then the App
''' colour, then Black. A colours.xml file in the client path's OEM folder replaces the built-in
''' colours, but only when it parses and every colour in it is valid. The constructor calls Setup,
''' so each test starts with fresh INI files and registry paths.
''' </summary>
Public Class ThemeTests
    Public Sub New()
        Setup()
    End Sub

    ''' <summary>
    ''' A theme built the way Instance builds it, reading the client path's OEM\colours.xml now.
    ''' </summary>
    Private Function FreshTheme(coloursXml As String) As BrilariaTheme
        ' The file is deleted in Finally, so later themes never read it, even when construction
        ' throws.
        File.WriteAllText(Folder & "OEM/colours.xml", coloursXml)
        Try
            ' True lets CreateInstance use a non-public constructor, giving a new theme that reads
            ' the file now instead of returning Instance.
            Return Activator.CreateInstance(GetType(BrilariaTheme), True)
        Finally
            File.Delete(Folder & "OEM/colours.xml")
        End Try
    End Function

    <Fact>
    Public Sub GetColorGivesTheElementsOwnColourElseTheAppColourElseBlack()
        Dim theme As BrilariaTheme = BrilariaTheme.Instance
        Assert.Equal(Color.FromArgb(100, 100, 100), theme.GetColor(Of BrilariaLabel)("SpecialColor"))
        Assert.Equal(Color.FromArgb(38, 38, 38), theme.GetColor(Of BrilariaLabel)("BorderColor"))
        Assert.Equal(Color.Black, theme.GetColor(Of BrilariaLabel)("NoSuchColor"))
        Assert.Equal(Color.FromArgb(144, 238, 144), theme.GetColor("HighlightedText", "OKBackColor"))
        Assert.Equal(Color.FromArgb(230, 230, 230), theme.GetColor("HighlightedText", "DisabledBackColor"))
        Assert.Equal(Color.Black, theme.GetColor("NoSuchSection", "NoSuchColor"))
    End Sub

    <Fact>
    Public Sub AColoursXmlInTheOemFolderReplacesTheBuiltInColours()
        Dim theme As BrilariaTheme = FreshTheme(
            "<Theme><App BackColor=""1,2,3""/><UI-elements><BrilariaLabel ForeColor=""4,5,6""/></UI-elements><Colors><Orange>7,8,9</Orange></Colors></Theme>")
        Assert.Equal(Color.FromArgb(4, 5, 6), theme.GetColor(Of BrilariaLabel)("ForeColor"))
        Assert.Equal(Color.FromArgb(1, 2, 3), theme.GetColor(Of BrilariaLabel)("BackColor"))
        Assert.Equal(Color.FromArgb(7, 8, 9), theme.GetColor("Orange", ""))
        ' SpecialColor, which is 100,100,100 among the built-in colours, becomes Black, so the
        ' file replaces the built-in set entirely.
        Assert.Equal(Color.Black, theme.GetColor(Of BrilariaLabel)("SpecialColor"))
    End Sub

    <Fact>
    Public Sub AColoursXmlThatDoesNotParseOrHasABadColourLeavesTheBuiltInColours()
        ' In both cases BackColor stays white instead of 1,2,3, so an unparseable file, or one bad
        ' value, discards the whole file.
        Dim theme As BrilariaTheme = FreshTheme("<Theme><App BackColor=""1,2,3""")
        Assert.Equal(Color.FromArgb(255, 255, 255), theme.GetColor(Of BrilariaLabel)("BackColor"))
        theme = FreshTheme("<Theme><App BackColor=""1,2,3"" ForeColor=""none""/></Theme>")
        Assert.Equal(Color.FromArgb(255, 255, 255), theme.GetColor(Of BrilariaLabel)("BackColor"))
    End Sub
End Class
