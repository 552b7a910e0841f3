' Loads one text file per application and culture into a sorted list keyed by lowercase
' section.key, and returns its entries with backslash escapes and numbered placeholders expanded.
' Assigning AppName, Language or LangFilePath clears the list, resolves a file name through
' BuildLangFileName and GetLangFilename, and reloads through LoadLangStrings; the resolver tries
' the exact culture first, then any file sharing its two-letter prefix. Only the Language setter
' retries with the default culture. NLTranslate joins section and key and calls GetNLString, which
' expands the text token by token and lets getInsert fill placeholders; GetNLInt parses an entry
' as a number. Failures are reported through RC, LastError and LastErrorCode.
Imports System.IO

Namespace Text
''' <summary>
''' Verwaltung und Bereitstellung der Übersetzungstexte für das NLS-Verfahren (National Language Support)
''' </summary>
''' <remarks>Die separat zur Laufzeit geladenen Texte werden in einer sortierten Liste (sortedList Object) 
''' verwaltet.
''' Der Aufbau der Textdatei umfaßt Abschnitte([KEY]...), denen Ersetzungstexte zugeordnet sind.
''' Der Zugriff auf die Liste erfolgt über die Properties Language und AppName, welche in der Basis-Sprachdatei
''' in Abschnitten [PROGRAM] mit EINTRÄGEN Language= bzw. AppName= festzulegen sind. 
''' Die Abschnittsnamen müssen mit dem Präfix des Zugriffskeys übereinstimmen.
''' Beispiel. Ersetzungsnummer 1 steht im Abschnitt [USER] mit der vollständigen Bezeichnung "USER.Text1",
'''           Ersetzungsnummer 2 steht in Abschnitt [WKL] mit der vollständigen Bezeichnung "WKL.Text2",
''' Enthält die Datei keine Abschnittsnamen, so ist auf den Text mit der Präfix-Bezeichnung ohne Punkt
''' zuzugreifen. Beispiel: Werden keine Sektionsbezeichnungen verwendet, so ist Ersetzungsnummer 1.
''' Bei Verwendung von Sektionsbezeichnungen ist, die Ersetzungsnummer 10 unter der Bezeichnung "WKL.Text10"
''' anzusprechen.
''' Der Text zu einem Ersetzungskey kann beliebig lang sein, bei Umbrüchen sind Steuercodes zu verwenden:
''' "\n": Ausgabe eines Zeilenumbruchs.
''' "\s": Ausgabe eines Leerzeichens (Space).
''' "\t": Ausgabe eines Tabulators.
''' "\(" int. ")": Ausgabe des im Zugriffsaufruf an seiner Postion angegebenen Zeichensegmentes (Integer ist 0-basiert).
''' Der gesamte Text darf aber maximal 4096 Zeichen enthalten.
''' Beispiel:  
''' 1. Der folgende Text erzeugt drei Zeilen:
''' 'Text1=Das ist der 1. Text.\nIn der zweiten Zeile geht\nman in der dritten Zeile weiter....'
''' 2. Beispiele für Text-Ersetzung:
''' [PROF]
''' Modul1=Das ist der erste Bildbereich (\(0)), Bild startet mit \(1).
''' Modul2=Das ist der zweite Bildbereich (\(0)), Bild startet mit \(2).
''' 
''' "Der Bildbereich (1) beginnt mit Bild  4, der Bildbereich (2) beginnt mit Bild 6", wird im Zugriff über ein Array
'''  von Eingabewerten erzeugt: {"1","4","2","6"}
'''  
''' Achtung: 1. Der Text darf, wird er im Sourcecode (.aspx, .ascx) verwendet, keine Ausdrucks-Trennzeichen nach
'''          den MS-Regeln (Expressions) enthalten.
'''          2. Zeilenumbrüche sowohl in der Datei wie auch in der Liste stellen automatisch Kontrollbrüche dar.
''' </remarks>
Public Class NLS
    '*****************************************************************************
    '*****************************************************************************
    Public Sub New()
        ' This constructor leaves _AppName as Nothing, which makes BuildLangFileName return
        ' Nothing, so no setter loads a file until AppName is assigned.
        _MyStrings = New SortedList
        _Language = DEFAULT_LANG
        _LangFileName = ""
        ' Empty strings and Nothing differ here: BuildLangFileName treats a Nothing path as not
        ' configured, while an empty path lets it proceed and simply find no directory.
        _LangFilePath = ""
        _LastError = ""
    End Sub
    '*****************************************************************************
    '*****************************************************************************
    Public Sub New(ByVal App As String, ByVal Language As String, ByVal Path As String)
        _MyStrings = New SortedList
        _LastError = ""
        _AppName = App
        _Language = Language
        ' AppName and Language must already be in their fields, because this assignment runs the
        ' LangFilePath setter, which builds the file name and loads the texts from them.
        LangFilePath = Path
        ' Recomputes the name after the setter has run. With an empty Path the setter skips
        ' loading, but this still stores an empty name (no directory found); with a Nothing Path
        ' it stores Nothing.
        _LangFileName = BuildLangFileName()
    End Sub

    '*****************************************************************************
    '* Properties
    '*****************************************************************************
    ''' <summary>
    ''' Name der Anwendung: Wird als Präfix für die Namensbildung der Basisdateien verwendet
    ''' Ändert der Name (oder die Sprache) wird eine für die Methoden NLTranslate(... oder GetNLString(...  nötige Tabelle
    ''' automattisch neu geladen. 
    ''' </summary>
    ''' <value>App: String</value>
    ''' <returns>Funktion liefert <AppName></returns>
    ''' <remarks></remarks>
    Public Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(ByVal value As String)
            _LastError = ""
            _AppName = value
            ' The old texts are dropped first, so if the new name resolves to no file the instance
            ' is left with an empty list and every lookup returns the ?key? marker.
            _MyStrings.Clear()
            ' BuildLangFileName returns Nothing only when _AppName or _LangFilePath is Nothing. A
            ' file that cannot be found gives an empty name, which still reaches LoadLangStrings
            ' and fails there with -1. Unlike the Language setter, no default-culture retry
            ' follows.
            If BuildLangFileName() IsNot Nothing Then
                    LoadLangStrings()
                End If
        End Set
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' Bezeichnung der Sprache: Wird zur vollständigen Filebezeichnung <AppName>_lan_<Language>.txt verwendet,
    ''' optional zur Ermittlung der kompletten Filebeezichnung.
    ''' Ändert der Name (oder die Sprache) wird eine für die Methoden NLTranslate(... oder GetNLString(...  nötige Tabelle
    ''' automattisch neu geladen. 
    ''' </summary>
    ''' <value>Beispiel: de-DE</value>
    ''' <returns>Funktion liefert Language</returns>
    ''' <remarks>Bei Änderung wird kein separates Event ausgelöst, in dem die affektierte Liste der Ersetzungstext geladen
    ''' und über die Set-Eigenschaft des Klassenobjects bereitgestellt wird. Bei Fehlern erfolgt die Rückgabe der _LastError-
    ''' Eigenschaft.</remarks>
    Public Property Language() As String
        Get
            Return _Language
        End Get
        Set(ByVal value As String)
            _LastError = ""
            _Language = value
            _MyStrings.Clear()
            ' BuildLangFileName may overwrite _Language with the culture of the file actually
            ' found. For example, if de-AT is requested but only a de-CH file exists, Language
            ' reads back de-CH.
            If BuildLangFileName() IsNot Nothing Then
                ' -1 means the path was Nothing or the resolved file does not exist. A file that
                ' loads with zero entries returns 0 and keeps the requested culture.
                If LoadLangStrings() = -1 Then
                    ' Example: setting fr-FR with no fr-?? file present falls back to DEFAULT_LANG
                    ' and reloads. LastError still holds the message from the failed fr-FR search,
                    ' because nothing clears it before the retry.
                    _Language = DEFAULT_LANG
                    If BuildLangFileName() IsNot Nothing Then LoadLangStrings()
                End If
            End If
        End Set
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' Name der Datei in Form <AppName>_lan_<Language>.txt
    ''' </summary>
    ''' <value></value>
    ''' <returns>Funktion liefert Langfilename</returns>
    ''' <remarks>Eine Set-Eigenschaft existiert nicht.</remarks>
    Public ReadOnly Property LangFileName() As String
        Get
            ' Holds only the bare file name, without the directory. It is Nothing or empty when
            ' BuildLangFileName could not resolve a file.
            Return _LangFileName
        End Get
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' Pfad zur Datei mit Abschluss-Backslash.
    ''' Ändert sich der Pfad (LandFilePath = <path>), wird die Liste der Ersetzungstexte ebenso 
    ''' neu geladen. 
    ''' </summary>
    ''' <value>c:\data\</value>
    ''' <returns>Liefert den Path zur Language-Datei, wenn verfügbar, sonst "".</returns>
    ''' <remarks>Wird beim Aufruf des Set-Ropertys ein ungültiger Path übergeben, erfolgt die
    ''' Fehleranzeige über _Lastrror
    ''' </remarks>
    Public Property LangFilePath() As String
        Get
            ' The setter stores a non-empty path with a trailing backslash, so the getter cuts the
            ' last character: setting c:\data stores c:\data\ and reads back c:\data.
            If String.IsNullOrEmpty(_LangFilePath) Then
                Return ""
            Else
                ' --> Abschluss\-Backslash entfernen
                Return _LangFilePath.Substring(0, _LangFilePath.Length - 1)
            End If
        End Get
        Set(ByVal value As String)
            _LastError = ""
            _LangFilePath = value
            _MyStrings.Clear()
            ' An empty path clears the list without loading. Nothing also skips this block and
            ' leaves _LangFilePath as Nothing, which makes later BuildLangFileName calls return
            ' Nothing and so disables loading from the other setters.
            If _LangFilePath <> "" Then
                If Not _LangFilePath.EndsWith("\") Then _LangFilePath &= "\"
                If BuildLangFileName() IsNot Nothing Then
                        LoadLangStrings()
                    End If
                End If
        End Set
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' Fehlermeldungen aus den Methoden kommen hierher: Vor Aufruf ist diese Eigenschaft 
    ''' am besten auf "" zu setzen, bei Fehler ist die Meldung hier dargestellt.
    ''' Der Fehlercode ist in <LastErrorCode> zu finden
    ''' </summary>
    ''' <value></value>
    ''' <returns>liefert den letzten allgemeinen oder von den lokalen Methoden bearbeiteten Fehlertext</returns>
    ''' <remarks>siehe LastErrorCode</remarks>
    Public ReadOnly Property LastError() As String
        Get
            ' Loading appends its messages to this text with a leading line break, while lookups
            ' overwrite it, so after a setter it may hold several lines.
            Return _LastError
        End Get
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' _LastErrorCodeResults of Methods, refers to property <LastError>.
    ''' </summary>
    ''' <value></value>
    ''' <returns>liefert den letzten allgemeinen oder von den lokalen Methoden bearbeiteten Fehlercode</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastErrorCode() As Integer
        Get
            ' Only GetNLString and GetNLInt reset this code. The setters clear LastError but not
            ' this value, so NLERR_NO_FILE_FOUND from a failed file search stays visible until the
            ' next lookup.
            Return _LastErrorCode
        End Get
    End Property
    '*****************************************************************************
    ''' <summary>
    ''' Anzahl der Ersetzungstexte
    ''' </summary>
    ''' <value></value>
    ''' <returns>Gesamtzahl der in die Liste geladenen Ersetzungstexte, 0 wenn die Liste leer ist.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TranslationsCount() As Integer
        Get
            ' Counts the section.key entries currently loaded. It is 0 after a failed load,
            ' because every setter clears the list before loading.
            Return _MyStrings.Count
        End Get
    End Property
    '*****************************************************************************
    '* Methoden
    '*****************************************************************************
    ''' <summary>
    ''' Generierung des vollständigen Filenamens, bei Fehler wird er auf "" zurückgesetzt. 
    ''' Änderung der Langfile-Namensbildung nur hier und in der Funktion _LangFileString (Punkt obligat!)
    ''' </summary>
    ''' <returns>String in Form <_AppName>_lan_<Culture>.txt</returns>
    ''' <remarks>Folgende Prüfungen werden durchgeführt:
    ''' a. AppName="" oder
    ''' b. Language="" -> Default Name statt der leeren Sprache
    ''' Bei Fehler erfolgt Anzeige in <LastError>
    ''' </remarks>
    Public Function BuildLangFileName() As String
        Dim ResultCulture As String = ""
        ' Nothing, not an empty string, is the result the setters test before deciding whether to
        ' call LoadLangStrings.
        If _AppName Is Nothing Or _LangFilePath Is Nothing Then
            _LangFileName = Nothing
        Else
            If _Language Is Nothing Then _Language = DEFAULT_LANG
            _LangFileName = GetLangFilename(_AppName, _Language, _LangFilePath, ResultCulture)
            ' ResultCulture stays empty when no file was found, so _Language keeps the requested
            ' value. Otherwise it is replaced by the culture read from the found file name.
            If ResultCulture <> "" Then _Language = ResultCulture
        End If
        ' The name is also cached in _LangFileName, which LoadLangStrings combines with
        ' _LangFilePath to open the file.
        Return _LangFileName
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Create Languagefilename
    ''' </summary>
    ''' <param name="appName">Application name</param>
    ''' <param name="language">Language, e.g. de-DE</param>
    ''' <returns>Generate Languagefilename</returns>
    ''' <remarks></remarks>
    Public Function BuildLangFileName(appName As String, language As String) As String
        ' Builds the name without touching any field or the disk, so the file need not exist.
        ' Example: Demo with an empty language gives Demo_lan_de-DE.txt; an empty or Nothing
        ' appName gives Nothing.
        Dim Result As String = Nothing
        If Not String.IsNullOrEmpty(appName) Then

            If String.IsNullOrEmpty(language) Then
                language = DEFAULT_LANG
            End If

            Result = LangFileString(appName, language)

        End If
        Return Result
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Standard-Übersetzung einer Zeichenkette ohne Substitution.
    ''' Bei Fehlern wird ein Fragement-Text in Form <?<Key>?> zurückgeliefert.
    ''' </summary>
    ''' <param name="KeySection">Text eines Ersetzungskeys</param>
    ''' <param name="Key"></param>
    ''' <returns>Wird kein Text unter der Bezeichnung <KeySection>.<Key> in der geladenen Liste
    ''' gefunden, so erfolgt der Rücklauf mit <?<KeySection>.<Key>?></returns>
    ''' <remarks>Verwenden Sie diese Methode, falls sie bis zu 6 Insert-Texte übergeben wollen.
    ''' Die Ausgabe kann statisch erfolgen, indem der Rückgabewert direkt in einen Textblock plaziert wird:
    ''' <%mycalss.NLTranslait("MAIN", "TEXT1"%>
    ''' </remarks>
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String) As String
        ' The return code from GetNLString is discarded, so callers see failures only as the
        ' ?Section.Key? text or through LastError and LastErrorCode. With no ParamArray argument
        ' GetNLString receives an empty array, so any \(n) placeholder in the text becomes the
        ' ?(n)<-Data? marker.
        Dim MyRC As Integer
        ' Section and key are joined with a dot to match the form LoadLangStrings stores. An empty
        ' section reaches entries that appear before any [section] line, because those are stored
        ' as .key.
        Return GetNLString(KeySection & "." & Key, MyRC)
    End Function
    ''' <summary>
    ''' Each overload puts its RText arguments into the array in order, so RText1 fills \(0), RText2
    ''' fills \(1), and so on.
    ''' </summary>
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, ByVal RText1 As String) As String
        Dim MyRC As Integer
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1})
    End Function
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
                                ByVal RText1 As String, ByVal RText2 As String) As String
        Dim MyRC As Integer
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1, RText2})
    End Function
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
            ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String) As String
        Dim MyRC As Integer
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1, RText2, RText3})
    End Function
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
       ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, ByVal RText4 As String) As String
        Dim MyRC As Integer
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1, RText2, RText3, RText4})
    End Function
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
      ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, ByVal RText4 As String, ByVal RText5 As String) As String
        Dim MyRC As Integer
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1, RText2, RText3, RText4, RText5})
    End Function
    Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
     ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, ByVal RText4 As String, ByVal RText5 As String, ByVal RText6 As String) As String
        Dim MyRC As Integer
        ' Six is the most values the NLTranslate overloads accept; more values need a direct
        ' GetNLString call with its ParamArray.
        Return GetNLString(KeySection & "." & Key, MyRC, New String() {RText1, RText2, RText3, RText4, RText5, RText6})
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Lokalisierte Ausgabe/Bereitstellung einer Zeichenkette
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="RC">enthält an der Aufrufstelle den Returncode aus GetNLString</param>
    ''' <param name="SubData">Liste der Parameter für Substitutionen in den zurückgegebenen Text(s),
    ''' falls keine Substitutionen vorgesehen sind, kann als Parameter an dieser Stelle 
    ''' "Nothing" übergeben werden. 
    ''' Achtung: Gegebenfalls muß die Einbindung von Text bereits bei der Bereitstellung als [Key]
    ''' erfolgen, es sei denn ein direktes Einfügen aus dem Sourcecode wird als zulässige Variante
    ''' betrachtet.
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNLString(ByVal Key As String, ByRef RC As Integer, ParamArray SubData() As String) As String
        Dim icC As Integer                  'Zähler
        Dim sLoc As String                  'Returwert
        Dim sKey As String                  'Search key 
        Dim sTemp As String                 'Aufbau- und Formatierungstemp
        Dim lSubData As Integer             'Anzahl der einzubetten Parameter SubData Argumente
        'Statuscode rücksetzen
        _LastError = ""
        _LastErrorCode = NLERR_NO_ERROR
        sLoc = ""
        ' The error state starts at success, so a found text without placeholders returns with RC
        ' 0.
        RC = _LastErrorCode
        'Anzahl der einzubettenden Parameter ermitteln, sonst Null-Fehler. 
        If SubData Is Nothing Then
            lSubData = 0
        Else
            lSubData = SubData.Length
        End If
        ' Keys are lowercased because LoadLangStrings stores every section and key in lower case;
        ' together this makes lookups case-insensitive.
        sKey = Key.ToLower
        'Langfile-Liste absuchen, ist die .IndexOfKey-Liste case sensitiv? Ja!
        If _MyStrings.ContainsKey(sKey) Then
            'Key ist vorhanden und wird nun seinen Namensvetter austauschen
            sTemp = CStr(_MyStrings.GetByIndex(_MyStrings.IndexOfKey(sKey)))
        Else
            'Key konnte nicht gefunden werden, den Key als String rückliefern
            _LastErrorCode = NLERR_NO_STRING
            RC = _LastErrorCode
            _LastError = String.Format("Text with key '{0}' not found", sKey)
            ' The returned marker keeps the caller's casing, so NLTranslate(MAIN, Text1) yields
            ' ?MAIN.Text1?, while LastError shows the lowercased key.
            sLoc = "?" & Key & "?"
            Return sLoc
        End If
        'Half fighting...:
        Dim Token() As String = sTemp.Split(New Char() {"\"c})
        For icC = 0 To Token.Length - 1
            ' An empty token between two others comes from a doubled backslash and emits one
            ' literal backslash. An empty first or last token, from text that starts or ends with
            ' a backslash, emits nothing.
            If Token(icC) = "" And (icC > 0 And icC < Token.Length - 1) Then
                'es handelt sich um ein Ersetzung des Backslash (Crystal Report)
                '<str_key_code_From_frm>\\PunktPunktText --> <str_key_code_From_FrmPunkt><str_Text>
                sLoc = sLoc & "\"
            Else
                ' Once the output ends in a backslash, the next token is copied without escape
                ' handling. Example: a\\nb splits into a, an empty token, and nb, and yields a\nb
                ' with a literal backslash and n instead of a line break. A substituted value
                ' ending in a backslash has the same effect.
                If icC > 0 And Not sLoc.EndsWith("\") Then
                    '***Esc-Sequenzen erkennen
                    If Token(icC).StartsWith("n") Then
                        ' CRLF is Environment.NewLine, so the break follows the host platform.
                        sLoc = sLoc & CRLF & Token(icC).Substring(1)
                    Else
                        If Token(icC).StartsWith("s") Then
                            sLoc = sLoc & " " & Token(icC).Substring(1)
                        Else
                            If Token(icC).StartsWith("t") Then
                                sLoc = sLoc & Convert.ToChar(9) & Token(icC).Substring(1)
                            ElseIf Token(icC).StartsWith("l") Then         ' Linefeed special
                                sLoc = sLoc & vbLf & Token(icC).Substring(1)
                            ElseIf Token(icC).StartsWith("r") Then         ' Carriage return special
                                sLoc = sLoc & vbCr & Token(icC).Substring(1)
                            Else
                                '***Einbetten der Übergabeparameter, wenn vorhanden
                                If Token(icC).StartsWith("(") Then
                                    ' Everything after the opening parenthesis, including the
                                    ' closing one and any following text, goes to getInsert, which
                                    ' returns the inserted value plus that trailing text. RC and
                                    ' LastErrorCode reflect only the last placeholder handled,
                                    ' because getInsert resets RC to success on each call.
                                    sLoc = sLoc & getInsert(Token(icC).Substring(1), SubData, RC)
                                    _LastErrorCode = RC
                                Else
                                    '***Sollte es eine Sternchen-Kommentarzeile sein, ab den nächsten Token alle Daten ignorieren 
                                    '   und den Text bis hierhin zurückgeben:
                                    If Token(icC).StartsWith("*") Then
                                        ' A backslash followed by a star ends the text, so A\*note
                                        ' returns A. A backslash before any character not handled
                                        ' above is simply dropped, so a\xb returns axb.
                                        Exit For
                                    Else
                                        '***Leider hat sowohl der Satz '.\n\nEin Text\n' als auch der Satz '.\n\nEin 2. Text\n\n\n'
                                        '   letzendlich nur einen Token, der mit "" beginnt, als alleinige Unterscheidung bleibt der 
                                        '   Backslash, somit kann Sonderzeichennach dieser Ersetzung hier nicht mehr behandelt werden.
                                        '   --> Das allererste Zeilenendezeichen wird also in jedem Satz bei fehlendem Inhalt (der also nicht existiert)
                                        '       NICHT ausgewertet.
                                        sLoc = sLoc & Token(icC)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Reached for token 0 and for any token that follows an emitted literal
                    ' backslash; the token is copied as is.
                    sLoc = sLoc & Token(icC)
                End If
            End If
        Next
        Return sLoc
    End Function
    ''' <summary>
    ''' Looks up the entry the same way as GetNLString, but parses the raw stored text as an
    ''' integer, without escape or placeholder handling. A missing key and an unparsable value both
    ''' return 0 and differ only in RC: NLERR_NO_STRING or NLERR_NO_VALID_NUMBER. Example: Max=12
    ''' gives 12, and Max=12a gives 0 with RC 3.
    ''' </summary>
    Public Function GetNLInt(ByVal Key As String, ByRef RC As Integer) As Integer
        Dim sKey As String                  'Search key 
        Dim lLoc As Integer                 'Returwert
        Dim sTemp As String                 'Aufbau- und Formatierungstemp
        'Statuscode rücksetzen
        _LastError = ""
        _LastErrorCode = NLERR_NO_ERROR
        lLoc = 0
        RC = _LastErrorCode
        sKey = Key.ToLower
        'Langfile-Liste absuchen, ist die .IndexOfKey-Liste case sensitiv? Ja!
        If _MyStrings.ContainsKey(sKey) Then
            'Key ist vorhanden und wird nun seinen Namensvetter austauschen
            sTemp = _MyStrings.GetByIndex(_MyStrings.IndexOfKey(sKey)).ToString
        Else
            'Key konnte nicht gefunden werden, den Key als String rückliefern
            _LastErrorCode = NLERR_NO_STRING
            RC = _LastErrorCode
            _LastError = String.Format("Text with key '{0}' not found", sKey)
            lLoc = 0
            Return lLoc
        End If
        Try
            ' Integer.Parse in its default style accepts surrounding spaces and a leading sign,
            ' but not a decimal point or thousands separator, so 1.5 fails with code 3.
            lLoc = Integer.Parse(sTemp)
        Catch ex As Exception
            'Error: Formatierungsfehler
            _LastErrorCode = NLERR_NO_VALID_NUMBER
            _LastError = String.Format("Found string is not a valid number: {0}", sTemp)
            RC = _LastErrorCode
        End Try
        Return lLoc
    End Function

    '*****************************************************************************
    '* Gekapselte Funktionen
    '*****************************************************************************
    ''' <summary>
    ''' Name des Files
    ''' </summary>
    ''' <param name="App"></param>
    ''' <param name="Culture"></param>
    ''' <returns>Liefert den Basis-Filenamen in Standard-Form</returns>
    ''' <remarks>Standard-Namesbildung <AppName>_lan_<Language>.txt. Muss mit der Funktion
    ''' LangSearchFileString abgeglichen werden!</remarks>
    Private Function LangFileString(ByVal App As String, ByVal Culture As String) As String
        ' Example: Demo and de-DE give Demo_lan_de-DE.txt, the exact name GetLangFilename tries
        ' before any wildcard search.
        Return App & "_lan_" & Culture & ".txt"
    End Function
    ''' <summary>
    ''' Builds a Directory.GetFiles pattern that keeps the first two letters of the culture and
    ''' replaces the region with wildcards: Demo and de-DE give Demo_lan_de-??.txt. A culture
    ''' shorter than two characters makes Substring throw.
    ''' </summary>
    Private Function LangSearchFileString(ByVal App As String, ByVal Culture As String) As String
        Return App & "_lan_" & Culture.Substring(0, 2) + "-" & "??" & ".txt"
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Sucht das File, in dem die Sprache gleich oder als Kopf-Version, z.B. de-xx gefunden wird
    ''' und liefert die exakte Wikldcard-Zeichenfolge
    ''' </summary>
    ''' <param name="Appl"></param>
    ''' <param name="Culture"></param>
    ''' <param name="Path"></param>
    ''' <param name="ResultCulture">Frewuert übergeben: Culture (gleich oder xx von xx-xx)</param>
    ''' <returns>enthält den gamzen Filename, unter in dem die aufgesuchte Sprache gefunden wird,
    ''' als String oder "" bei Fehler.</returns>
    ''' <remarks>Hier wird die Fehlerbehandlung in globalen Variablen behandelt, irgendwie? <LastError> und Errorcode</remarks>
    Private Function GetLangFilename(ByVal Appl As String, ByVal Culture As String, _
                                     ByVal Path As String, ByRef ResultCulture As String) As String
        Dim LangFile As String          'File with exact Language
        Dim Res As String               'Suchergebnis
        Dim h As FileInfo
        ResultCulture = ""
        LangFile = ""
        ' A directory that does not exist, including an empty path, yields an empty name with no
        ' error text. LoadLangStrings adds no message for an empty name either, so LastError stays
        ' empty in that case.
        If Directory.Exists(Path) Then
            'Sprache direkt suchen:
            Res = LangFileString(Appl, Culture)
            ' A path that comes through the LangFilePath setter already ends with a backslash, so
            ' plain concatenation forms the full file name.
            If File.Exists(Path & Res) Then
                ResultCulture = Culture
                LangFile = Res      '--> return with exact File
            Else
                'Such nach gleicher Sprachkategorie, z.B. de-xx:
                Try
                    ' When several files match, each iteration overwrites the result, so the last
                    ' file Directory.GetFiles returns wins. Exceptions here, such as a culture too
                    ' short for LangSearchFileString, leave an empty name and their message in
                    ' LastError.
                    For Each fs As String In Directory.GetFiles(Path, LangSearchFileString(Appl, Culture), SearchOption.TopDirectoryOnly)
                        h = New FileInfo(fs)
                        LangFile = h.Name
                        ' The culture is read back as the five characters before the last .txt in
                        ' the full path, so C:\data\Demo_lan_de-AT.txt gives de-AT, which
                        ' BuildLangFileName then adopts as the language.
                        ResultCulture = fs.Substring(fs.LastIndexOf(".txt") - 5, 5)
                    Next
                    If LangFile = "" Then
                        _LastError = "No file found, looking for:" & CRLF &
                                     Res & " or " & 
                                     LangSearchFileString(Appl, Culture) & CRLF &
                                     "in" & CRLF & Path
                        _LastErrorCode = NLERR_NO_FILE_FOUND
                    End If
                Catch ex As Exception
                    _LastError = ex.Message
                    _LastErrorCode = NLERR_NO_FILE_FOUND
                End Try
            End If
        End If
        ' Returns the bare file name, not the path; an empty result means nothing was found.
        Return LangFile
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Formatiert Übergabeparameter in die Anwendertexte ein
    ''' </summary>
    ''' <param name="sData">Zu formatierenden Text (without "(")</param>
    ''' <param name="Subs">Liste der Parameter für Substitutionen in den zurückgegebenen Text(s)</param>
    ''' <param name="RC"> Enthält an der Aufrufstelle den Returncode aus GetNLString</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getInsert(ByVal sData As String, ByVal Subs() As String, ByRef RC As Integer) As String
        ' Receives the text after \( and returns the substituted value followed by whatever came
        ' after the closing parenthesis. Every malformed placeholder comes back in a marked form,
        ' with RC set to NLERR_NO_INSERT_VALUE and a message in LastError.
        Dim iC As Integer                   'ItemPositiom
        Dim sVar As String                  'Aufbautemp
        'Statuscode rücksetzen
        RC = NLERR_NO_ERROR

        Try
            ' An empty sData comes from \( at the very end of the text or right before another
            ' backslash, and yields a lone parenthesis.
            If sData = "" Then
                sVar = "("
                RC = NLERR_NO_INSERT_VALUE
                _LastError = "No ')' found"
            Else
                ' Splitting on the closing parenthesis isolates the index in s(0); the trailing
                ' text is later taken by Substring. Example: for Area (\(0)), starts \(1). with
                ' values 1 and 4, the first call gets 0)), starts and returns 1), starts , and the
                ' whole text becomes Area (1), starts 4.
                Dim s() As String = sData.Split(New Char() {")"c})
                ' Two malformed cases end here: an empty index such as \()x gives (?)x?, and a
                ' missing closing parenthesis such as \(3 x gives (?3 x?.
                If s(0) = "" Or s(0).Length = sData.Length Then
                    sVar = "(?" & sData & "?"
                    RC = NLERR_NO_INSERT_VALUE
                    _LastError = "No ')' found"
                Else
                    Try
                        'item pos ermitteln
                        iC = Integer.Parse(s(0))
                    Catch ex As Exception
                        'kein numerischer Wert an der Item-Pos
                        iC = -1
                    End Try
                    ' Non-numeric or negative indexes end here; for example, \(a)b gives (?a?)b.
                    If iC < 0 Then
                        sVar = "(?" & s(0) & "?" & sData.Substring(s(0).Length)
                        RC = NLERR_NO_INSERT_VALUE
                        _LastError = "Must be a number (0..), found: " & s(0)
                    Else
                        ' Subs is indexed from 0. An index past the end, such as \(5)x with two
                        ' values, gives ?(5)<-Data?x.
                        If iC <= Subs.Length - 1 Then
                            sVar = Subs(iC)
                            ' Skips the closing parenthesis itself and appends the text after it.
                            If s(0).Length < sData.Length Then sVar &= sData.Substring(s(0).Length + 1) 'include ")"
                        Else
                            sVar = "?(" & s(0) & ")<-Data?" & sData.Substring(s(0).Length + 1)
                            RC = NLERR_NO_INSERT_VALUE
                            _LastError = "No data for substitution " & iC.ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A Nothing Subs, as when GetNLString is called with Nothing for SubData, throws on
            ' Subs.Length and ends here. The raw text after \( is returned, for example 0)x, and
            ' the exception message goes into LastError.
            sVar = sData
            _LastError = "Error in method getInsert(): " & ex.Message
            RC = NLERR_NO_INSERT_VALUE
        End Try
        Return sVar
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Einlesen und Speicherung des aktuellen Language files in die sortedlist
    ''' </summary>
    ''' <returns>Anzahk der gepositiven Einträge im Language File oder -1 bei Fehler</returns>
    ''' <remarks>Rückgabe bei Fehler: NACH RÜCKGABE wird in der übergeordneten Funktion die
    ''' Sprache zurück auf DefaultLanguage gesetzt. Ohne File wird _LastError entsprechend 
    ''' eingespeichert, bei zu öffnendem und persistenten File kann es bei Double key 
    ''' (jedes Language file sollte aber zu nächst mit der Flaggesetzung DeleteQToken
    ''' überprüft werden eine Ausnahme-Meldung geben...(lauffähig!). Dabei wird der Token
    ''' verworfen und mit dem ersten wieter weiter gemacht.
    ''' </remarks>
    Private Function LoadLangStrings() As Integer
        ' Rebuilds _MyStrings from _LangFilePath plus _LangFileName, so BuildLangFileName must
        ' have set the name first. Returns the entry count, which may be 0, or -1 when the path is
        ' Nothing or the file does not exist; only -1 triggers the default-culture retry in the
        ' Language setter.
        Dim iCount As Integer
        If _LangFilePath IsNot Nothing Then
            'File nur mit vollem Pfad laden bzw überprüfen
            If File.Exists(_LangFilePath & _LangFileName) Then
                'File gefunden -->laden 
                Using sr As StreamReader = New StreamReader(_LangFilePath & _LangFileName)
                    Dim sLine As String
                    Dim cToken() As String
                    Dim cLineValues() As String
                    Dim cKey As String
                    Dim iLineNumber As Integer      'Hinweis auf die Zeilennummer des doppelten Strings
                    sLine = ""
                    'Kommentare werden nicht verarbeitet:
                    cToken = {"'", ";"}
                    iLineNumber = 0
                    ' Entries before the first [section] line get an empty section and are stored
                    ' as .key.
                    cKey = ""
                    ' Clearing again here makes the list hold only this file's entries.
                    _MyStrings.Clear()  'persistent load
                    sLine = sr.ReadLine()
                    Do Until sLine Is Nothing
                        iLineNumber += 1
                        If Not IsCommentLine(sLine, cToken) Then
                            'nur das erste = trennt Key und Text, z.B. x=1==xx ergibt Key x mit Text 1==xx
                            cLineValues = sLine.Split(New Char() {"="c}, 2)
                            ' A section header is a line without an equals sign that starts with [
                            ' in its first column. An indented header, and any other line without
                            ' =, including blank lines, is ignored.
                            If cLineValues.Length = 1 And cLineValues(0).StartsWith("[") Then
                                'Token haben folgende Form: [TOKEN], bzw. einen reservierten Marker für die Wert-Zuweisung 
                                'aufgebrochen in [TOKEN]==TextKey oder nur [TOKEN]
                                'der Reservierte Std-Token lautet []
                                'siehe Kopfkommentar!
                                Dim x As Integer = cLineValues(0).IndexOf("]")
                                ' Without a ] the rest of the line after [ is the name, so [PROF
                                ' and [PROF] both give prof. [] gives an empty section, the same
                                ' as entries before any header.
                                If x <= 0 Then
                                    cKey = cLineValues(0).Substring(1, cLineValues(0).Length - 1).ToLower
                                Else
                                    cKey = cLineValues(0).Substring(1, x - 1).ToLower
                                End If
                            Else
                                ' Neither key nor value is trimmed: Text1 =abc is stored under
                                ' section.text1 with a trailing space, so a lookup of Text1 does
                                ' not find it.
                                If cLineValues.Length > 1 Then
                                    Try
                                        '__strings for translation are added to the list
                                        _MyStrings.Add(cKey & "." & cLineValues(0).ToLower, cLineValues(1))
                                    Catch ex As Exception
                                        'possible double key
                                        _LastError &= CRLF & "Line " & iLineNumber & " in " & LangFileName & CRLF & ex.Message
                                    End Try
                                End If
                            End If
                        End If
                        'ReadLine
                        sLine = sr.ReadLine()
                    Loop
                End Using
                'Anzahl der Datensätze/Elemente zurückgeben, Tranlsations can be 0 (Fehlerfall!)
                Return _MyStrings.Count
            Else
                'File nicht gefunden
                If LangFileName <> "" Then _LastError &= CRLF & "no file for culture: " & _Language & " in" & CRLF & _LangFilePath & CRLF & CRLF &
                    "looking for file: " & _LangFileName
                Return -1
            End If
        Else
            'kein Verzeichnis zum Laden angegeben bzw. gefunden
            _LastError &= CRLF & "no path to language file "
            Return -1
        End If
    End Function
    '*****************************************************************************
    ''' <summary>
    ''' Analysiert die Kommentar-Zeilen
    ''' </summary>
    ''' <param name="line">zu prüfende Zeile</param>
    ''' <param name="commentTokens">Liste der Kommentarzeichen</param>
    ''' <returns>True, wenn ein definiertes Kommentarzeichen gefunden wird</returns>
    ''' <remarks></remarks>
    Private Function IsCommentLine(line As String, commentTokens() As String) As Boolean
        Dim blnRC As Boolean = False        'Szenariovariable
        'Abarbeitung der Komonent-Zeichen:
        For Each comToken As String In commentTokens
            ' TrimStart lets indented lines such as "   ; note" count as comments as well.
            If line.TrimStart.StartsWith(comToken) Then
                blnRC = True
                Exit For
            End If
        Next
        Return blnRC
    End Function
    '*****************************************************************************
    '* Werte und Fehlercodes
    '*****************************************************************************
    Private CRLF As String = System.Environment.NewLine       '--> vbCrlf
    ''' <summary>
    ''' Also serves as the load switch: while it is Nothing, BuildLangFileName returns Nothing and
    ''' no setter loads a file.
    ''' </summary>
    Private _AppName As String
    ''' <summary>
    ''' BuildLangFileName can overwrite this with the culture of the file actually found.
    ''' </summary>
    Private _Language As String
    Private _LangFileName As String
    ''' <summary>
    ''' Holds a trailing backslash whenever it was set through the property, because file names are
    ''' appended by plain concatenation.
    ''' </summary>
    Private _LangFilePath As String
    Private _LastError As String
    Private _LastErrorCode As Integer
    ''' <summary>
    ''' Keys are lowercased section.key strings; values are the raw file text, expanded only when
    ''' read through GetNLString.
    ''' </summary>
    Private _MyStrings As SortedList
    ''' <summary>
    ''' Used when no culture is given and as the Language setter's fallback after a failed load.
    ''' </summary>
    Private Const DEFAULT_LANG As String = "de-DE"
    ''' <summary>
    ''' These codes are returned through RC and LastErrorCode. Code 2 covers every placeholder
    ''' problem, and code 4 is set only by the wildcard search in GetLangFilename.
    ''' </summary>
    Public Const NLERR_NO_ERROR As Integer = 0
    Public Const NLERR_NO_STRING As Integer = 1
    Public Const NLERR_NO_INSERT_VALUE As Integer = 2
    Public Const NLERR_NO_VALID_NUMBER As Integer = 3
    Public Const NLERR_NO_FILE_FOUND As Integer = 4
End Class
End Namespace
