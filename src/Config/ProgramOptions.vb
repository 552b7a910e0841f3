' Loads and stores the browsable properties of registered option objects in AMS.Profile stores,
' with one list and profile for global settings and one for private settings. Callers set the
' store kind and location, add option objects, then call InitializeGlobal or InitializePrivate.
' Each of these builds its profile and copies stored values into every object. For each property,
' the Category names the section and the DisplayName names the entry, and the property's current
' value serves as the default. ReadUserChanges re-reads the private objects, and SaveUserChanges
' and SaveGlobalChanges write them back, each only after a successful initialization. Private
' settings can also live in the current user's registry.
Imports System.Globalization
Imports System.Xml.Serialization
Imports System.IO
Imports Microsoft.Win32
Imports AMS.Profile
Imports System.ComponentModel
Imports System.Reflection

Namespace Config
Public Class ProgramOptions

    ''' <summary>
    ''' The name becomes the registry subkey under PrivatePath and the base name of the private
    ''' file, so it has to be usable as both.
    ''' </summary>
    Public Sub New(ProgramName As String)
        _ProgName = ProgramName
    End Sub

#Region "Global"

    ''' <summary>
    ''' Option objects filled from the global profile; GetGlobalOptionByType finds them by exact
    ''' runtime type.
    ''' </summary>
    Dim GlobalConfigList As New List(Of Object)

    Private _ProgName As String = ""
    Public ReadOnly Property ProgramName() As String
        Get
            Return _ProgName
        End Get
    End Property

    Private _GlobalOptType As OptTypeGlobal
    Public Property GlobalOptType() As OptTypeGlobal
        Get
            Return _GlobalOptType
        End Get
        Set(ByVal value As OptTypeGlobal)
            ' Once InitializeGlobal has succeeded, a new store kind is ignored; only
            ' AddGlobalOption or RemoveGlobalOption clear the flag again.
            If _GlobalInitialized = False Then _GlobalOptType = value
        End Set
    End Property
    ''' <summary>
    ''' Read only while GlobalInitialized is False, so a changed name takes effect after
    ''' AddGlobalOption or RemoveGlobalOption clears the flag and InitializeGlobal runs again. The
    ''' same string is used as the file name for INI, XML and Config stores.
    ''' </summary>
    Public Property GlobalFileName() As String

    Private _GlobalInitialized As Boolean = False
    Public ReadOnly Property GlobalInitialized() As Boolean
        Get
            Return _GlobalInitialized
        End Get
    End Property

    ''' <summary>
    ''' Description: (Get) Fehlermeldung von InitializeGlobal
    ''' </summary>
    Private _ErrGlobalString As String = ""
    ''' <summary>
    ''' Cleared at the start of each InitializeGlobal attempt, then set to the first failing
    ''' object's message or to the missing-path text.
    ''' </summary>
    Public ReadOnly Property GlobalError() As String
        Get
            Return _ErrGlobalString
        End Get
    End Property

#End Region

