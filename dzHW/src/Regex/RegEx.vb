' Wraps the .NET Regex: one pattern is compiled in the constructor, and Match, IsMatch and Replace
' forward to it. The Match class holds a framework Match placed in its Value property and exposes
' its position, length, success, text and groups. The two classes do not refer to each other, so a
' caller assigns the result of Regex.Match to Match.Value before reading it.
Imports System.Text.RegularExpressions
Namespace Regex
    Public Class Regex
        Dim reg As System.Text.RegularExpressions.Regex

        Public Sub New(ByVal Pattern As String)
            reg = New System.Text.RegularExpressions.Regex(Pattern)
        End Sub
        ''' <summary>
        ''' When both flags are false the options value is 0, which is RegexOptions.None.
        ''' </summary>
        Public Sub New(ByVal Pattern As String, ByVal IgnoreCase As Boolean, ByVal Multiline As Boolean)
            Dim vic As Integer = 0
            Dim vml As Integer = 0
            If IgnoreCase Then
                vic = RegexOptions.IgnoreCase
            End If
            If Multiline Then
                vml = RegexOptions.Multiline
            End If
            reg = New System.Text.RegularExpressions.Regex(Pattern, vic Or vml)
        End Sub
        ''' <summary>
        ''' Options is the integer value of RegexOptions flags. For example, IgnoreCase (1) combined
        ''' with Multiline (2) gives 3.
        ''' </summary>
        Public Sub New(ByVal Pattern As String, ByVal Options As Integer)
            reg = New System.Text.RegularExpressions.Regex(Pattern, Options)
        End Sub
        Public ReadOnly Property DLLVersion() As Double
            Get
                Return 1.0
            End Get
        End Property
        Public Function Match(ByVal [String] As String) As System.Text.RegularExpressions.Match
            Return reg.Match([String])
        End Function
        Public Function IsMatch(ByVal [String] As String) As Boolean
            Return reg.IsMatch([String])
        End Function
        Public Function Replace(ByVal [String] As String, ByVal Replacement As String) As String
            Return reg.Replace([String], Replacement)
        End Function
    End Class
    ''' <summary>
    ''' Every member except Value reads m, which stays Nothing until Value is assigned.
    ''' </summary>
    Public Class Match
        Dim m As System.Text.RegularExpressions.Match
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Returns a framework Match, not this wrapper, so it must be assigned back to Value to
        ''' keep iterating.
        ''' </summary>
        Public Function [NextMatch]() As System.Text.RegularExpressions.Match
            Return m.NextMatch
        End Function
        ''' <summary>
        ''' Group 0 is the whole match. A group number the pattern lacks yields an empty string.
        ''' </summary>
        Public Function GetGroup(ByVal Index As Integer) As String
            Return m.Groups.Item(Index).Value
        End Function
        Public ReadOnly Property Index() As Integer
            Get
                Return m.Index
            End Get
        End Property
        Public ReadOnly Property Length() As Integer
            Get
                Return m.Length
            End Get
        End Property
        Public ReadOnly Property Success() As Boolean
            Get
                Return m.Success
            End Get
        End Property
        Public ReadOnly Property [String]() As String
            Get
                Return m.Value
            End Get
        End Property
        Public Property Value() As System.Text.RegularExpressions.Match
            Get
                Return m
            End Get
            Set(ByVal Value As System.Text.RegularExpressions.Match)
                m = Value
            End Set
        End Property
    End Class
End Namespace
