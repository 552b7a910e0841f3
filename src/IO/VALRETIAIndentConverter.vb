' Supplies a log4net pattern converter that writes Indent copies of IndentChar wherever it is
' placed in a layout; with Indent 3 and the default space, three spaces are written. Both settings
' are shared, so a change applies to every converter instance and every later event.
Imports log4net.Util
Imports log4net.Layout.Pattern
Imports System.IO

Namespace IO
Public Class VALRETIAIndentConverter
    Inherits PatternLayoutConverter
    Public Shared Property IndentChar() As Char
        Get
            Return m_indentChar
        End Get
        Set(ByVal Value As Char)
            m_indentChar = Value
        End Set
    End Property
    Public Shared Property Indent() As UInteger
        Get
            Return m_indent
        End Get
        Set(ByVal Value As UInteger)
            m_indent = Value
        End Set
    End Property
    Private Shared m_indentChar As Char = " "c
    Private Shared m_indent As UInteger = 0

    Protected Overrides Sub Convert(ByVal writer As TextWriter, ByVal loggingEvent As log4net.Core.LoggingEvent)
        ' With Indent 0 the loop runs zero times and nothing is written.
        For i As Integer = 1 To CInt(Indent)
            writer.Write(IndentChar)
        Next i
    End Sub

    Protected Overrides Sub Convert(ByVal writer As TextWriter, ByVal state As Object)
        For i As Integer = 1 To CInt(Indent)
            writer.Write(IndentChar)
        Next i
    End Sub
End Class
End Namespace