#Region "Private"


    ''' <summary>
    ''' Option objects bound to the private profile. Adding one does not reset PrivateInitialized,
    ''' so a newly added object is filled only by the next ReadUserChanges.
    ''' </summary>
    Dim PrivatConfigList As New List(Of Object)

    Private _PrivateOptType As OptTypePrivate
    Public Property PrivateOptType() As OptTypePrivate
        Get
            Return _PrivateOptType
        End Get
        Set(ByVal value As OptTypePrivate)
            ' Ignored after a successful InitializePrivate; after that, only a failed
            ' ReadUserChanges clears PrivateInitialized, so the store kind is otherwise fixed.
            If _PrivatInitialized = False Then _PrivateOptType = value
        End Set
    End Property

    Private _PrivatePath As String = ""
    Private _PrivateFileName As String = ""
    Public ReadOnly Property PrivateFileName As String
        Get
            ' The name is built by DoInitializePrivateFile, so it is empty before
            ' InitializePrivate and is reported empty for None and registry stores whatever the
            ' field holds.
            Select Case _PrivateOptType
                Case OptTypePrivate.None, OptTypePrivate.OptTypeReg
                    Return ""
                Case Else
                    Return _PrivateFileName
            End Select
        End Get
    End Property

    Public Property PrivatePath As String
        Get
            Return _PrivatePath
        End Get
        Set(ByVal value As String)
            ' Same lock as the store kind: the folder or registry path can change only while
            ' PrivateInitialized is False.
            If _PrivatInitialized = False Then _PrivatePath = value
        End Set
    End Property

    Private _PrivatInitialized As Boolean = False
    Public ReadOnly Property PrivateInitialized() As Boolean
        Get
            Return _PrivatInitialized
        End Get
    End Property

    ''' <summary>
    ''' Description: (Get) Fehlermeldung von InitializePrivate
    ''' </summary>
    Private _ErrPrivateString As String = ""
    ''' <summary>
    ''' Also written by ReadUserChanges and by folder creation in DoInitializePrivateFile, not only
    ''' by the loop in InitializePrivate.
    ''' </summary>
    Public ReadOnly Property PrivateError() As String
        Get
            Return _ErrPrivateString
        End Get
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Compares runtime types with Is, so a derived class does not match its base type. The first
    ''' match in insertion order is returned, or Nothing if there is none; with two objects of the
    ''' same type added, the earlier one is found.
    ''' </summary>
    Public Function GetPrivateOptionByType(ByVal type As Type) As Object
        Dim resOption As Object = Nothing

        For Each iopt In PrivatConfigList
            If iopt.GetType() Is type Then
                resOption = iopt
                Exit For
            End If
        Next

        Return resOption
    End Function

    Public Function GetGlobalOptionByType(ByVal type As Type) As Object
        Dim resOption As Object = Nothing

        For Each iopt In GlobalConfigList
            If iopt.GetType() Is type Then
                resOption = iopt
                Exit For
            End If
        Next

        Return resOption
    End Function

    ''' <summary>
    ''' Duplicates are allowed; the object is filled on the next ReadUserChanges, or by
    ''' InitializePrivate if that has not yet succeeded.
    ''' </summary>
    Public Sub AddPrivateOption(opt As Object)
        PrivatConfigList.Add(opt)
    End Sub

    ''' <summary>
    ''' Returns True after removing the first element equal to opt, and False when it is absent. The
    ''' profile and PrivateInitialized stay unchanged, so the removed object's entries remain in the
    ''' store.
    ''' </summary>
    Public Function RemovePrivateOption(opt As Object)
        Dim result
        If PrivatConfigList.Contains(opt) Then
            PrivatConfigList.Remove(opt)
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Clears GlobalInitialized so the next InitializeGlobal reads every global object again,
    ''' including the new one; until then SaveGlobalChanges writes nothing.
    ''' </summary>
    Public Sub AddGlobalOption(opt As Object)
        GlobalConfigList.Add(opt)
        _GlobalInitialized = False
    End Sub

    ''' <summary>
    ''' A successful removal also clears GlobalInitialized, which blocks SaveGlobalChanges until
    ''' InitializeGlobal succeeds again.
    ''' </summary>
    Public Function RemoveGlobalOption(opt As Object)
        Dim result
        If GlobalConfigList.Contains(opt) Then
            GlobalConfigList.Remove(opt)
            result = True
            _GlobalInitialized = False
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Once initialized, it does nothing and returns True. Otherwise it builds the private profile
    ''' for the chosen store and reads every private object, writing defaults for missing entries.
    ''' It reports success only if the list is non-empty and no read failed, with details left in
    ''' PrivateError.
    ''' </summary>
    Public Function InitializePrivate() As Boolean
        If _PrivatInitialized = False Then
            _ErrPrivateString = ""
            ' An empty PrivatePath stops here with an error for every store kind, including None
            ' and registry.
            If _PrivatePath <> "" Then
                Select Case _PrivateOptType
                    Case OptTypePrivate.None
                        ' do nothing
                    Case OptTypePrivate.OptTypeReg
                        _PrivateFileName = ""
                        ' The key is HKEY_CURRENT_USER\<PrivatePath>\<ProgramName>; for example
                        ' "Software\Tools" and "App" give HKEY_CURRENT_USER\Software\Tools\App.
                        _PrivateProfile = New AMS.Profile.Registry(Microsoft.Win32.Registry.CurrentUser, _PrivatePath + "\" + _ProgName)
                    Case OptTypePrivate.OptTypeIni
                        _PrivateProfile = New Ini
                        ' Creates the folder if needed and sets _PrivateFileName, which has to
                        ' happen before the name is handed to the profile on the next line.
                        DoInitializePrivateFile()
                        _PrivateProfile.Name = _PrivateFileName
                    Case OptTypePrivate.OptTypeXML
                        _PrivateProfile = New AMS.Profile.Xml
                        DoInitializePrivateFile()
                        _PrivateProfile.Name = _PrivateFileName
                    Case OptTypePrivate.OptTypeConf
                        _PrivateProfile = New AMS.Profile.Config
                        DoInitializePrivateFile()
                        _PrivateProfile.Name = _PrivateFileName
                End Select

                ' An empty list leaves PrivateInitialized False, so the method returns False and
                ' saves stay blocked even though no error text is set.
                If PrivatConfigList.Count > 0 Then
                    For Each PrivatOpt In PrivatConfigList
                        Try
                            ' CreateValue is True here, so entries missing from the store are
                            ' written with the object's current values before the read.
                            ReadOptionsByObjectProperties(PrivatOpt, _PrivateProfile, True)
                        Catch ex As Exception
                            ' The first failing object stops the loop; objects before it keep
                            ' their read values and later ones are not read.
                            _ErrPrivateString = ex.Message
                            Exit For
                        End Try
                    Next

                    ' A message left by DoInitializePrivateFile, such as a failed folder creation,
                    ' also keeps this False, because the loop overwrites the message only on an
                    ' exception.
                    _PrivatInitialized = String.IsNullOrEmpty(_ErrPrivateString)
                End If
            Else
                _ErrPrivateString = "No private path defined"
            End If
        End If

        Return _PrivatInitialized
    End Function

    ''' <summary>
    ''' Follows the same flow as InitializePrivate for the global store, except that DoForce decides
    ''' whether missing entries are written with defaults. The file name is used as given, with no
    ''' folder created, and there is no registry option.
    ''' </summary>
    Public Function InitializeGlobal(ByVal DoForce As Boolean) As Boolean

        If _GlobalInitialized = False Then
            _ErrGlobalString = ""
            ' An empty GlobalFileName fails for every store kind, including None.
            If _GlobalFileName <> "" Then
                Select Case _GlobalOptType
                    Case OptTypeGlobal.None
                        ' do nothing
                    Case OptTypeGlobal.OptTypeIni
                        _GlobalProfile = New Ini
                        _GlobalProfile.Name = _GlobalFileName
                    Case OptTypeGlobal.OptTypeXML
                        _GlobalProfile = New AMS.Profile.Xml
                        _GlobalProfile.Name = _GlobalFileName
                    Case OptTypeGlobal.OptTypeConf
                        _GlobalProfile = New AMS.Profile.Config
                        _GlobalProfile.Name = _GlobalFileName
                End Select

                ' As with the private list, an empty global list returns False with no error text.
                If GlobalConfigList.Count > 0 Then
                    For Each GlobalOpt In GlobalConfigList
                        Try
                            ' With DoForce False the store is only read, so an absent entry leaves
                            ' the property's current value in place.
                            ReadOptionsByObjectProperties(GlobalOpt, _GlobalProfile, DoForce)
                        Catch ex As Exception
                            _ErrGlobalString = ex.Message
                            Exit For
                        End Try
                    Next

                    _GlobalInitialized = String.IsNullOrEmpty(_ErrGlobalString)
                End If
            Else
                _ErrGlobalString = "No global path defined"
            End If
        End If
        Return _GlobalInitialized
    End Function

    'Liest die Werte aus dem Profil in die Objekte
    Public Sub ReadUserChanges()

        ' With an empty list, neither the error text nor PrivateInitialized changes. The reads go
        ' through the profile built by InitializePrivate.
        If PrivatConfigList.Count > 0 Then
            _ErrPrivateString = ""
            For Each PrivatOpt In PrivatConfigList
                Try
                    ' Re-reads without creating defaults. An error clears PrivateInitialized,
                    ' which then blocks SaveUserChanges until a later read succeeds.
                    ReadOptionsByObjectProperties(PrivatOpt, _PrivateProfile, False)
                Catch ex As Exception
                    _ErrPrivateString = ex.Message
                    Exit For
                End Try
            Next

            _PrivatInitialized = String.IsNullOrEmpty(_ErrPrivateString)
        End If

    End Sub

    'Schreib geänderte Werte in das Profil.
    Public Sub SaveUserChanges()

        ' Nothing is written unless the last private read succeeded. Exceptions from writing are
        ' not caught here and reach the caller, possibly after earlier objects were already
        ' stored.
        If _PrivatInitialized Then
            If PrivatConfigList.Count > 0 Then
                For Each PrivatOpt In PrivatConfigList
                    SaveOptionsByObjectProperties(PrivatOpt, _PrivateProfile)
                Next
            End If
        End If

    End Sub

    Public Sub SaveGlobalChanges()

        ' Same rule for the global store: writes happen only after a successful InitializeGlobal,
        ' and write errors propagate to the caller.
        If _GlobalInitialized Then
            If GlobalConfigList.Count > 0 Then
                For Each GlobalOpt In GlobalConfigList
                    SaveOptionsByObjectProperties(GlobalOpt, _GlobalProfile)
                Next
            End If
        End If

    End Sub

