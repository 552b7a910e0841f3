' Extension methods that pull text out of marker pairs in a string and replace a marked token.
' FirstMarkedToken finds one token starting at a given index and moves that index past the closing
' marker, or sets it to -1 when no further token exists. MarkedTokens calls it repeatedly from
' index 0 and collects the results until the index turns negative. ReplaceAllTokens does no
' searching of its own and replaces every occurrence of start marker, token name and end marker in
' one step.
Imports System.Runtime.CompilerServices

Namespace Text
''' <summary>
''' New extensions for working with Strings and Tokens in general
''' </summary>
''' <remarks>Starts with getting Tokens from one long input string (see token filter "markers")</remarks>
<Extension()>
Public Module StringExtensions
    ''' <summary>
    ''' Extension for getting the next token between start marker and end marker, beginning at startIndex
    ''' </summary>
    ''' <param name="thisString"></param>
    ''' <param name="startIndex"></param>
    ''' <param name="startMarker"></param>
    ''' <param name="endMarker"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function FirstMarkedToken(ByVal thisString As String, ByRef startIndex As Integer,
                                     ByVal startMarker As String, Optional ByVal endMarker As String = "") As String
        Dim MarkedToken As String = ""
        Dim i1 As Integer        'index from start marker
        Dim i2 As Integer        'index from end marker (if end argument available)
        Dim i1Len As Integer = startMarker.Length
        Dim i2Len As Integer = 0
        Dim blnEndTagMissing As Boolean = False

        ' handle if end marker missing:
        If endMarker = "" Then
            endMarker = startMarker
            i2Len = i1Len
            blnEndTagMissing = True
        Else
            i2Len = endMarker.Length
        End If

        '------------ processing start ------------------------------------------
        Try
            ' A startIndex equal to the length is accepted and simply finds nothing; a negative
            ' startIndex or one beyond the length returns an empty token with startIndex set to
            ' -1.
            If startIndex < 0 Or startIndex > thisString.Length Then
                startIndex = -1
            Else

                'Syntax Notes: 
                ' thisString.IndexOf (argument1, [startIndex]) --> default = 0, call with value >0 to search next
                ' thisString.Substring( startIndex, [len]) --> default = to end of string

                ' seach start marker:
                i1 = thisString.IndexOf(startMarker, startIndex)

                ' get value of end marker
                If i1 >= 0 Then
                    ' The end search starts after the whole start marker, so with a single marker
                    ' the opening occurrence is never taken as the closing one.
                    i2 = thisString.IndexOf(endMarker, i1 + i1Len)
                    ' check if end marker is missing
                    If i2 = -1 Then
                        If blnEndTagMissing Then
                            i2 = thisString.Length
                            startIndex = i2
                        Else
                            startIndex = -1
                        End If
                    Else
                        ' startIndex moves past the end marker, so text between one token's
                        ' closing marker and the next opening marker is never a token itself.
                        ' Example: a|x|b|y with | gives x with startIndex 4, then y running to the
                        ' end with startIndex 7, then -1, so MarkedTokens returns x and y but not
                        ' b.
                        startIndex = i2 + i2Len
                    End If
                Else
                    startIndex = -1
                End If


                ' i2 is checked as well because a missing explicit end marker leaves it at -1
                ' while i1 is valid, and the token then stays empty.
                If i1 >= 0 And i2 >= 0 Then
                    ' token is e.g. x in <que>x</que>
                    MarkedToken = thisString.Substring(i1 + i1Len, i2 - i1 - i1Len)
                End If

            End If

        Catch ex As Exception
            startIndex = -1
        End Try
        ' An exception inside the Try is swallowed and yields an empty token with startIndex -1.
        Return MarkedToken
    End Function


    ''' <summary>
    ''' Methode fragt alle Tokens ab, die zwischen Markern stehen.
    ''' </summary>
    ''' <param name="thisString"></param>
    ''' <param name="startMarker">Text des Anfangs-Markers <que></param>
    ''' <param name="endMarker">Text des End-Markers </que></param>
    ''' <returns>Gibt die Liste der gefunden Token zurück.</returns>
    ''' <remarks>Syntax: "blabla<que>1</que> <que>2</que> vvv<que>3</que>" ==> Tokens: 1,2,3</remarks>
    <Extension()>
    Public Function MarkedTokens(ByVal thisString As String, ByVal startMarker As String, Optional ByVal endMarker As String = "") As List(Of String)

        Dim liTokens As New List(Of String)       'Tokenliste für den Rückgabewert
        Dim i As Integer = 0
        ' The first search starts at index 0. A token is added only if the call that found it left
        ' the index non-negative, so the final failed search adds nothing, while empty tokens such
        ' as the one in <q></q> are still added.
        Dim sToken As String = FirstMarkedToken(thisString, i, startMarker, endMarker)

        While i >= 0
            liTokens.Add(sToken)
            sToken = FirstMarkedToken(thisString, i, startMarker, endMarker)
        End While

        Return liTokens
    End Function

    ''' <summary>
    ''' Methode sucht das nächste Token zwischen zwei Delimiter-Strings und ersetzt es. Diese Strings sind mit
    ''' markierten Token-Namen kombiniert im vollständigen Ausgangsstring einzustellen.
    ''' </summary>
    ''' <param name="thisString">Ausgangsstring, dessen Fragment durch folgende Parameter definiert wird: 
    ''' "</que>" & tokenName & "<que>"</param>
    ''' <param name="tokenName">Name des Tokens, der innerhalb des Marker-Paares steht.</param>
    ''' <param name="replacementText">Text, der als Ersetzungstext für den gesamten String eingesetzt werden soll. 
    ''' Mehrfach vorhandene Token werden alle ausgewertet und ersetzt.</param>
    ''' <param name="startMarker">Standardtext eines Startmarkers, beispielsweise: </que> oder <que></param>
    ''' <param name="endMarker">falls abweichend vom Startmarker, wird das Endsegment eingetragen, beispielsweise </que></param>
    ''' <returns>Ausgabeten mit ersetztem Token.</returns>
    ''' <remarks>Referenzierung durch Import f. Funktion nur als "VALRETIA.Framework.Text.StringExtensions" möglich </remarks>
    <Extension()>
    Public Function ReplaceAllTokens(ByVal thisString As String, ByVal tokenName As String, ByVal replacementText As String,
                                     ByVal startMarker As String, Optional ByVal endMarker As String = "") As String

        ' A plain case-sensitive String.Replace of every occurrence. Unlike FirstMarkedToken, an
        ' omitted end marker is not replaced by the start marker, so only the start marker
        ' followed by the name is matched. Example: Hi <q>n</q> with name n, markers <q> and </q>,
        ' and replacement Ann gives Hi Ann.
        Return thisString.Replace(startMarker & tokenName & endMarker, replacementText)

    End Function
End Module

End Namespace
