' Writes timestamped, indented log lines to a text file while tracking a current module name,
' message level and indent depth that nested routines change. IndentLog saves module, level and
' entry level on three parallel stacks, and UnindentLog restores them, so the two calls must be
' paired. StartLog resets that state and overwrites the file with a header. Each WriteLog then
' opens the file in append mode, writes one line if the level is within LoggingLevelMax, and
' closes it again. With LogDebugOnly, no method writes anything.
Imports System.Collections
Imports System.IO

Namespace IO
'*------------------------------------------------------------------------
'*
' * <Logging> ist eine Hilfsklasse zum Handling von Logging-Dateien.
'*
'*------------------------------------------------------------------------
Public Class Logging
    '*
    ' * LogMethod ist ein (zukünftiger) Enum, um zu differenzieren, ob
    ' * etwas <LogDebugOnly> geht oder
    ' * ob in eine Datei <LogToTextFile> geloggt werden soll.
    '*
    Public Enum LogMethod As Short
        LogDebugOnly = 0
        LogToTextfile = 1
    End Enum

    ''' <summary>
    ''' Every writing method checks this for LogToTextfile and does nothing otherwise.
    ''' </summary>
    Private mLogMethod As LogMethod
    ''' <summary>
    ''' Highest level that WriteLog still writes; at 0, StartLog writes its Logging OFF header
    ''' instead of resetting the nesting state.
    ''' </summary>
    Private mLogLevelMax As Integer = 0
    ''' <summary>
    ''' Used by the WriteLog overloads that take no level; IndentLog replaces it and UnindentLog
    ''' restores it.
    ''' </summary>
    Private mLogLevel As Integer = 0
    ''' <summary>
    ''' UnindentLog logs its Leave line at this level, even if LoggingLevel was changed inside the
    ''' routine.
    ''' </summary>
    Private mLogEnterLevel As Integer   'LogLevel zum Zeitpunkt "Enter Module"
    ''' <summary>
    ''' Capped at 20 by IndentLog and always equal to the depth of the three stacks, which lets
    ''' UnindentLog pop only when something was pushed.
    ''' </summary>
    Private mLogIndent As Short = 0
    ''' <summary>
    ''' Repeated once per indent level in front of each message.
    ''' </summary>
    Private mLogIndentString As String = "  "
    ''' <summary>
    ''' Setting LoggingMethod clears this again, so the method has to be assigned before the
    ''' filename.
    ''' </summary>
    Private mLogFileName As String = ""
    Private mLogModule As String = ""

    Private mLogShowIndents As Boolean = False
    '
    'Stack für LogModule
    '
    Private mLogModuleStack As Stack = New Stack
    '
    'Stack für LogLevel
    '
    Private mLogLevelStack As Stack = New Stack
    '
    'Stack für EnterLevel
    '
    Private mLogEnterLevelStack As Stack = New Stack

    '>>>--------------------------------------------------------------
    '>>> Public Constructors
    '>>>--------------------------------------------------------------
    Public Sub New()
        ' Used when no method is given.
        mLogMethod = LogMethod.LogToTextfile
    End Sub

    Public Sub New(ByVal LMethod As LogMethod)
        ' Values above 1 are outside the enum and fall back to LogToTextfile.
        If (CShort(LMethod) > 1) Then
            mLogMethod = LogMethod.LogToTextfile
        Else
            mLogMethod = LMethod
        End If
    End Sub

    '*------------------------------------------------------------------------
    '*
    ' * Zugriffsmethoden und Properties
    '*
    '*------------------------------------------------------------------------
    '>>>--------------------------------------------------------------
    '>>> LoggingMethod as LogMethod
    '>>>   Logging in Textfile oder Debug Window
    '>>>--------------------------------------------------------------
    Public Property LoggingMethod() As LogMethod
        Get
            Return mLogMethod
        End Get
        Set(ByVal Value As LogMethod)
            Select Case Value
                Case LogMethod.LogToTextfile, LogMethod.LogDebugOnly
                    ' Any assignment discards the filename, even reassigning the current method.
                    mLogFileName = ""
                    mLogMethod = Value
                Case Else
                    ' Undefined values fall back to LogToTextfile, as in the constructor.
                    mLogMethod = LogMethod.LogToTextfile
                    mLogFileName = ""
            End Select
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingFilename as String
    '>>>   nur relevant, wenn als LogMethod ein Textfile verNutzt wird.
    '>>>--------------------------------------------------------------
    Public Property LoggingFilename() As String
        Get
            Return mLogFileName
        End Get
        Set(ByVal Value As String)
            mLogFileName = Value
            ' Clearing the filename also resets the current level to 0.
            If (LoggingFilename = "") Then
                mLogLevel = 0
            End If
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingIndent as Short
    '>>>   Anzahl Logging-Indentations (readonly !)
    '>>>--------------------------------------------------------------
    Public ReadOnly Property LoggingIndent() As Short
        Get
            Return mLogIndent
        End Get
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingIndentString as String
    '>>>   String, der als Indent benutzt wird, Default = "  "
    '>>>--------------------------------------------------------------
    Public Property LoggingIndentString() As String
        Get
            Return mLogIndentString
        End Get
        Set(ByVal Value As String)
            mLogIndentString = Value
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingLevelMax as Integer
    '>>>   maximum
    '>>>--------------------------------------------------------------
    Public Property LoggingLevelMax() As Integer
        Get
            Return mLogLevelMax
        End Get
        Set(ByVal Value As Integer)
            ' Negative maximums become 0, where WriteLog still passes level 0 messages.
            mLogLevelMax = If(Value < 0, 0, Value)
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingLevel as Integer
    '>>>   aktueller Logging-Level
    '>>>--------------------------------------------------------------
    Public Property LoggingLevel() As Integer
        Get
            Return mLogLevel
        End Get
        Set(ByVal Value As Integer)
            mLogLevel = If(Value < 0, 0, Value)
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> LoggingModule as String
    '>>>   Name des aktuellen Moduls
    '>>>--------------------------------------------------------------
    Public Property LoggingModule() As String
        Get
            Return mLogModule
        End Get
        Set(ByVal Value As String)
            mLogModule = Value
        End Set
    End Property

    '>>>--------------------------------------------------------------
    '>>> ShowIndents as Boolean
    '>>>   Einrueckungen in Log anzeigen (default = False)
    '>>>--------------------------------------------------------------
    Public Property ShowIndents() As Boolean
        Get
            Return mLogShowIndents
        End Get
        Set(ByVal Value As Boolean)
            mLogShowIndents = Value
        End Set
    End Property

    '>>>**************************************************************
    '>>> IndentLog - Methode muss benutzt werden, wenn in eine SubRoutine
    '>>>     gesprungen wird. Damit wird
    '>>>
    '>>>**************************************************************
    Public Sub IndentLog()
        ' Keeps the current module and level, so only the indent grows.
        IndentLog(mLogModule, mLogLevel)
    End Sub

    Public Sub IndentLog(ByVal sNewModule As String, ByVal NewLevel As Integer)

        ' Past depth 20 nothing more is pushed, but module and level are still replaced, so later
        ' UnindentLog calls pop entries saved by shallower IndentLog calls.
        If (mLogIndent < 20) Then
            mLogIndent = CShort(mLogIndent + 1)
            ' The three stacks are pushed together here and popped together in UnindentLog, so
            ' their entries stay aligned per depth.
            mLogModuleStack.Push(mLogModule)
            mLogLevelStack.Push(mLogLevel)
            mLogEnterLevelStack.Push(mLogEnterLevel)
        End If
        '
        mLogModule = sNewModule
        mLogLevel = NewLevel
        ' Saved separately so that UnindentLog can log Leave at the level the routine was entered
        ' with.
        mLogEnterLevel = NewLevel
        '
        If (mLogShowIndents = True) Then
            ' Written after the indent was raised, so Enter appears one level deeper than the
            ' caller's lines; at depth 1 with the default string, two spaces follow the time.
            WriteLog("Enter " + mLogModule)
        End If
    End Sub


    '>>>--------------------------------------------------------------
    '>>> UnindentLog
    '>>>   ENDE des Recursive Calls einer Procedure im
    '>>>   Listing eine Zeile ausgeben, die die Stelle markiert.
    '>>>--------------------------------------------------------------
    Public Sub UnindentLog()
        '
        '--- Falls der Indent 0 ist, so ist nichts zu unindenten (sonst Stack-Overflow)
        If (mLogIndent > 0) Then
            '
            '--- Nur, wenn ShowIndents auf True steht, soll das LEAVE angezeigt werden.
            If (mLogShowIndents = True) Then
                ' Only this branch resets the level before logging Leave; without ShowIndents, the
                ' popped value below overwrites the level anyway.
                mLogLevel = mLogEnterLevel
                ' Logged before the indent is lowered, so Leave lines up with the matching Enter
                ' line.
                WriteLog("Leave " + mLogModule)
            End If
            '
            '--- ok, jetzt darf heruntergezählt werden ...
            mLogIndent = CShort(mLogIndent - 1)
            '
            '--- und die Variablen neu ermitteln
            mLogModule = CStr(mLogModuleStack.Peek)
            mLogModuleStack.Pop()
            '
            mLogLevel = CInt(mLogLevelStack.Peek)
            mLogLevelStack.Pop()
            '
            mLogEnterLevel = CInt(mLogEnterLevelStack.Peek)
            mLogEnterLevelStack.Pop()
        Else
        End If
    End Sub

    '>>>--------------------------------------------------------------
    '>>> StartLog
    '>>>   initialisiert die LoggingFile mit einem Startstring (normalerweise den
    '>>>   Namen der Anwendung)
    '>>>--------------------------------------------------------------
    Public Sub StartLog(ByVal sStartString As String)
        '
        If (mLogLevelMax > 0) Then
            ' With logging on, any unfinished IndentLog nesting is discarded.
            mLogLevel = 0
            mLogEnterLevel = 0
            mLogIndent = 0
            mLogModuleStack.Clear()
            mLogLevelStack.Clear()
            mLogEnterLevelStack.Clear()
            'Eventuellen Eintrag schreiben
            If (mLogMethod = LogMethod.LogToTextfile) Then
                Dim nFreeFile As Integer
                Dim oErr As Exception
                '
                Try
                    nFreeFile = FreeFile()
                    ' OpenMode.Output creates or truncates the file, so each StartLog begins a
                    ' fresh log; if anything throws, the Catch only closes the handle and nothing
                    ' is reported.
                    FileOpen(nFreeFile, mLogFileName, OpenMode.Output)
                    PrintLine(nFreeFile, CStr(TimeOfDay) + ": ***Start Logging Level " + CStr(mLogLevelMax) + " ***")
                    PrintLine(nFreeFile, CObj(DateTime.Today))
                    PrintLine(nFreeFile, "-------------------------------------------------------")
                    PrintLine(nFreeFile, "--- " + sStartString)
                    PrintLine(nFreeFile, "-------------------------------------------------------")
                    PrintLine(nFreeFile, "")
                    FileClose(nFreeFile)
                Catch oErr
                    FileClose(nFreeFile)
                End Try
                'Eventuellen Eintrag schreiben: Anwendung laeuft.
            Else
            End If
            'eventuellen Eintrag schreiben: Wird nicht geloggt
        Else
            ' With LoggingLevelMax 0 the file is still overwritten, but only with the OFF header,
            ' and the indent state and stacks are left as they were.
            If (mLogMethod = LogMethod.LogToTextfile) Then
                Dim nFreeFile As Integer
                Dim oErr As Exception
                '
                Try
                    nFreeFile = FreeFile()
                    '
                    FileOpen(nFreeFile, mLogFileName, OpenMode.Output)
                    PrintLine(nFreeFile, CStr(TimeOfDay) + ": ***Logging OFF ***")
                    PrintLine(nFreeFile, CObj(DateTime.Today))
                    PrintLine(nFreeFile, "-------------------------------------------------------")
                    PrintLine(nFreeFile, "--- " + sStartString)
                    PrintLine(nFreeFile, "-------------------------------------------------------")
                    FileClose(nFreeFile)
                Catch oErr
                    FileClose(nFreeFile)
                End Try
            End If
        End If
    End Sub

    '>>>--------------------------------------------------------------
    '>>> WriteLog
    '>>>   Allgemeine Routine zum Schreiben des Logfiles
    '>>>
    '>>>   sModule                Name des ausgebenden Moduls
    '>>>   nLevel                Level der Meldung
    '>>>   nIndent                Indent
    '>>>   sText                Text der meldung
    '>>>--------------------------------------------------------------
    Public Sub WriteLog(ByVal sModule As String, ByVal nLevel As Integer, ByVal nIndent As Short, ByVal sText As String)
        ' Every call, even one that writes nothing, makes sModule the current module for later
        ' overloads; with LoggingLevelMax 2, levels 0 to 2 are written, while 3 and any negative
        ' level are skipped.
        mLogModule = sModule
        '
        'Testen, ob Textausgabe erfolgt
        If (nLevel >= 0 And nLevel <= mLogLevelMax) Then
            '
            'Eventuellen Eintrag schreiben
            If (mLogMethod = LogMethod.LogToTextfile) Then
                ' A new file number is taken for every message and released after the line, so
                ' nothing stays open between calls.
                Dim nFreeFile As Integer = FreeFile()
                Dim oErr As Exception
                Try
                    FileOpen(nFreeFile, mLogFileName, OpenMode.Append)
                Catch oErr
                    ' A failed open only shows a message box; the write below then runs against
                    ' the unopened number, and any exception is swallowed by its Catch.
                    MsgBox("Could not open logging file: " + mLogFileName)
                End Try

                Dim oErr2 As Exception
                Try
                    ' Layout is time, colon, nIndent copies of LoggingIndentString, then
                    ' (module[level]) and the text; indent 2 with the default string, module Calc
                    ' and level 1 give time, colon, four spaces, (Calc[1]) and the text.
                    PrintLine(nFreeFile, CStr(TimeOfDay) + ":" + Space(nIndent).Replace(" ", mLogIndentString) + "(" + sModule + "[" + CStr(nLevel) + "]) " + sText)
                    '
                    FileClose(nFreeFile)
                Catch oErr2
                    FileClose(nFreeFile)
                End Try
                'Eventuellen Eintrag schreiben: wird nicht geloggt
            Else
            End If
            'Messagebox anzeigen: wird nicht geloggt
        Else
        End If
    End Sub

    ''' <summary>
    ''' The shorter overloads fill in missing arguments from the current module, level and indent.
    ''' </summary>
    Public Sub WriteLog(ByVal sModule As String, ByVal sText As String)
        WriteLog(sModule, mLogLevel, mLogIndent, sText)
    End Sub

    Public Sub WriteLog(ByVal sModule As String, ByVal nLevel As Integer, ByVal sText As String)
        WriteLog(sModule, nLevel, mLogIndent, sText)
    End Sub

    ''' <summary>
    ''' Uses the current state only; IndentLog and UnindentLog log their Enter and Leave lines
    ''' through this form.
    ''' </summary>
    Public Sub WriteLog(ByVal sText As String)
        WriteLog(mLogModule, mLogLevel, mLogIndent, sText)
    End Sub

    Public Sub WriteLog(ByVal nLevel As Integer, ByVal sText As String)
        WriteLog(mLogModule, nLevel, mLogIndent, sText)
    End Sub

    '>>>--------------------------------------------------------------
    '>>> KillLog
    '>>>--------------------------------------------------------------
    Public Function KillLog() As Boolean
        ' Stays False unless a file was deleted; with LogDebugOnly, an empty filename, a missing
        ' file or any exception, the result is False.
        Dim bFunctionResult As Boolean = False
        '
        Select Case (mLogMethod)
            Case LogMethod.LogToTextfile
                Dim oFileInfo As FileInfo
                Dim oErr As Exception
                Try
                    If Not (mLogFileName = "") Then
                        oFileInfo = My.Computer.FileSystem.GetFileInfo(mLogFileName)
                        If oFileInfo.Exists Then
                            ' A later WriteLog recreates the file, because append mode creates it
                            ' when it is missing.
                            Kill(mLogFileName)
                            bFunctionResult = True
                        End If
                    End If
                Catch oErr
                End Try
        End Select
        Return bFunctionResult
    End Function
End Class
End Namespace
