' Splits a text containing tokens such as "&#7;" or "&Pipe Size;", each optionally followed by
' "/n", into a format string and a list of token objects, and rebuilds the text from them. Parse
' replaces the tokens one by one with indexed format items and records a TranslatableText for
' each. ToString fills those slots with each token's own ToString, so changes to a token's Value
' or ProjectLanguages appear in the rebuilt text.
Imports System.Text.RegularExpressions

Namespace TranslatableE3Texts
    Public Class Parser
        Private _formatText As String = String.Empty
        Private _translatableTexts As New List(Of TranslatableText)

        ''' <summary>
        ''' Each call replaces both the format text and the token list. An empty text yields an
        ''' empty format and no tokens.
        ''' </summary>
        Public Sub Parse(text As String)
            If text Is Nothing Then
                Throw New ArgumentNullException("text")
            End If

            ' Literal braces are doubled, so String.Format in ToString gives them back as they were.
            _formatText = text.Replace("{", "{{").Replace("}", "}}")
            _translatableTexts = New List(Of TranslatableText)

            If text = String.Empty Then
                Exit Sub
            End If
            Dim i As Integer = 0

            ' "&#42;" fills groups 1 and 2, "&Main Line;" fills groups 3 and 4, and an optional
            ' "/3" fills group 5. For example, "Pump &#42;/3 on &Main Line;" becomes "Pump {0} on
            ' {1}".
            Dim regexProperty As New Regex("(?:(&#)(\d+)|(&)(\w+(?: \w+)*?));(?:\/(\d+))?")
            For Each match As Match In regexProperty.Matches(text)
                Dim projectLanguages As Integer = TranslatableE3Texts.TranslatableText.NoProjectLanguage
                If match.Groups(5).Success Then
                    projectLanguages = CInt(match.Groups(5).Value)
                End If
                Dim translatableText As TranslatableText
                If match.Groups(1).Success Then
                    translatableText = New TranslatableTextNumeric(match.Groups(2).Value, projectLanguages)
                Else
                    translatableText = New TranslatableTextDescription(match.Groups(4).Value, projectLanguages)
                End If
                _translatableTexts.Add(translatableText)

                ' Replacing only the first remaining match works because tokens already turned
                ' into "{0}", "{1}" and doubled braces no longer match. The first match is
                ' therefore the token this iteration found.
                _formatText = regexProperty.Replace(_formatText, "{" + i.ToString + "}", 1)
                i += 1
            Next
        End Sub

        Public Property FormatText As String
            Get
                Return _formatText
            End Get
            Set(value As String)
                _formatText = value
            End Set
        End Property

        Public ReadOnly Property TranslatableTexts As List(Of TranslatableText)
            Get
                Return _translatableTexts
            End Get
        End Property

        ''' <summary>
        ''' This method is declared Overloads rather than Overrides, so a call through an Object
        ''' reference gets the default type name instead. For example, format "Set {0} to {1}" with
        ''' tokens "&amp;Pipe Size;" and "&amp;#7;/2" yields "Set &amp;Pipe Size; to &amp;#7;/2".
        ''' </summary>
        Public Overloads Function ToString() As String
            Dim texts As New List(Of String)
            For Each translatableText In _translatableTexts
                texts.Add(translatableText.ToString)
            Next
            Return (String.Format(_formatText, texts.ToArray))
        End Function
    End Class

    Public MustInherit Class TranslatableText
        Public Const RegexProjectLanguage As String = "(?:\/(\d+))?"
        Public Const NoProjectLanguage As Integer = -1
        Private ReadOnly _rawValue As String
        Private _value As String
        Private _projectLanguages As Integer = NoProjectLanguage
        Protected MustOverride ReadOnly Property Prefix As String
        Protected MustOverride ReadOnly Property Regex As String

        ''' <summary>
        ''' Builds the pattern as Prefix, "(", Regex, ");", then the optional "/n" part, from the
        ''' subclass overrides. If rawValue holds several tokens, the last one wins. If it holds
        ''' none, Value stays Nothing and ProjectLanguages stays -1.
        ''' </summary>
        Public Sub New(rawValue As String)
            _rawValue = rawValue
            Dim regexProperty As String = Prefix + "(" + Regex + ");" + RegexProjectLanguage
            Dim r As New Regex(regexProperty)

            For Each match As Match In r.Matches(rawValue)
                _value = match.Groups(1).Value
                If match.Groups(2).Success Then
                    _projectLanguages = CInt(match.Groups(2).Value)
                End If
            Next
        End Sub

        Public Sub New(value As String, projectLanguages As Integer)
            _value = value
            _projectLanguages = projectLanguages
        End Sub


        Public ReadOnly Property RawValue As String
            Get
                Return _rawValue
            End Get
        End Property
        Public Property Value As String
            Set(value As String)
                _value = value
            End Set
            Get
                Return _value
            End Get
        End Property
        Public Property ProjectLanguages As Integer
            Set(value As Integer)
                _projectLanguages = value
            End Set
            Get
                Return _projectLanguages
            End Get
        End Property

        ''' <summary>
        ''' A ProjectLanguages value of -1 means no language suffix. For example, "Pipe Size" with
        ''' language 2 writes "&amp;Pipe Size;/2".
        ''' </summary>
        Public Overloads Function ToString() As String
            Dim s As String = Prefix + _value + ";"
            If _projectLanguages <> NoProjectLanguage Then
                s = s + ("/" + _projectLanguages.ToString)
            End If
            Return s
        End Function
    End Class

    Public Class TranslatableTextDescription
        Inherits TranslatableText

        Private Const RegexPrefix As String = "&"
        ''' <summary>
        ''' Matches lazily over words separated by single spaces, so "Pipe Size" matches, but a name
        ''' with a double space or punctuation does not.
        ''' </summary>
        Private Const RegexValue As String = "\w+(?: \w+)*?"

        Public Sub New(rawValue As String)
            MyBase.New(rawValue)
        End Sub

        Public Sub New(value As String, projectLanguages As Integer)
            MyBase.New(value, projectLanguages)
        End Sub

        Protected Overrides ReadOnly Property Prefix As String
            Get
                Return RegexPrefix
            End Get
        End Property

        Protected Overrides ReadOnly Property Regex As String
            Get
                Return RegexValue
            End Get
        End Property

    End Class

End Namespace
