' Immutable descriptors that the installer's initialization context collects and the installer
' then writes to the registry or the environment. Each one keeps the values given at construction,
' without validation, behind read-only properties.
Imports Lordalia.Interfaces.Utilities.Installation

Namespace Installation

    Public Class EnvironmentVariable
        Private ReadOnly _name As String = ""
        Private ReadOnly _value As String = ""
        Public Sub New(name As String, value As String)
            _name = name
            _value = value
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A Plugin with a width. The installer tells the two apart by exact runtime type: a toolbar is
    ''' written with Type 0 and this width, and a plain plugin with Type 1 and width 0.
    ''' </summary>
    Public Class Toolbar
        Inherits Plugin
        Private ReadOnly _width As Integer = 0
        Public Sub New(name As String, [object] As String, width As Integer, initMode As InitModes)
            MyBase.New(name, [object], initMode)
            _width = width
        End Sub
        Public ReadOnly Property Width As Integer
            Get
                Return _width
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Name is cut to 19 characters to form the registry key name, so two entries that share their
    ''' first 19 characters land in the same key. Object and InitMode are stored as values under
    ''' that key.
    ''' </summary>
    Public Class Plugin
        Private ReadOnly _name As String = ""
        Private ReadOnly _object As String = ""
        Private ReadOnly _initMode As InitModes
        Public Sub New(name As String, [object] As String, initMode As InitModes)
            _name = name
            _object = [object]
            _initMode = initMode
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property [Object] As String
            Get
                Return _object
            End Get
        End Property
        Public ReadOnly Property InitMode As InitModes
            Get
                Return _initMode
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Path may be relative or may contain environment variables; the installer expands it and
    ''' resolves a relative result against the target directory.
    ''' </summary>
    Public Class TriggeredScript
        Private ReadOnly _name As String = ""
        Private ReadOnly _path As String = ""
        Public Sub New(name As String, path As String)
            _name = name
            _path = path
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Return _path
            End Get
        End Property
    End Class

End Namespace
