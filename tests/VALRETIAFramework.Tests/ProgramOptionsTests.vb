' Checks that ProgramOptions saves and reloads the public properties of registered option objects,
' both in each private store (INI, XML, config, registry) and in a global XML file. Each helper
' registers an AppOptions object, sets the path and store type, then calls InitializePrivate or
' InitializeGlobal last, which fills the object from the store. Save...Changes writes the object's
' current values back, and ReadUserChanges reloads them. Round trips go through separate
' ProgramOptions instances, so only stored data can carry values across.
Imports System.ComponentModel
Imports VALRETIA.Framework.Config

Public Class ProgramOptionsTests
    Public Enum Mode
        Slow
        Fast
    End Enum

    Public Class Pos
        Public Property X As Integer = 3
    End Class

    Public Class AppOptions
        ''' <summary>
        ''' The Category name becomes the INI section, as IniRoundTrip checks with [General].
        ''' </summary>
        <Category("General")>
        Public Property Title As String = "default"
        <Category("General")>
        Public Property Count As Integer = 1
        Public Property Enabled As Boolean = False
        Public Property Ratio As Double = 0.5
        Public Property Speed As Mode = Mode.Slow
        Public Property Stamp As DateTime = New DateTime(2000, 1, 1)
        Public Property Files As New List(Of String)
        Public Property Place As New Pos
        ''' <summary>
        ''' Not browsable, so it is neither written nor read; AssertChanged expects a fresh object
        ''' to keep its default.
        ''' </summary>
        <Browsable(False)>
        Public Property Hidden As String = "not stored"
    End Class

    Private Shared Sub Change(ByVal o As AppOptions)
        o.Title = "changed"
        o.Count = 42
        o.Enabled = True
        o.Ratio = 1.25
        o.Speed = Mode.Fast
        o.Stamp = New DateTime(2026, 12, 24, 15, 30, 0)
        o.Files = New List(Of String) From {"a.txt", "b.txt"}
        o.Hidden = "changed"
    End Sub

    Private Shared Sub AssertChanged(ByVal o As AppOptions)
        Assert.Equal("changed", o.Title)
        Assert.Equal(42, o.Count)
        Assert.True(o.Enabled)
        Assert.Equal(1.25, o.Ratio)
        Assert.Equal(Mode.Fast, o.Speed)
        Assert.Equal(New DateTime(2026, 12, 24, 15, 30, 0), o.Stamp)
        Assert.Equal(New List(Of String) From {"a.txt", "b.txt"}, o.Files)
        ' Change set Hidden too, so seeing the default here shows the property was skipped.
        Assert.Equal("not stored", o.Hidden)
        ' Change never touches Place, so its default 3 is expected.
        Assert.Equal(3, o.Place.X)
    End Sub

    ''' <summary>
    ''' Registration and settings must come before InitializePrivate, which loads stored values into
    ''' o; PrivateError serves as the assertion message on failure.
    ''' </summary>
    Private Shared Function OpenPrivate(ByVal store As ProgramOptions.OptTypePrivate, ByVal privatePath As String, ByVal o As AppOptions) As ProgramOptions
        Dim po As New ProgramOptions("MyApp")
        po.AddPrivateOption(o)
        po.PrivatePath = privatePath
        po.PrivateOptType = store
        Assert.True(po.InitializePrivate(), po.PrivateError)
        Return po
    End Function

    Private Shared Function OpenGlobal(ByVal globalFile As String, ByVal o As AppOptions, ByVal create As Boolean) As ProgramOptions
        Dim po As New ProgramOptions("MyApp")
        po.AddGlobalOption(o)
        po.GlobalFileName = globalFile
        po.GlobalOptType = ProgramOptions.OptTypeGlobal.OptTypeXML
        ' create is True on the first open, before the file exists, and False when reading it
        ' back.
        Assert.True(po.InitializeGlobal(create), po.GlobalError)
        Return po
    End Function

    Private Shared Sub PrivateRoundTrip(ByVal store As ProgramOptions.OptTypePrivate, ByVal privatePath As String)
        Dim first As New AppOptions
        Dim po As ProgramOptions = OpenPrivate(store, privatePath, first)
        Assert.Equal("default", first.Title)
        Change(first)
        po.SaveUserChanges()
        Dim second As New AppOptions
        ' A new instance with a new object only sees values that reached the store.
        Dim po2 As ProgramOptions = OpenPrivate(store, privatePath, second)
        AssertChanged(second)
        ' ReadUserChanges takes back what another instance saved.
        Dim third As New AppOptions
        third.Title = "unsaved"
        ' third joins the first instance after initialization, and ReadUserChanges must still fill
        ' it from the store, replacing "unsaved".
        po.AddPrivateOption(third)
        po.ReadUserChanges()
        Assert.Equal("changed", third.Title)
        ' A shorter list leaves no old element behind.
        second.Files.RemoveAt(0)
        po2.SaveUserChanges()
        Dim fourth As New AppOptions
        OpenPrivate(store, privatePath, fourth)
        Assert.Equal(New List(Of String) From {"b.txt"}, fourth.Files)
    End Sub

    <Fact>
    Public Sub IniRoundTrip()
        Dim dir As String = TestDir.Make()
        PrivateRoundTrip(ProgramOptions.OptTypePrivate.OptTypeIni, dir)
        ' The INI file is named after the application name with an .INI suffix.
        Dim ini As String = File.ReadAllText(Path.Combine(dir, "MyApp.INI"))
        Assert.Contains("[General]", ini)
        Assert.Contains("Count=42", ini)
        Assert.Contains("Ratio=1.25", ini)
        Assert.DoesNotContain("Hidden", ini)
    End Sub

    <Fact>
    Public Sub XmlRoundTrip()
        PrivateRoundTrip(ProgramOptions.OptTypePrivate.OptTypeXML, TestDir.Make())
    End Sub

    <Fact>
    Public Sub ConfigRoundTrip()
        PrivateRoundTrip(ProgramOptions.OptTypePrivate.OptTypeConf, TestDir.Make())
    End Sub

    <Fact>
    Public Sub RegistryRoundTrip()
        ' A unique key under HKCU keeps runs apart; the Finally block deletes it, and False avoids
        ' an error if the key was never made.
        Dim key As String = "Software\ValretiaTest" & Guid.NewGuid().ToString("N")
        Try
            PrivateRoundTrip(ProgramOptions.OptTypePrivate.OptTypeReg, key)
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub GlobalOptionsAreSaved()
        Dim file As String = Path.Combine(TestDir.Make(), "global.xml")
        Dim first As New AppOptions
        Dim po As ProgramOptions = OpenGlobal(file, first, True)
        Change(first)
        po.SaveGlobalChanges()
        Dim second As New AppOptions
        OpenGlobal(file, second, False)
        AssertChanged(second)
    End Sub

    <Fact>
    Public Sub RelativeFolderKeepsSmallDouble()
        Dim oldDir As String = Environment.CurrentDirectory
        ' The working directory is process-wide, so it is restored in Finally; here "cfg" resolves
        ' against it.
        Environment.CurrentDirectory = TestDir.Make()
        Try
            Dim first As New AppOptions
            Dim po As ProgramOptions = OpenPrivate(ProgramOptions.OptTypePrivate.OptTypeIni, "cfg", first)
            ' 0.00001 must read back exactly equal, so the stored text has to keep the full value
            ' rather than a rounded one.
            first.Ratio = 0.00001
            po.SaveUserChanges()
            ' The file lands in cfg below the working directory.
            Assert.True(File.Exists(Path.Combine("cfg", "MyApp.INI")))
            Dim second As New AppOptions
            OpenPrivate(ProgramOptions.OptTypePrivate.OptTypeIni, "cfg", second)
            Assert.Equal(0.00001, second.Ratio)
        Finally
            Environment.CurrentDirectory = oldDir
        End Try
    End Sub

    <Fact>
    Public Sub SaveWorksAgainAfterReadErrorIsGone()
        Dim dir As String = TestDir.Make()
        Dim first As New AppOptions
        Dim po As ProgramOptions = OpenPrivate(ProgramOptions.OptTypePrivate.OptTypeXML, dir, first)
        Dim store As String = Path.Combine(dir, "MyApp.XML")
        Dim good As String = File.ReadAllText(store)
        ' Corrupt XML makes ReadUserChanges set PrivateError; after restoring the file and reading
        ' again, saving must work once more.
        File.WriteAllText(store, "<broken")
        po.ReadUserChanges()
        Assert.NotEqual("", po.PrivateError)
        File.WriteAllText(store, good)
        po.ReadUserChanges()
        first.Title = "saved"
        po.SaveUserChanges()
        Dim second As New AppOptions
        OpenPrivate(ProgramOptions.OptTypePrivate.OptTypeXML, dir, second)
        Assert.Equal("saved", second.Title)
    End Sub

    <Fact>
    Public Sub MissingPathsGiveErrors()
        Dim po As New ProgramOptions("MyApp")
        po.AddPrivateOption(New AppOptions)
        po.PrivateOptType = ProgramOptions.OptTypePrivate.OptTypeIni
        ' No PrivatePath was set, so initialization fails with this message; the global side fails
        ' the same way without GlobalFileName.
        Assert.False(po.InitializePrivate())
        Assert.Equal("No private path defined", po.PrivateError)
        po.AddGlobalOption(New AppOptions)
        Assert.False(po.InitializeGlobal(True))
        Assert.Equal("No global path defined", po.GlobalError)
    End Sub
End Class
