Namespace TranslatableE3Texts


''' <summary>
''' This class is used to access to internal texts which do only contain numeric characters in the name pattern, e.g. &amp;#1023
''' </summary>
Public Class TranslatableTextNumeric
    Inherits TranslatableText

    ''' <summary>
    ''' Contains no regex metacharacters, so it reads the same as a literal.
    ''' </summary>
    Const RegexPrefix As String = "&#"
    ''' <summary>
    ''' Matches one or more decimal digits, so a bare "&amp;#" with no digits after it does not fit
    ''' this pattern.
    ''' </summary>
    Const RegexValue As String = "\d+"

    Public Sub New(rawValue As String)
        MyBase.New(rawValue)
    End Sub

    Public Sub New(value As String, projectLanguages As Integer)
        MyBase.New(value, projectLanguages)
    End Sub

    Protected Overrides ReadOnly Property Prefix() As String
        Get
            Return RegexPrefix
        End Get
    End Property

    Protected Overrides ReadOnly Property Regex() As String
        Get
            Return RegexValue
        End Get
    End Property

End Class
End Namespace
