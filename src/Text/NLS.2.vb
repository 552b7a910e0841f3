Imports Microsoft.VisualBasic.FileIO

Namespace Text
	''' <summary>
	''' Holds the texts of one language file for one application, looked up by "section.key".
	''' </summary>
	Public Class NLS

		' -----------------------------------------------------------
		' Constant definitions
		' -----------------------------------------------------------
        Const DEFAULT_LANG As String = "de-DE"

		' Next two are NOT further supported, ot cleaned up property.
		Public Const NLERR_NO_ERROR As Integer = 0
		Public Const NLERR_NO_STRING As Integer = 1
		Public Const NLERR_NO_INSERT_VALUE As Integer = 2
		Public Const NLERR_NO_VALID_NUMBER As Integer = 3


		' -----------------------------------------------------------
		' Class level vars
		' -----------------------------------------------------------
		Private _AppName As String
		Private _Language As String
		Private _LangFileName As String
		Private _LangFilePath As String
		Private _LastError As String
		Private _LastErrorCode As Integer
		''' <summary>
		''' Keys are "section.key" in lower case. Values are raw text; escapes are resolved only on
		''' lookup.
		''' </summary>
		Private _MyStrings As New SortedList()

		''' <summary>
		''' Nothing is loaded until both AppName and LangFilePath are set; each setter retries the
		''' load.
		''' </summary>
		Public Sub New()
			_Language = DEFAULT_LANG
			_LangFileName = ""
			_LangFilePath = ""
			_LastError = ""
		End Sub
		Public Sub New(ByVal App As String, ByVal Language As String, _
	   ByVal Path As String)
			_LastError = ""
			' App and Language must be set before LangFilePath, because the path setter builds the
			' file name from them and loads. Unlike the Language setter, a missing file here does
			' not fall back to DEFAULT_LANG.
			_AppName = App
			_Language = Language
			LangFilePath = Path
			_LangFileName = BuildLangFileName()
			LoadLangStrings()
		End Sub


		Public Property AppName() As String
			Get
				Return _AppName
			End Get
			Set(ByVal value As String)
				_LastError = ""
				_AppName = value
				_MyStrings.Clear()
				If BuildLangFileName() <> Nothing Then LoadLangStrings()     ' not possible without a valid LangFileName
			End Set
		End Property
		Public Property Language() As String
			Get
				Return _Language
			End Get
			Set(ByVal value As String)
				_LastError = ""
				_Language = value
				_MyStrings.Clear()
				If BuildLangFileName() <> Nothing Then
					' LoadLangStrings returns -1 when no file exists, and DEFAULT_LANG is then
					' tried once. If that also fails, the list stays empty.
					If LoadLangStrings() = -1 Then
						_Language = DEFAULT_LANG
						If BuildLangFileName() <> Nothing Then LoadLangStrings()
					End If
				End If
			End Set
		End Property

		' Read-only property. Is set only through method BuildLangFileName 
		Public ReadOnly Property LangFileName() As String
			Get
				Return _LangFileName
			End Get
		End Property

		Public Property LangFilePath() As String
			Get
				If String.IsNullOrEmpty(_LangFilePath) Then Return _LangFilePath
				' The setter stores the path with a trailing "\" so file names can be appended
				' directly; the getter hides it.
				Return _LangFilePath.Substring(0, _LangFilePath.Length - 1)             ' ohne abschließenden "\"
			End Get
			Set(ByVal value As String)
				_LastError = ""
				_LangFilePath = value
				_MyStrings.Clear()
				If _LangFilePath <> "" Then
					If Right(_LangFilePath, 1) <> "\" Then _LangFilePath += "\"
					If BuildLangFileName() <> Nothing Then LoadLangStrings()     ' not possible without a valid LangFileName
				End If
			End Set
		End Property

		' Read-only properties
		Public ReadOnly Property LastError() As String
			Get
				Return _LastError
			End Get
		End Property
		Public ReadOnly Property LastErrorCode() As Integer
			Get
				Return _LastErrorCode
			End Get
		End Property
		Public ReadOnly Property TranslationsCount() As Integer
			Get
				Return _MyStrings.Count
			End Get
		End Property

		' -----------------------------------------------------------
		' S U B   BuildLangFileName
		' Creates the translations file name from app name and language
		' -----------------------------------------------------------
		Public Function BuildLangFileName() As String
			Dim fn As String = ""
			' In VB, a String compared "= Nothing" is also true for "", so an empty app name or
			' path counts as missing.
			If _AppName = Nothing Or _LangFilePath = Nothing Then
				_LangFileName = Nothing
				Return Nothing
			End If

			If _Language = Nothing Then _Language = DEFAULT_LANG
			_LangFileName = GetLangFilename(_AppName, _Language, _LangFilePath, fn)
			' On fallback, _Language takes the culture of the file found, so Language may read
			' back "de-CH" after "de-AT" was set.
			If fn <> "" Then _Language = fn
			Return _LangFileName
		End Function

		' -----------------------------------------------------------
		' Get n Language String for KeySection.Key
		' -----------------------------------------------------------
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String) As String
			Dim RC As Integer
			' RC is discarded; callers read LastErrorCode instead.
			Return GetNLString(KeySection & "." & Key, RC)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String, ByVal RText2 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1, RText2)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1, RText2, RText3)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, _
		  ByVal RText4 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1, RText2, RText3, RText4)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, _
		  ByVal RText4 As String, ByVal RText5 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1, RText2, RText3, RText4, RText5)
		End Function
		Public Function NLTranslate(ByVal KeySection As String, ByVal Key As String, _
		  ByVal RText1 As String, ByVal RText2 As String, ByVal RText3 As String, _
		  ByVal RText4 As String, ByVal RText5 As String, ByVal RText6 As String) As String
			Dim RC As Integer
			Return GetNLString(KeySection & "." & Key, RC, RText1, RText2, RText3, RText4, RText5, RText6)
		End Function
		Public Function GetNLString(ByVal Key As String, ByRef RC As Integer, ByVal ParamArray SubData() As String) As String
			_LastError = ""     ' Clear previous error
			_LastErrorCode = NLERR_NO_ERROR
			Dim mynewstring As String = ""             ' Default error message
			Dim cData As Integer
			RC = _LastErrorCode

			If SubData Is Nothing Then cData = 0 Else cData = SubData.Length
			' Section and key were lowercased on load, so lookups ignore case.
			Dim skey As String = Key.ToLower
			Dim sdata As String
			If _MyStrings.ContainsKey(skey) Then
				sdata = _MyStrings.GetByIndex(_MyStrings.IndexOfKey(skey))
			Else
				_LastErrorCode = NLERR_NO_STRING
				RC = _LastErrorCode
				_LastError = String.Format("Text with key '{0}' not found", skey)
				' A missing key returns the key framed by "?", so it stays visible in the
				' interface.
				mynewstring = "?" & Key & "?"
				GoTo EndGNlS
				End If
				' Separate Text to formatted parts
				Dim arrStr() As String = sdata.Split("\"c)
				For i As Integer = 0 To arrStr.Length - 1
					If arrStr(i) = "" And (i > 0 And i < arrStr.Length - 1) Then
						mynewstring += "\"            ' masked backslash
					ElseIf i > 0 And Not mynewstring.EndsWith("\") Then
						If arrStr(i).StartsWith("n") Then             ' Newline special
							mynewstring += vbCrLf & arrStr(i).Substring(1)
						ElseIf arrStr(i).StartsWith("s") Then         ' Space special
							mynewstring += " " & arrStr(i).Substring(1)
						ElseIf arrStr(i).StartsWith("t") Then         ' Tabulator special
							mynewstring += vbTab & arrStr(i).Substring(1)
						ElseIf arrStr(i).StartsWith("l") Then         ' Linefeed special
							mynewstring += vbLf & arrStr(i).Substring(1)
						ElseIf arrStr(i).StartsWith("r") Then         ' Carriage return special
							mynewstring += vbCr & arrStr(i).Substring(1)
						ElseIf arrStr(i).StartsWith("(") Then         ' Substitute special
							' The text after "(" goes to getInsert; "\(0)" inserts the first
							' value. getInsert resets RC, so RC and _LastErrorCode show only the
							' last placeholder's result.
							mynewstring += getInsert(arrStr(i).Substring(1), SubData, RC)
							_LastErrorCode = RC
						ElseIf arrStr(i).StartsWith("*") Then         ' comment special
							' "\*" ends the text here; everything after it, placeholders included,
							' is left out.
							GoTo EndGNlS                              ' exit
						Else
							' An unknown escape letter drops only the backslash.
							mynewstring += arrStr(i)
						End If
					Else
						mynewstring += arrStr(i)
				End If
			Next
EndGNlS:
			Return mynewstring
		End Function

		' Return an Integer User-String
		Public Function GetNLInt(ByVal Key As String, ByRef RC As Integer) As Integer
			_LastError = ""     ' Clear previous error
			_LastErrorCode = NLERR_NO_ERROR  'Ok
			Dim mynewinteger As Integer = 0             ' Default error value
			Dim stmp As String
			RC = _LastErrorCode

			Dim skey As String = Key.ToLower
			If _MyStrings.ContainsKey(skey) Then
				stmp = _MyStrings.GetByIndex(_MyStrings.IndexOfKey(skey)).ToString()
			Else
				_LastErrorCode = NLERR_NO_STRING
				RC = _LastErrorCode
				_LastError = String.Format("Text with key '{0}' not found", skey)
				mynewinteger = 0             ' Default error value
				GoTo EndGNlI
			End If
			Try
				' Overflow or non-numeric text leaves 0 and sets NLERR_NO_VALID_NUMBER.
				mynewinteger = Integer.Parse(stmp)
			Catch ex As Exception
				_LastErrorCode = NLERR_NO_VALID_NUMBER
				_LastError = String.Format("Found string is not a valid number: {0}", stmp)
				RC = _LastErrorCode
			End Try

EndGNlI:
			Return mynewinteger
		End Function

		' -----------------------------------------------------------
		' Filename handling
		' -----------------------------------------------------------

		Private Function LangFileString(ByVal App As String, ByVal Culture As String) As String
			Return App & "_lan_" & Culture & ".txt"
		End Function
		Private Function LangSearchFileString(ByVal App As String, ByVal Culture As String) As String
			' Culture needs at least two characters. App "Foo" with "de-AT" gives
			' "Foo_lan_de-??.txt", which matches any region of the same language.
			Return App & "_lan_" & Culture.Substring(0, 2) & "-??.txt"
		End Function

		' Is used to create name for the language files (the one and the one with mask)
		Private Function GetLangFilename(ByVal Appl As String, ByVal Culture As String, ByVal Path As String, ByRef ResultCulture As String) As String
			ResultCulture = "" : Dim sTemp As String = ""
			If IO.Directory.Exists(Path) Then
				Dim sDefFile As String = LangFileString(Appl, Culture)
				If IO.File.Exists(Path & sDefFile) Then
					ResultCulture = Culture
					sTemp = sDefFile
				Else
					' If not exists, maybe there is a lower language found. get a list of languages
					Try
						Dim FI As IO.FileInfo
						Dim sFiles() As String
						Dim msgtxt As String = LangSearchFileString(Appl, Culture)
						sFiles = IO.Directory.GetFiles(Path, msgtxt, IO.SearchOption.TopDirectoryOnly)
						' If several files match, the last one returned wins.
						For Each sF As String In sFiles
							FI = New IO.FileInfo(sF)
							sTemp = FI.Name
							' The culture is the five characters before ".txt", for example
							' "de-CH" from "Foo_lan_de-CH.txt".
							ResultCulture = sF.Substring(sF.IndexOf(".txt") - 5, 5)
						Next
						If sTemp = "" Then
							_LastError = "No file found, looking for:" & vbCrLf & _
							   sDefFile & " or " & LangSearchFileString(Appl, Culture) & vbCrLf & _
								"in" & vbCrLf & Path
						End If
					Catch ex As Exception
					End Try
				End If
			End If
			Return sTemp
		End Function

		'------------------------------------------------------------
		'   Returns one of the inserted substitutes
		'------------------------------------------------------------
		Private Function getInsert(ByVal sData As String, ByVal Subs() As String, ByRef RC As Integer) As String
			RC = 0
			Dim iSub As Integer
			Try
				If sData = "" Then
					getInsert = "("
					RC = NLERR_NO_INSERT_VALUE
					_LastError = "No '(' found"
				Else
					Dim sNr() As String = Split(sData, ")")
					If sNr(0) = "" Then
						getInsert = "(?)" & sData.Substring(2)
						RC = NLERR_NO_INSERT_VALUE
						_LastError = "No ')' found"
					Else
						' A non-numeric index becomes -1 and is reported like a negative one.
						Try : iSub = Integer.Parse(sNr(0))
						Catch ex As Exception
							iSub = -1
						End Try
						If iSub < 0 Then
							getInsert = "(?" & sNr(0) & "?" & sData.Substring(sNr(0).Length)
							RC = NLERR_NO_INSERT_VALUE
							_LastError = "Must be a number (0..), found: " & sNr(0)
						Else
							If iSub <= Subs.Length - 1 Then
								getInsert = Subs(iSub) & sData.Substring(sNr(0).Length + 1)
							Else
								getInsert = "?(" & sNr(0) & ")<-Data?" & sData.Substring(sNr(0).Length + 1)
								RC = NLERR_NO_INSERT_VALUE
								_LastError = "No data for substitution " & iSub.ToString
							End If
						End If
					End If
				End If
			Catch ex As Exception
				getInsert = "Error in method getInsert(): " & Err.Description
				RC = NLERR_NO_INSERT_VALUE
			End Try
		End Function

		'------------------------------------------------------------------------------
		'   Load language specific strings into class level SortedList _MyStrings
		'   On success, the count of entries is returned
		'   If no language file or path is found, -1 is returned
		'------------------------------------------------------------------------------
		Private Function LoadLangStrings() As Integer           ' Lädt die Sprachtexte dieses Programmes
			If (_LangFilePath <> Nothing) Then    ' We have a path
				If My.Computer.FileSystem.FileExists(_LangFilePath & _LangFileName) Then
					Using MyReader As New TextFieldParser(_LangFilePath & _LangFileName)
						MyReader.TextFieldType = FieldType.Delimited
						MyReader.SetDelimiters("=")
						' Lines starting with ' or ; are comments.
						MyReader.CommentTokens = New String() {"'", ";"}
						Dim secName As String = ""
						If _MyStrings.Count > 0 Then _MyStrings.Clear()
						While Not MyReader.EndOfData
							Try
								Dim data As String() = MyReader.ReadFields
								' A line without "=" that starts with "[" opens a section. Text
								' after "]" is ignored, and a missing "]" takes the rest of the
								' line. Keys before any section are stored as ".key".
								If data.Length = 1 And data(0).StartsWith("[") Then       ' Section found
									Dim sPosEnd As Integer = data(0).IndexOf("]")
									If sPosEnd <= 0 Then
										secName = data(0).Substring(1, data(0).Length - 1).ToLower
									Else
										secName = data(0).Substring(1, sPosEnd - 1).ToLower
									End If
								ElseIf data.Length > 1 Then                      ' keyword found
									Dim scurKey As String = data(0).ToLower
									Dim scurVal As String = data(1)
									Try
										' SortedList.Add throws on a duplicate key, so the first
										' "section.key" wins and the duplicate is only logged.
										_MyStrings.Add(secName & "." & scurKey, scurVal)
									Catch ex As Exception
										' LineNumber already points at the next line, hence the
										' minus one.
										_LastError &= vbCrLf & "Line " & MyReader.LineNumber - 1 & " in " & LangFileName _
											& vbCrLf & ex.Message
									End Try
								End If
							Catch ex As MalformedLineException
								_LastError &= vbCrLf & "Line " & ex.Message & " is not valid and will be skipped."
								' Besides being logged, a malformed line is shown to the user in a
								' modal message box.
								MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
							End Try
						End While
					End Using
					Return _MyStrings.Count
				Else
					_LastError &= vbCrLf & "no file for culture: " & _Language & " in" _
					& vbCrLf & _LangFilePath _
					& vbCrLf & vbCrLf & "looking for file: " & _LangFileName
					Return -1
				End If
			Else
				_LastError &= vbCrLf & "no path to language file "
				Return -1
			End If

		End Function

	End Class

End Namespace
