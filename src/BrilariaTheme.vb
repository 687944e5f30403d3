' Loads a colour theme once per process and answers colour lookups for controls. The first access
' to Instance runs Load, which reads an XML theme under the client path and, on any failure,
' replaces whatever was read with the built-in XML in DEFAULT_THEME. LoadXmlNodeColors flattens
' the App attributes, each UI element's attributes and each Colors child into one dictionary,
' keyed by node name plus attribute name or by element name alone. GetColor builds the same key
' from a type or section name, falls back to the App entry with the same colour name, and finally
' to black.
Imports System.Threading
Imports System.Collections.Generic
Imports System.ComponentModel


Public Class BrilariaTheme

#Region "Singleton Pattern"
    ''' <summary>
    ''' ExecutionAndPublication lets only one thread run the constructor; concurrent callers of
    ''' Instance wait and all get the same object. If the constructor throws, Lazy stores that
    ''' exception and rethrows it on every later access.
    ''' </summary>
    Private Shared ReadOnly _instance As Lazy(Of BrilariaTheme) =
                    New Lazy(Of BrilariaTheme)(Function() New BrilariaTheme(),
                    LazyThreadSafetyMode.ExecutionAndPublication)

    ''' <summary>
    ''' Private, so Instance is the only way to get the theme. VB runs the field initialisers for
    ''' ColorDictionary and DEFAULT_THEME before this body, so Load can use both.
    ''' </summary>
    Private Sub New()
        Load()
    End Sub

    Public Shared ReadOnly Property Instance As BrilariaTheme
        Get
            Return _instance.Value
        End Get
    End Property
#End Region

#Region "IO"
    ''' <summary>
    ''' Colours are added to the existing dictionary without clearing it. In a second call the file's
    ''' first key already exists, so the built-in theme is loaded in its place.
    ''' </summary>
    Public Sub Load()
        Try
            Dim xmlDoc As New Xml.XmlDocument()
            ' The file must follow the built-in layout: a Theme root holding App, UI-elements and
            ' Colors sections.
            xmlDoc.Load(vbLib.getClientPath() & "OEM\colours.xml")

            ' A missing App, UI-elements or Colors section makes SelectSingleNode return Nothing,
            ' and the loops then throw outside their per-entry handlers. The catch below treats
            ' that like any other file error.
            LoadXmlNodeColors(xmlDoc)
        Catch ex As Exception
            ' Any failure falls back to the built-in theme: a missing file, bad XML or a bad
            ' colour. Colours already read from the file are removed first.
            ColorDictionary.Clear()
            ' The built-in theme is parsed with no catch of its own, so an error in it leaves Load
            ' and, during construction, reaches the Lazy initialiser.
            LoadDefaultTheme()
        End Try
    End Sub

    Private Sub LoadDefaultTheme()
        Dim xmlstr As String = DEFAULT_THEME
        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.LoadXml(xmlstr)

        LoadXmlNodeColors(xmlDoc)

    End Sub

    ''' <summary>
    ''' Flattens three sections into ColorDictionary. App attribute BackColor becomes key
    ''' AppBackColor, Button attribute HoverBackColor becomes ButtonHoverBackColor, and the Colors
    ''' child Orange becomes key Orange. One bad entry aborts the rest with a DavException, and
    ''' entries added before it stay in the dictionary.
    ''' </summary>
    Private Sub LoadXmlNodeColors(doc As Xml.XmlDocument)
        'Load the app colors
        Dim appNode As Xml.XmlNode = doc.SelectSingleNode("/Theme/App")
        Dim attr As Xml.XmlAttribute
        For Each attr In appNode.Attributes
            Try
                Dim c As Color = ColorFromString(attr.Value)
                Dim key As String = appNode.Name & attr.Name

                ' Add throws on a duplicate key. That failure is reported as a DavException
                ' naming the attribute.
                ColorDictionary.Add(key, c)
            Catch ex As Exception
                ' Only this message includes the underlying exception text; the other two sections
                ' report just the attribute and node names.
                Throw New DavException("Problem with " & attr.Name & " attribute in " & appNode.Name & " node." & Environment.NewLine & ex.Message)
            End Try
        Next

        'Load the UI element colors
        Dim uiElementsNode As Xml.XmlNode = doc.SelectSingleNode("/Theme/UI-elements")
        Dim node As Xml.XmlNode
        ' Each child element of UI-elements names a control type or section, and that name must
        ' match what is later passed to GetColor.
        For Each node In uiElementsNode.ChildNodes
            For Each attr In node.Attributes
                Try
                    Dim c As Color = ColorFromString(attr.Value)
                    Dim key = node.Name & attr.Name

                    ColorDictionary.Add(key, c)
                Catch ex As Exception
                    Throw New DavException("Problem with " & attr.Name & " attribute in " & node.Name & " node.")
                End Try
            Next
        Next

        'Load additional colors
        Dim addColorsNode As Xml.XmlNode = doc.SelectSingleNode("/Theme/Colors")
        Dim subnode As Xml.XmlNode
        ' Here colours are element text rather than attributes, and the key has no section prefix.
        For Each subnode In addColorsNode.ChildNodes
            Try
                Dim c As Color = ColorFromString(subnode.InnerText)
                Dim key = subnode.Name
                ColorDictionary.Add(key, c)
            Catch ex As Exception
                Throw New DavException("Problem with " & subnode.Name & " attribute in " & addColorsNode.Name & " node.")
            End Try
        Next

    End Sub

#End Region

#Region "Get color"
    ''' <summary>
    ''' Shared by every lookup. Only LoadXmlNodeColors adds to it, and only Load's fallback clears
    ''' it.
    ''' </summary>
    Private ColorDictionary As New Dictionary(Of String, Color)

    ''' <summary>
    ''' The key is the type name of T plus colorName. For example, GetColor(Of
    ''' LogicViewTV)("BorderColor") reads LogicViewTVBorderColor, then AppBorderColor, then returns
    ''' Color.Black, so an unknown name never throws.
    ''' </summary>
    Public Function GetColor(Of T)(colorName As String) As Color
        If colorName Is Nothing Then
            Throw New Exception("Color name cannot be null")
        End If

        Dim retColor As Color

        Dim elementName As String
        Try
            elementName = GetType(T).Name
        Catch ex As Exception
            Throw ex
        End Try

        Dim key As String = elementName & colorName

        If ColorDictionary.ContainsKey(key) Then
            retColor = ColorDictionary.Item(key)
        ElseIf ColorDictionary.ContainsKey("App" & colorName) Then
            retColor = ColorDictionary("App" & colorName)
        Else
            retColor = Color.Black
        End If
        Return retColor

    End Function

    ''' <summary>
    ''' Same lookup with an explicit prefix. For example, GetColor("Panel", "MenuBackColor") reads
    ''' PanelMenuBackColor, then AppMenuBackColor, then returns black.
    ''' </summary>
    Public Function GetColor(sectionName As String, colorName As String) As Color
        If colorName Is Nothing Then
            Throw New Exception("Color name cannot be null")
        End If
        If sectionName Is Nothing Then
            Throw New Exception("Color name cannot be null")
        End If

        Dim retColor As Color

        Dim key As String = sectionName & colorName

        If ColorDictionary.ContainsKey(key) Then
            retColor = ColorDictionary.Item(key)
        ElseIf ColorDictionary.ContainsKey("App" & colorName) Then
            retColor = ColorDictionary("App" & colorName)
        Else
            retColor = Color.Black
        End If
        Return retColor

    End Function
    
    ''' <summary>
    ''' Expects "r,g,b". The first three comma-separated parts become integers and any further parts
    ''' are ignored. Fewer than three parts, a non-numeric part or a value outside 0 to 255 throws,
    ''' and the caller turns that into a DavException. The result is always fully opaque.
    ''' </summary>
    Private Function ColorFromString(str As String) As Color
        Dim rgb() As String = str.Split(","c)
        Return Color.FromArgb(CType(rgb(0), Integer), CType(rgb(1), Integer), CType(rgb(2), Integer))
    End Function

#End Region

#Region "Event"
    ''' <summary>
    ''' Raised only through OnThemeChanged, with the theme as sender.
    ''' </summary>
    Public Event ThemeChanged(sender As Object, e As EventArgs)
    Private Sub OnThemeChanged(e As EventArgs)
        RaiseEvent ThemeChanged(Me, e)
    End Sub
