Namespace Global.Lordalia.Interfaces.Utilities.Installation

    ''' <summary>
    ''' What a derived Installer may add from its Init.
    ''' </summary>
    Public Interface IInstallerInitializationContext
        Property RegisterExeForCom As Boolean
        Sub AddToolbar(name As String, [object] As String, width As Integer)
        ''' <summary>
        ''' The tests read back InitModes.None for a toolbar added without initMode, and
        ''' InitModes.Both for a plug-in added the same way.
        ''' </summary>
        Sub AddToolbar(name As String, [object] As String, width As Integer, initMode As InitModes)
        Sub AddPlugin(name As String, [object] As String)
        Sub AddPlugin(name As String, [object] As String, initMode As InitModes)
        Sub AddTriggeredScript(name As String, path As String)
        Sub AddEnvironmentVariable(name As String, value As String)
    End Interface

    ''' <summary>
    ''' Written as the integer InitMode value under each plug-in key.
    ''' </summary>
    Public Enum InitModes
        None = 0
        Both = 3
    End Enum

End Namespace