#End Region

#Region "Intern"

    ''' <summary>
    ''' Ensures the private folder exists and builds the file name from the folder, ProgramName and
    ''' an extension chosen by store kind. On failure it leaves the message in _ErrPrivateString and
    ''' keeps the previous file name.
    ''' </summary>
    Private Sub DoInitializePrivateFile()

        Dim tmp = ""
        _ErrPrivateString = ""
        ' Exceptions from creating the folder are recorded rather than thrown, so
        ' InitializePrivate carries on and reports them through PrivateError.
        If Not Directory.Exists(_PrivatePath) Then
            Try
                Directory.CreateDirectory(_PrivatePath)
                tmp = _PrivatePath
            Catch e As Exception
                _ErrPrivateString = e.Message
            End Try
        End If

        If _ErrPrivateString <> "" Then
            'Errormeldung schon gesetz => nicht weiter machen!
        Else
            ' For a Config store, "C:\Cfg" and "App" give "C:\Cfg\App.Config". Only the three file
            ' kinds reach this method, so the registry and None need no extension case.
            tmp = Path.Combine(_PrivatePath, _ProgName)
            Select Case _PrivateOptType
                Case OptTypePrivate.OptTypeIni
                    tmp &= ".INI"
                Case OptTypePrivate.OptTypeXML
                    tmp &= ".XML"
                Case OptTypePrivate.OptTypeConf
                    tmp &= ".Config"
            End Select

            ' tmp already holds the folder, rooted or relative. For example, "C:\Cfg" and
            ' "App" with INI give "C:\Cfg\App.INI".
            _PrivateFileName = tmp

        End If

    End Sub

    ''' <summary>
    ''' Description: List Properties of an object and read then from profile.
    ''' </summary>
    ''' <param name="Opt">Object to configure</param>
    ''' <param name="ThisProfile">profile to use</param>
    Private Sub ReadOptionsByObjectProperties(ByVal Opt As Object, ByVal ThisProfile As Profile, ByVal CreateValue As Boolean)

        Dim ObjCategorie As String = ""
        ' Only browsable properties take part. Each maps to the section Category, which is "Misc"
        ' without a CategoryAttribute, and to the entry DisplayName, which defaults to the
        ' property name. The value already in the object is the default for a missing or
        ' unreadable entry.
        Dim ListOfProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Opt)

        For Each SetingItem As PropertyDescriptor In ListOfProperties
            If Not SetingItem.IsBrowsable Then
                'this item has to be ignored
                Continue For
            End If
            ObjCategorie = SetingItem.Category
            If CreateValue Then
                ' With CreateValue, an absent entry is first stored with the current value, so the
                ' store ends up listing every setting. An abstract property type raises an error
                ' here, which the callers record as their error message.
                If Not HasProfileValueByType(ThisProfile, ObjCategorie, SetingItem.DisplayName, SetingItem.PropertyType) Then
                    'Value dos not exist => set to default:
                    SetProfileValueByType(ThisProfile, ObjCategorie, SetingItem.DisplayName, SetingItem.GetValue(Opt))
                End If
            End If
            ' The property is reassigned on every pass; when the store had no usable entry, it
            ' receives its own current value back.
            SetingItem.SetValue(Opt, GetProfileValueByType(ThisProfile, ObjCategorie, SetingItem.DisplayName, SetingItem.GetValue(Opt)))
        Next

    End Sub

    ''' <summary>
    ''' Writes every browsable property under the same section and entry names the read uses, so a
    ''' saved object reads back into the same properties. Null values are skipped, which leaves any
    ''' older entry in place.
    ''' </summary>
    Private Sub SaveOptionsByObjectProperties(ByVal Opt As Object, ByVal ThisProfile As Profile)

        Dim ObjCategorie As String = ""
        Dim ListOfProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Opt)

        For Each SetingItem As PropertyDescriptor In ListOfProperties
            If Not SetingItem.IsBrowsable Then
                'this item has to be ignored
                Continue For
            End If
            ObjCategorie = SetingItem.Category
            SetProfileValueByType(ThisProfile, ObjCategorie, SetingItem.DisplayName, SetingItem.GetValue(Opt))
        Next

    End Sub

    ''' <summary>
    ''' Decides whether a stored value exists for a property type, following the layout
    ''' SetProfileValueByType writes. Primitives, enums, DateTime, strings and non-abstract classes
    ''' use the plain entry, and lists of primitives or strings check the numbered entries.
    ''' </summary>
    Private Function HasProfileValueByType(ByVal TheProfile As Profile, ByVal ProfileSect As String, ByVal ProfileEntry As String, ByVal ValType As Type) As Boolean

        Dim HasValue As Boolean = False

        If ValType.IsPrimitive Then
            HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
        ElseIf ValType.IsEnum Then
            HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
        ElseIf ValType.IsValueType Then
            ' e.g. DateTime
            If ValType.Name = "DateTime" Then
                HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
            Else
                ' Value types other than DateTime are never reported present, so reads keep the
                ' current value; writes skip them too.
                HasValue = False
            End If
        ElseIf ValType.IsClass Then
            'String
            Select Case ValType.Name
                Case "String"
                    HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
                Case Else
                    ' A list of primitives or strings has no entry of its own, only Name0, Name1
                    ' and so on, while a list of other elements also gets a "{ListOfType}" marker
                    ' at the plain entry. Checking both 0 and 1 accepts lists numbered from
                    ' either.
                    If ValType.Name.StartsWith("List") Then
                        Dim listTypeArg As Type = ValType.GetGenericArguments()(0)
                        If Not listTypeArg.IsPrimitive And listTypeArg.Name <> "String" Then
                            HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
                        Else
                            HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry & "0") Or TheProfile.HasEntry(ProfileSect, ProfileEntry & "1")
                        End If
                    ElseIf Not ValType.IsAbstract Then
                        HasValue = TheProfile.HasEntry(ProfileSect, ProfileEntry)
                    Else
                        ' Abstract classes raise error 5, which reaches InitializePrivate,
                        ' InitializeGlobal or ReadUserChanges as an exception.
                        Err.Raise(5, , "Value Type not supported: " & ValType.ToString)
                    End If
            End Select
        End If

        Return HasValue

    End Function

    ''' <summary>
    ''' Returns the stored value converted to the type of DefaultValue, or DefaultValue itself when
    ''' the entry is absent. It recurses for list elements and, on XML stores, for each property of
    ''' a nested object, building entry names by appending an index or "." plus the DisplayName.
    ''' </summary>
    Private Function GetProfileValueByType(ByVal TheProfile As Profile, ByVal ProfileSect As String, ByVal ProfileEntry As String, ByVal DefaultValue As Object) As Object

        Dim ReturnValue As Object = Nothing
        Dim ValType As Type

        ' A null default makes the entry be read as text, with "" as its fallback.
        If DefaultValue Is Nothing Then
            ValType = GetType(String)
            DefaultValue = ""
        Else
            ValType = DefaultValue.GetType
        End If

        If HasProfileValueByType(TheProfile, ProfileSect, ProfileEntry, ValType) = False Then
            ' return default value
            ReturnValue = DefaultValue
        Else
            ' A value that cannot be read or converted below keeps the default.
            ReturnValue = DefaultValue
            If ValType.IsPrimitive Then
                Select Case ValType.Name
                    Case "Int32", "Boolean"
                        Try
                            ' Int32 and Boolean rely on the profile's GetValue, with the default
                            ' giving the result type; a read or conversion error is swallowed.
                            ReturnValue = TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue)
                        Catch ex As Exception
                            ' nothing
                        End Try
                    Case "Int64"
                        Try
                            ' The stored value is converted with CLng; a value that does not
                            ' convert leaves the default.
                            ReturnValue = CLng(TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue))
                        Catch ex As Exception
                            ' nothing
                        End Try
                    Case "Int16"
                        Try
                            ReturnValue = CShort(TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue))
                        Catch ex As Exception
                            ' nothing
                        End Try
                    Case "Byte"
                        Try
                            ' A value outside the Byte range fails in CByte; for example, a stored
                            ' 300 keeps the default.
                            ReturnValue = CByte(TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue))
                        Catch ex As Exception
                            ' nothing
                        End Try
                    Case "Double"
                        ' Parsing uses the invariant culture with NumberStyles.Float, matching the
                        ' "G" text SetProfileValueByType writes. So "1.5" reads as 1.5 under any
                        ' system culture, while "1,5" fails the parse and the default stays.
                        Dim elCI As CultureInfo = CultureInfo.InvariantCulture
                        Dim ValueObj As Object = TheProfile.GetValue(ProfileSect, ProfileEntry)
                        If ValueObj Is Nothing Then
                            ReturnValue = DefaultValue
                        Else
                            Dim TmpVal As Double = 0
                            If Double.TryParse(ValueObj.ToString,
                                System.Globalization.NumberStyles.Float, elCI, TmpVal) Then
                                ReturnValue = TmpVal
                            End If

                        End If
                    Case "Single"
                        Dim elCI As CultureInfo = CultureInfo.InvariantCulture
                        ' Parsed with the same invariant rules as Double; the result is returned
                        ' as a Single.
                        Dim ValueObj As Object = TheProfile.GetValue(ProfileSect, ProfileEntry)
                        If ValueObj Is Nothing Then
                            ReturnValue = DefaultValue
                        Else
                            Dim TmpVal As Single = 0
                            If Double.TryParse(ValueObj.ToString,
                                System.Globalization.NumberStyles.Float, elCI, TmpVal) Then
                                ReturnValue = TmpVal
                            End If

                        End If
                    Case Else
                        ' Other primitives, such as Char or UInt32, raise error 5;
                        ' SetProfileValueByType rejects them as well.
                        Err.Raise(5, , "Value Type not supported: " & DefaultValue.GetType.ToString)
                End Select
            ElseIf ValType.IsEnum Then
                'Keine Ahnung warum man so übertreiben muss. Aber ohne geht VB.NET nicht.
                Dim TmpVal As Int32 = 0
                Try
                    ' Enums are stored as their integer value and rebuilt with Enum.ToObject. A
                    ' stored 2 yields the member whose value is 2, and an integer with no named
                    ' member still converts.
                    TmpVal = TheProfile.GetValue(ProfileSect, ProfileEntry, TmpVal)
                    ReturnValue = [Enum].ToObject(DefaultValue.GetType, TmpVal)
                Catch ex As Exception
                    ReturnValue = DefaultValue
                End Try
            ElseIf ValType.IsValueType Then
                If ValType.Name = "DateTime" Then
                    ' Parsed with the invariant culture, the same one used to write the "G" text,
                    ' so the round trip does not depend on the system locale; a failed parse keeps
                    ' the default.
                    Dim localCI As CultureInfo = CultureInfo.InvariantCulture
                    Dim ValueObj As Object = TheProfile.GetValue(ProfileSect, ProfileEntry)
                    If ValueObj Is Nothing Then
                        ReturnValue = DefaultValue
                    Else
                        Dim ValDate As Object = #1/1/1900#
                        If DateTime.TryParse(ValueObj.ToString, localCI, DateTimeStyles.None, ValDate) Then
                            ReturnValue = ValDate
                        End If
                    End If
                End If
            ElseIf ValType.IsClass Then
                'String
                Select Case ValType.Name
                    Case "String"
                        ' Strings use the profile's GetValue with the default as fallback.
                        ReturnValue = TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue)
                    Case Else
                        If ValType.Name.StartsWith("List") Then
                            ' diese Section versuchen zu laden (Im Prinzip kann man auch weiter unten die List verlassen - aber die Ablage ist bei der AMS-Lib wg. Namespaces gemacht worden
                            Dim ListSubNo As Int32 = -1
                            ' Numbering starts at 0 or, failing that, at 1, and reading stops at
                            ' the first missing index. For example, Items0, Items1 and Items2 give
                            ' three elements, while Items0 and Items2 give only one.
                            If TheProfile.HasEntry(ProfileSect, ProfileEntry & "0") Then
                                ListSubNo = 0
                            ElseIf TheProfile.HasEntry(ProfileSect, ProfileEntry & "1") Then
                                ListSubNo = 1
                            End If

                            If ListSubNo >= 0 Then
                                ' The new list is created from the default's type with its
                                ' parameterless constructor. Each element's default is a fresh
                                ' instance of the element type, or "" for strings, so element
                                ' classes need a parameterless constructor.
                                Dim newlist As Object = Activator.CreateInstance(DefaultValue.GetType)
                                Dim listTypeArg As Type = newlist.GetType.GetGenericArguments()(0)

                                Dim obj As Object
                                Dim NewElem As Object
                                Do While TheProfile.HasEntry(ProfileSect, ProfileEntry & ListSubNo.ToString)
                                    If listTypeArg.Name = "String" Then
                                        obj = ""
                                    Else
                                        obj = Activator.CreateInstance(listTypeArg)
                                    End If
                                    ' Each element is read recursively under its numbered entry,
                                    ' so on an XML store a list of objects reads each element's
                                    ' properties from entries such as Items0.Width.
                                    NewElem = GetProfileValueByType(TheProfile, ProfileSect, ProfileEntry & ListSubNo.ToString, obj)
                                    ListSubNo += 1
                                    newlist.Add(NewElem)
                                Loop
                                ReturnValue = newlist
                            Else
                                ' With no numbered entry found, the default list is returned
                                ' unchanged.
                                ReturnValue = DefaultValue
                            End If

                        ElseIf Not ValType.IsAbstract Then
                            ' The store is matched by its full type name, so only AMS.Profile.Xml
                            ' takes the per-property path; every other store, the registry
                            ' included, goes to the branch below.
                            Select Case TheProfile.GetType.ToString
                                Case "AMS.Profile.Xml"
                                    Dim ObjDefault As Object
                                    If DefaultValue Is Nothing Then
                                        ObjDefault = Activator.CreateInstance(ValType)
                                    Else
                                        ObjDefault = DefaultValue
                                    End If
                                    Dim ListProps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(ObjDefault)
                                    For Each SetingItem As PropertyDescriptor In ListProps
                                        If Not SetingItem.IsBrowsable Then
                                            'this item has to be ignored
                                            Continue For
                                        End If
                                        Dim TmpValue As Object
                                        ' Each property is read from the entry plus "." plus its
                                        ' DisplayName; for example, entry "Window" with a property
                                        ' shown as "Width" uses "Window.Width" in the same
                                        ' section. ObjDefault is the same instance as DefaultValue
                                        ' here, so the nested object is updated in place and then
                                        ' returned.
                                        TmpValue = ObjDefault.GetType.GetProperty(SetingItem.Name).GetValue(DefaultValue, Nothing)
                                        ' A null property value is replaced by "" for strings or
                                        ' by a new instance otherwise, so the recursive call gets
                                        ' a non-null default of the right type; such property
                                        ' classes need a parameterless constructor.
                                        If TmpValue Is Nothing Then
                                            If ObjDefault.GetType.GetProperty(SetingItem.Name).PropertyType.Name = "String" Then
                                                TmpValue = ""
                                            Else
                                                TmpValue = Activator.CreateInstance(ObjDefault.GetType.GetProperty(SetingItem.Name).PropertyType)
                                            End If
                                        End If
                                        ObjDefault.GetType.GetProperty(SetingItem.Name).SetValue(ObjDefault, GetProfileValueByType(TheProfile, ProfileSect, ProfileEntry & "." & SetingItem.DisplayName, TmpValue), Nothing)
                                    Next
                                    ReturnValue = ObjDefault
                                Case Else
                                    ' Outside XML profiles, nested objects go through
                                    ' XmlSerializer on their runtime type. INI profiles are
                                    ' excluded from this path and keep the default.
                                    If ValType.IsSerializable And TheProfile.GetType.ToString <> "AMS.Profile.Ini" Then
                                        ' The entry holds the XmlSerializer output written by
                                        ' SetProfileValueByType; an empty value keeps the default.
                                        Dim SerializeValue As Object = TheProfile.GetValue(ProfileSect, ProfileEntry)
                                        Dim SerializeObj As New XmlSerializer(DefaultValue.GetType)
                                        Dim reader As StringReader = Nothing
                                        If SerializeValue = "" Then
                                            ReturnValue = DefaultValue
                                        Else
                                            Try
                                                reader = New StringReader(SerializeValue)
                                                ReturnValue = SerializeObj.Deserialize(reader)
                                            Catch ex As Exception
                                                If reader Is Nothing = False Then reader.Close()
                                                ' A deserialization failure closes the reader and
                                                ' raises error 5 quoting the stored text, which the
                                                ' calling initialize or ReadUserChanges loop records
                                                ' as its error.
                                                Err.Raise(5, , "Value has wrong serialization: " & SerializeValue)
                                            End Try
                                        End If
                                    End If
                            End Select
                        Else
                            Err.Raise(5, , "Value Type not supported: " & DefaultValue.GetType.ToString)
                        End If
                End Select
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Writes a value in the layout that GetProfileValueByType and HasProfileValueByType expect.
    ''' Nothing writes nothing, value types other than DateTime are skipped, and unlisted primitives
    ''' raise error 5.
    ''' </summary>
    Private Sub SetProfileValueByType(ByVal TheProfile As Profile, ByVal ProfileSect As String, ByVal ProfileEntry As String, ByVal Value As Object)

        If Value Is Nothing Then
            'Nothing to do
        Else
            Dim ValType As Type = Value.GetType

            If ValType.IsPrimitive Then
                Select Case ValType.Name
                    Case "Int32", "Int16", "Byte"
                        TheProfile.SetValue(ProfileSect, ProfileEntry, Value)
                    Case "Int64"
                        TheProfile.SetValue(ProfileSect, ProfileEntry, Value)
                    Case "Boolean"
                        TheProfile.SetValue(ProfileSect, ProfileEntry, Value)
                    Case "Double", "Single"
                        Dim locSI As CultureInfo = CultureInfo.InvariantCulture
                        ' Doubles and Singles are written as invariant "G" text, so 1.5 is stored
                        ' as "1.5" even under a culture that uses a decimal comma.
                        Dim str As String = String.Format(locSI, "{0:G}", Value)
                        TheProfile.SetValue(ProfileSect, ProfileEntry, str)
                    Case Else
                        Err.Raise(5, , "Value Type not supported: " & Value.GetType.ToString)
                End Select
            ElseIf ValType.IsEnum Then
                ' Stored as the integer value, matching the Int32 read and Enum.ToObject on the
                ' read side.
                Dim IntValue As Integer = Value
                TheProfile.SetValue(ProfileSect, ProfileEntry, IntValue)
            ElseIf ValType.IsValueType Then
                If ValType.Name = "DateTime" Then
                    Dim locSI As CultureInfo = CultureInfo.InvariantCulture
                    ' DateTime uses the invariant "G" pattern, so the invariant parse on reading
                    ' accepts it; other value types fall through and are not stored.
                    Dim str As String = String.Format(locSI, "{0:G}", Value)
                    TheProfile.SetValue(ProfileSect, ProfileEntry, str)
                End If
            ElseIf ValType.IsClass Then
                'String
                Select Case ValType.Name
                    Case "String"
                        TheProfile.SetValue(ProfileSect, ProfileEntry, Value)
                    Case Else
                        If ValType.Name.StartsWith("List") Then
                            Dim listTypeArg As Type = Value.GetType.GetGenericArguments()(0)
                            ' Lists of objects first store a "{ListOfElementType}" marker at the
                            ' plain entry, which HasProfileValueByType looks for in such lists;
                            ' lists of primitives or strings get only numbered entries.
                            If Not listTypeArg.IsPrimitive And listTypeArg.Name <> "String" Then
                                SetProfileValueByType(TheProfile, ProfileSect, ProfileEntry, "{ListOf" & listTypeArg.Name & "}")
                            End If
                            ' Elements go to Name0, Name1 and so on in list order. A list that
                            ' shrinks from three elements to one writes Name0, and then the loop
                            ' below removes Name1 and Name2.
                            Dim ListNo As Int32 = 0
                            For Each elem As Object In Value
                                SetProfileValueByType(TheProfile, ProfileSect, ProfileEntry & ListNo.ToString, elem)
                                ListNo += 1
                            Next
                            ' Entries left from a longer list would be read back as elements.
                            Do While TheProfile.HasEntry(ProfileSect, ProfileEntry & ListNo.ToString)
                                TheProfile.RemoveEntry(ProfileSect, ProfileEntry & ListNo.ToString)
                                ListNo += 1
                            Loop
                        ElseIf Not ValType.IsAbstract Then
                            ' A "{TypeName}" marker at the plain entry lets HasProfileValueByType
                            ' find the object. On XML stores, each browsable property is then
                            ' written recursively under Name.DisplayName.
                            SetProfileValueByType(TheProfile, ProfileSect, ProfileEntry, "{" & ValType.Name & "}")
                            Select Case TheProfile.GetType.ToString
                                Case "AMS.Profile.Xml"
                                    Dim ObjProps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Value)
                                    For Each SetingItem As PropertyDescriptor In ObjProps
                                        If Not SetingItem.IsBrowsable Then
                                            'this item has to be ignored
                                            Continue For
                                        End If
                                        SetProfileValueByType(TheProfile, ProfileSect, ProfileEntry & "." & SetingItem.DisplayName, Value.GetType.GetProperty(SetingItem.Name).GetValue(Value, Nothing))
                                    Next
                                Case Else
                                    ' Other stores, except INI, overwrite the marker with the
                                    ' object's XmlSerializer output; on INI only the marker
                                    ' remains, so reading keeps the default.
                                    If ValType.IsSerializable And TheProfile.GetType.ToString <> "AMS.Profile.Ini" Then
                                        Dim SerializeObj As New XmlSerializer(Value.GetType)
                                        Dim writer As New StringWriter()
                                        SerializeObj.Serialize(writer, Value)
                                        writer.Close()
                                        TheProfile.SetValue(ProfileSect, ProfileEntry, writer.ToString)
                                    End If
                            End Select
                        Else
                            Err.Raise(5, , "Value Type not supported: " & ValType.ToString)
                        End If
                End Select
            End If
        End If
    End Sub
#End Region

#Region "Types"

    ''' <summary>
    ''' Store kinds for the global settings file; None creates no profile, and there is no registry
    ''' kind.
    ''' </summary>
    Enum OptTypeGlobal
        None
        OptTypeIni
        OptTypeXML
        OptTypeConf
    End Enum

    ''' <summary>
    ''' Store kinds for private settings; OptTypeReg uses the current user's registry, and the file
    ''' kinds use a file named after the program inside PrivatePath.
    ''' </summary>
    Enum OptTypePrivate
        None
        OptTypeIni
        OptTypeReg
        OptTypeXML
        OptTypeConf
    End Enum

#End Region

#Region "private Vars"

    ''' <summary>
    ''' Created by InitializePrivate and InitializeGlobal; all later reads and saves go through
    ''' these instances.
    ''' </summary>
    Private _PrivateProfile As Profile
    Private _GlobalProfile As Profile

#End Region

End Class
End Namespace
