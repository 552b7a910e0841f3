' Stand-in for the AMS.Profile library, which no package registry serves. It holds only the
' members that VALRETIA.Framework.Config.ProgramOptions calls: a profile of sections and entries
' kept in an INI file, an XML file, a .config file or the registry. Every SetValue writes to the
' store at once, and every read goes to the store.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace AMS.Profile
    Public MustInherit Class Profile
        ''' <summary>
        ''' The file that holds the profile (unused by Registry).
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' The stored value, or Nothing when the entry is absent.
        ''' </summary>
        Public MustOverride Function GetValue(ByVal section As String, ByVal entry As String) As Object

        Public MustOverride Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)

        Public MustOverride Sub RemoveEntry(ByVal section As String, ByVal entry As String)

        Public Function HasEntry(ByVal section As String, ByVal entry As String) As Boolean
            Return GetValue(section, entry) IsNot Nothing
        End Function

        ''' <summary>
        ''' The stored value in the type of defaultValue, or defaultValue when the entry is absent.
        ''' </summary>
        Public Function GetValue(ByVal section As String, ByVal entry As String, ByVal defaultValue As Object) As Object
            Dim value As Object = GetValue(section, entry)
            If value Is Nothing Then Return defaultValue
            If defaultValue Is Nothing Then Return value
            Return Convert.ChangeType(value, defaultValue.GetType, CultureInfo.InvariantCulture)
        End Function

        Protected Shared Function AsText(ByVal value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' [section] lines followed by entry=value lines.
    ''' </summary>
    Public Class Ini
        Inherits Profile

        Public Overrides Function GetValue(ByVal section As String, ByVal entry As String) As Object
            Dim lines As List(Of String) = ReadLines()
            Dim i As Integer = FindEntry(lines, section, entry)
            If i < 0 Then Return Nothing
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1)
        End Function

        Public Overrides Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)
            Dim lines As List(Of String) = ReadLines()
            Dim line As String = entry & "=" & AsText(value)
            Dim i As Integer = FindEntry(lines, section, entry)
            If i >= 0 Then
                lines(i) = line
            Else
                i = lines.IndexOf("[" & section & "]")
                If i < 0 Then
                    lines.Add("[" & section & "]")
                    lines.Add(line)
                Else
                    ' The new entry goes to the end of its section.
                    i += 1
                    While i < lines.Count AndAlso Not lines(i).StartsWith("[")
                        i += 1
                    End While
                    lines.Insert(i, line)
                End If
            End If
            File.WriteAllLines(Name, lines)
        End Sub

        Public Overrides Sub RemoveEntry(ByVal section As String, ByVal entry As String)
            Dim lines As List(Of String) = ReadLines()
            Dim i As Integer = FindEntry(lines, section, entry)
            If i < 0 Then Return
            lines.RemoveAt(i)
            File.WriteAllLines(Name, lines)
        End Sub

        Private Function ReadLines() As List(Of String)
            If File.Exists(Name) Then Return New List(Of String)(File.ReadAllLines(Name))
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Index of the entry's line within its section, or -1.
        ''' </summary>
        Private Shared Function FindEntry(ByVal lines As List(Of String), ByVal section As String, ByVal entry As String) As Integer
            ' Sections and entries are matched here with case-sensitive string comparison, unlike
            ' the Windows profile API behind the library's Ini class, which ignores case.
            Dim inSection As Boolean = False
            For i As Integer = 0 To lines.Count - 1
                If lines(i).StartsWith("[") Then
                    inSection = (lines(i) = "[" & section & "]")
                ElseIf inSection AndAlso lines(i).IndexOf("="c) >= 0 AndAlso lines(i).Substring(0, lines(i).IndexOf("="c)) = entry Then
                    Return i
                End If
            Next
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' &lt;profile&gt;&lt;section name="..."&gt;&lt;entry name="..."&gt;value&lt;/entry&gt;...
    ''' </summary>
    Public Class Xml
        Inherits Profile

        Public Overrides Function GetValue(ByVal section As String, ByVal entry As String) As Object
            Dim node As XmlElement = FindEntry(Load(), section, entry, False)
            If node Is Nothing Then Return Nothing
            Return ReadNode(node)
        End Function

        Public Overrides Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)
            Dim doc As XmlDocument = Load()
            WriteNode(FindEntry(doc, section, entry, True), AsText(value))
            doc.Save(Name)
        End Sub

        Public Overrides Sub RemoveEntry(ByVal section As String, ByVal entry As String)
            Dim doc As XmlDocument = Load()
            Dim node As XmlElement = FindEntry(doc, section, entry, False)
            If node Is Nothing Then Return
            node.ParentNode.RemoveChild(node)
            doc.Save(Name)
        End Sub

        Protected Overridable ReadOnly Property RootName As String
            Get
                Return "profile"
            End Get
        End Property

        ''' <summary>
        ''' The element that holds the entry of the section; with create, missing elements are added.
        ''' </summary>
        Protected Overridable Function FindEntry(ByVal doc As XmlDocument, ByVal section As String, ByVal entry As String, ByVal create As Boolean) As XmlElement
            Dim sect As XmlElement = Child(doc.DocumentElement, "section", "name", section, create)
            If sect Is Nothing Then Return Nothing
            Return Child(sect, "entry", "name", entry, create)
        End Function

        Protected Overridable Function ReadNode(ByVal node As XmlElement) As String
            Return node.InnerText
        End Function

        Protected Overridable Sub WriteNode(ByVal node As XmlElement, ByVal value As String)
            node.InnerText = value
        End Sub

        ''' <summary>
        ''' The child element named tag whose attribute attr is value.
        ''' </summary>
        Protected Shared Function Child(ByVal parent As XmlElement, ByVal tag As String, ByVal attr As String, ByVal value As String, ByVal create As Boolean) As XmlElement
            For Each node As XmlElement In parent.GetElementsByTagName(tag)
                If node.ParentNode Is parent AndAlso node.GetAttribute(attr) = value Then Return node
            Next
            If Not create Then Return Nothing
            Dim added As XmlElement = parent.OwnerDocument.CreateElement(tag)
            added.SetAttribute(attr, value)
            parent.AppendChild(added)
            Return added
        End Function

        Private Function Load() As XmlDocument
            Dim doc As New XmlDocument
            If File.Exists(Name) Then
                doc.Load(Name)
            Else
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(RootName))
            End If
            Return doc
        End Function
    End Class

    ''' <summary>
    ''' A .config file: &lt;configuration&gt;&lt;section&gt;&lt;add key="..." value="..."/&gt;...
    ''' Section names are encoded as XML names.
    ''' </summary>
    Public Class Config
        Inherits Xml

        Protected Overrides ReadOnly Property RootName As String
            Get
                Return "configuration"
            End Get
        End Property

        Protected Overrides Function FindEntry(ByVal doc As XmlDocument, ByVal section As String, ByVal entry As String, ByVal create As Boolean) As XmlElement
            Dim tag As String = XmlConvert.EncodeLocalName(section)
            Dim sect As XmlElement = TryCast(doc.DocumentElement(tag), XmlElement)
            If sect Is Nothing Then
                If Not create Then Return Nothing
                sect = doc.CreateElement(tag)
                doc.DocumentElement.AppendChild(sect)
            End If
            Return Child(sect, "add", "key", entry, create)
        End Function

        Protected Overrides Function ReadNode(ByVal node As XmlElement) As String
            Return node.GetAttribute("value")
        End Function

        Protected Overrides Sub WriteNode(ByVal node As XmlElement, ByVal value As String)
            node.SetAttribute("value", value)
        End Sub
    End Class

    ''' <summary>
    ''' Values under root\subKeyPath, one subkey a section.
    ''' </summary>
    Public Class Registry
        Inherits Profile

        Private ReadOnly _root As Microsoft.Win32.RegistryKey
        Private ReadOnly _subKeyPath As String

        Public Sub New(ByVal root As Microsoft.Win32.RegistryKey, ByVal subKeyPath As String)
            _root = root
            _subKeyPath = subKeyPath
        End Sub

        Public Overrides Function GetValue(ByVal section As String, ByVal entry As String) As Object
            Using key As Microsoft.Win32.RegistryKey = _root.OpenSubKey(_subKeyPath & "\" & section)
                If key Is Nothing Then Return Nothing
                Return key.GetValue(entry)
            End Using
        End Function

        Public Overrides Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)
            Using key As Microsoft.Win32.RegistryKey = _root.CreateSubKey(_subKeyPath & "\" & section)
                key.SetValue(entry, AsText(value))
            End Using
        End Sub

        Public Overrides Sub RemoveEntry(ByVal section As String, ByVal entry As String)
            Using key As Microsoft.Win32.RegistryKey = _root.OpenSubKey(_subKeyPath & "\" & section, True)
                If key IsNot Nothing Then key.DeleteValue(entry, False)
            End Using
        End Sub
    End Class
End Namespace