#End Region

#Region "Some othe common used colors"
    Public Property DisableColor As Color = Color.FromArgb(230, 230, 230)
#End Region


    ''' <summary>
    ''' Built-in theme used when the file cannot be loaded. Its App entries give GetColor's
    ''' fallbacks, and each UI-elements child, such as LogicViewTV, gives that control's keys.
    ''' </summary>
    Private DEFAULT_THEME As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf &
        "        <Theme name=""Tallerel"">" & vbCrLf &
        "          <App BackColor=""255,255,255"" ForeColor=""38,38,38"" BorderColor=""38,38,38"" DisabledBackColor=""230,230,230"" DisabledForeColor=""210,210,210""/>" & vbCrLf &
        "          <UI-elements>" & vbCrLf &
        "            <Header BackColor=""191,191,191"" ForeColor=""38,38,38""/>" & vbCrLf &
        "            <BrilariaLabel BackColor=""255,255,255"" ForeColor=""38,38,38"" DisabledForeColor=""210,210,210"" SpecialColor=""100,100,100""/>" & vbCrLf &
        "            <Button BorderColor=""38,38,38"" BackColor=""255,255,255"" ForeColor=""38,38,38""" & vbCrLf &
        "             HoverBackColor=""38,38,38"" HoverForeColor=""255,255,255"" HoverBorderColor=""38,38,38""" & vbCrLf &
        "             ClickBackColor=""255,163,0"" ClickForeColor=""255,255,255"" ClickBorderColor=""255,163,0""" & vbCrLf &
        "             DisabledBackColor=""220,220,220"" DisabledForeColor=""169,169,169"" DisabledBorderColor=""169,169,169""/>" & vbCrLf &
        "            <BrilariaTabControl ForeColor=""100,100,100"" HoverColor=""150,150,150"" ClickColor=""255,163,0"" BorderColor=""100,100,100""/>" & vbCrLf &
        "            <MainScreenItems ForeColor=""255,170,0""/>" & vbCrLf &
        "            <MainScreenSeparators ForeColor=""255,255,255""/>" & vbCrLf &
        vbTab & "        <HighlightedText OKForeColor=""38,38,38"" OKBackColor=""144,238,144"" WrongForeColor=""38,38,38"" WrongBackColor=""240,128,128""/>" & vbCrLf &
        "            <BrilariaVideoViewerSelect ForeColor=""255,164,9""/>    " & vbCrLf &
        "            <BrilariaVideoViewerEmpty BackColor=""217,217,217""/>" & vbCrLf &
        "            <BrilariaVideoViewerText ForeColor=""255,164,9""/>" & vbCrLf &
        "            <Panel BackColor=""125,134,140"" ForeColor=""255,255,255""" & vbCrLf &
        "             ClickBackColor=""255,163,0"" ClickForeColor=""255,255,255""" & vbCrLf &
        "             HoverBackColor=""255,163,0"" HoverForeColor=""255,255,255""" & vbCrLf &
        "             MenuBackColor=""255,255,255"" MenuForeColor=""125,134,140"" MenuHoverBackColor=""190,194,197"" MenuHoverForeColor=""255,255,255"" MenuBorderColor=""190,194,197""" & vbCrLf &
        "             StaticBackColor=""229,231,232"" StaticForeColor=""125,134,140""" & vbCrLf &
        "             SupportBackColor=""230,230,230""/>" & vbCrLf &
        "            <ComboBox BackColor=""210,210,210"" ForeColor=""38,38,38"" HoverColor=""38,38,38"" DisabledBackColor=""230,230,230"" DisabledForeColor=""210,210,210""/>" & vbCrLf &
        "            <TextBox BackColor=""210,210,210"" ForeColor=""38,38,38"" DisabledBackColor=""230,230,230"" DisabledForeColor=""66,66,66"" SelectBackColor=""102,102,102"" SelectForeColor=""255,255,255""/>" & vbCrLf &
        "            <NumericUpDown BackColor=""210,210,210"" ForeColor=""38,38,38""/>" & vbCrLf &
        "            <LogicViewTV BackColor=""255,255,255"" ForeColor=""38,38,38"" BorderColor=""169, 169, 169""/>" & vbCrLf &
        "            <BrilariaGroupBox BackColor=""255,255,255"" ForeColor=""38,38,38"" BorderColor=""210,210,210""/>" & vbCrLf &
        "            <ListView BackColor=""255,255,255"" ForeColor=""38,38,38"" BorderColor=""169,169,169"" DisabledForeColor=""169,169,169"" ProtectedBackColor=""230,230,230""/>" & vbCrLf &
        "            <PictureBox ClickColor=""255,163,0"" HoverColor=""38,38,38"" ForeColor=""38,38,38"" BackColor=""255,255,255""/>" & vbCrLf &
        "            <TreeView DisabledForeColor=""210,210,210"" LRForeColor=""255,163,0""/>" & vbCrLf &
        "          </UI-elements>" & vbCrLf &
        "  " & vbCrLf &
        "          <Colors>" & vbCrLf &
        "            <Black>38,38,38</Black>" & vbCrLf &
        "            <Gray>217,217,217</Gray>" & vbCrLf &
        "            <Orange>255,163,0</Orange>" & vbCrLf &
        "            <title>38,38,38</title>" & vbCrLf &
        "            <subtitle>128,128,128</subtitle>" & vbCrLf &
        "            <section>38,38,48</section>" & vbCrLf &
        "            <subsection>115,115,115</subsection>" & vbCrLf &
        "            <textbox>210,210,210</textbox>" & vbCrLf &
        "          </Colors>" & vbCrLf &
        "        </Theme>"

#Region "Brilaria theme colors"
    ''' <summary>
    ''' These names are passed as colorName and join a type or section name into keys such as
    ''' ButtonBorderColor.
    ''' </summary>
    Public Structure ControlColor
        Const ForeColor As String = "ForeColor"
        Const BackColor As String = "BackColor"
        Const Bordercolor As String = "BorderColor"
    End Structure
    Public Enum ButtonState As Integer
        NORMAL = 0
        HOVER = 1
        CLICKED = 2
        DISABLED = 3
    End Enum
#End Region

End Class
