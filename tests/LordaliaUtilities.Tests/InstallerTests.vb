Imports System.Configuration.Install
Imports System.IO
Imports Lordalia.Interfaces.Utilities.Installation
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Every registry test sits here, so none runs beside another. Each starts and ends with no
''' Software\Lordalia key in either hive. Mono keeps every key it opened for the whole process,
''' also after the key is deleted, so each test uses versions of its own, keys are read back
''' under the very names the installer writes them, and the versions key is deleted under the
''' name the installer opens it.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' The trailing backslash is part of the name, so Dispose deletes the key under the same string
    ''' the installer opens it with.
    ''' </summary>
    Private Const VersionsKey As String = "Software\Lordalia\E3.series\"
    ''' <summary>
    ''' Never created; it only serves as the TARGETDIR against which relative script paths are
    ''' combined.
    ''' </summary>
    Private Shared ReadOnly TargetDir As String = Path.Combine(Path.GetTempPath, "lordalia-target")
    ''' <summary>
    ''' Registered directly as one script and reached through LORDALIA_SCRIPT by another, so both
    ''' entries are expected to hold this same path.
    ''' </summary>
    Private Shared ReadOnly RootedScript As String = Path.Combine(Path.GetTempPath, "rooted.vbs")

    ''' <summary>
    ''' Derived as a setup project would; the Run methods do what the host does for each phase.
    ''' </summary>
    Private Class SetupInstaller
        Inherits Lordalia.Utilities.Installation.Installer

        Protected Overrides Sub Init(initContext As IInstallerInitializationContext)
            ' The 26-letter name shows truncation: the key is named by its first 19 letters, while
            ' the Name value keeps all 26.
            initContext.AddPlugin("ABCDEFGHIJKLMNOPQRSTUVWXYZ", "Lordalia.Long")
            initContext.AddPlugin("Quiet", "Lordalia.Quiet", InitModes.None)
            initContext.AddToolbar("Bar", "Lordalia.Bar", 120)
            initContext.AddTriggeredScript("Relative", "scripts/run.vbs")
            initContext.AddTriggeredScript("Rooted", RootedScript)
            ' The %VAR% form is expanded at install time, so the caller must set LORDALIA_SCRIPT
            ' before installing.
            initContext.AddTriggeredScript("Expanded", "%LORDALIA_SCRIPT%")
            initContext.AddEnvironmentVariable("LORDALIA_TEST", "1")
        End Sub

        ''' <summary>
        ''' Each Run method builds a fresh Context before raising the event, so parameters such as
        ''' TARGETDIR, ALLUSERS or LogtoConsole never carry over from an earlier phase.
        ''' </summary>
        Public Sub RunInstall(ParamArray args() As String)
            Context = New InstallContext(Nothing, args)
            ' Only OnAfterInstall is raised; the install tests depend on this one event doing the
            ' registry work.
            OnAfterInstall(Nothing)
        End Sub

        Public Sub RunUninstall(ParamArray args() As String)
            Context = New InstallContext(Nothing, args)
            OnBeforeUninstall(Nothing)
        End Sub

        Public Sub RunRollback(ParamArray args() As String)
            Context = New InstallContext(Nothing, args)
            OnAfterRollback(Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' It registers a script but no plug-in, which lets an install succeed when no versions key
    ''' exists.
    ''' </summary>
    Private Class ScriptsOnlyInstaller
        Inherits SetupInstaller
        Protected Overrides Sub Init(initContext As IInstallerInitializationContext)
            initContext.AddTriggeredScript("Relative", "scripts/run.vbs")
        End Sub
    End Class

    Private Class ComInstaller
        Inherits SetupInstaller
        Protected Overrides Sub Init(initContext As IInstallerInitializationContext)
            ' MyBase.Init queues every entry before COM registration is requested, so a clean
            ' Plugins key afterwards shows that the failure came before any write.
            MyBase.Init(initContext)
            initContext.RegisterExeForCom = True
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so calling Dispose
    ''' here also removes anything an aborted earlier run left behind.
    ''' </summary>
    Public Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each hive In {Registry.LocalMachine, Registry.CurrentUser}
            ' Passing False makes a missing key a no-op, so cleanup works whether or not the test
            ' created anything.
            hive.DeleteSubKeyTree(VersionsKey, False)
            hive.DeleteSubKeyTree("Software\Lordalia", False)
        Next
    End Sub

    ''' <summary>
    ''' Plug-in keys are always read from LocalMachine, even after a per-user install; Nothing comes
    ''' back when the key is absent, which the removal asserts rely on.
    ''' </summary>
    Private Shared Function Plugin(version As String, name As String) As RegistryKey
        Return Registry.LocalMachine.OpenSubKey(VersionsKey & version & "\Plugins\" & name)
    End Function

    Private Shared Function Scripts(hive As RegistryKey, version As String) As RegistryKey
        Return hive.OpenSubKey(VersionsKey & version & "\Triggered-Scripts\")
    End Function

    <Fact>
    Public Sub Install_PerMachine_WritesEveryEntryForEachNumericVersion()
        ' A numeric version next to a non-numeric one: only "11.0" should receive entries, and
        ' "Common" must stay without Plugins.
        Registry.LocalMachine.CreateSubKey(VersionsKey & "11.0")
        Registry.LocalMachine.CreateSubKey(VersionsKey & "Common")
        Environment.SetEnvironmentVariable("LORDALIA_SCRIPT", RootedScript)

        Call New SetupInstaller().RunInstall("TARGETDIR=" & TargetDir)

        ' Looked up by the first 19 letters of the long name.
        Dim longPlugin = Plugin("11.0", "ABCDEFGHIJKLMNOPQRS")
        Assert.Equal("ABCDEFGHIJKLMNOPQRSTUVWXYZ", longPlugin.GetValue("Name"))
        Assert.Equal("Lordalia.Long", longPlugin.GetValue("Object"))
        ' A plug-in gets Height 16, Type 1 and Width 0, while the toolbar below gets Type 0 and
        ' the width it was given.
        Assert.Equal(16, longPlugin.GetValue("Height"))
        Assert.Equal(CInt(InitModes.Both), longPlugin.GetValue("InitMode"))
        Assert.Equal(1, longPlugin.GetValue("Type"))
        Assert.Equal(0, longPlugin.GetValue("Width"))
        Assert.Equal(CInt(InitModes.None), Plugin("11.0", "Quiet").GetValue("InitMode"))
        Dim toolbar = Plugin("11.0", "Bar")
        Assert.Equal(0, toolbar.GetValue("Type"))
        Assert.Equal(120, toolbar.GetValue("Width"))
        Assert.Equal(CInt(InitModes.None), toolbar.GetValue("InitMode"))

        Dim scriptsKey = Scripts(Registry.LocalMachine, "11.0")
        ' The relative path is joined to TARGETDIR, but the rooted and expanded paths are kept as
        ' given.
        Assert.Equal(Path.Combine(TargetDir, "scripts", "run.vbs"), scriptsKey.GetValue("Relative"))
        Assert.Equal(RootedScript, scriptsKey.GetValue("Rooted"))
        Assert.Equal(RootedScript, scriptsKey.GetValue("Expanded"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(VersionsKey & "Common\Plugins"))
    End Sub

    <Fact>
    Public Sub Install_PerUser_TakesVersionsFromUserAndPutsScriptsThere()
        ' Only the CurrentUser hive gets a version, so ALLUSERS=0 must take its versions from
        ' there.
        Registry.CurrentUser.CreateSubKey(VersionsKey & "12.0")

        Call New SetupInstaller().RunInstall("TARGETDIR=" & TargetDir, "ALLUSERS=0")

        Assert.Equal("Quiet", Plugin("12.0", "Quiet").GetValue("Name"))
        Assert.NotNull(Scripts(Registry.CurrentUser, "12.0").GetValue("Relative"))
        ' Scripts go only to the user's hive; LocalMachine has no scripts key for that version.
        Assert.Null(Scripts(Registry.LocalMachine, "12.0"))
    End Sub

    <Fact>
    Public Sub Install_WithoutVersionsKey_FailsOnlyWhenPluginsAreDefined()
        ' With no versions key, defined plug-ins make the install throw, but a scripts-only
        ' install neither throws nor creates the versions key.
        Assert.Throws(Of InstallException)(Sub() Call New SetupInstaller().RunInstall("TARGETDIR=" & TargetDir))

        Call New ScriptsOnlyInstaller().RunInstall("TARGETDIR=" & TargetDir)
        Assert.Null(Registry.LocalMachine.OpenSubKey(VersionsKey))
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesEntriesAndLogsEach()
        Registry.LocalMachine.CreateSubKey(VersionsKey & "13.0")
        Dim installer As New SetupInstaller
        installer.RunInstall("TARGETDIR=" & TargetDir)
        Dim log As New StringWriter
        ' LogtoConsole=true sends the log to Console.Out, so it is captured here and restored in
        ' Finally even if an uninstall throws.
        Dim console = System.Console.Out
        System.Console.SetOut(log)
        Try
            installer.RunUninstall("LogtoConsole=true")
            ' The second uninstall finds the entries already gone, which produces the "could not
            ' be unregistered" lines.
            installer.RunUninstall("LogtoConsole=true")
        Finally
            System.Console.SetOut(console)
        End Try

        Assert.Null(Plugin("13.0", "ABCDEFGHIJKLMNOPQRS"))
        Assert.Null(Plugin("13.0", "Bar"))
        ' The scripts key itself remains, holding no values.
        Assert.Empty(Scripts(Registry.LocalMachine, "13.0").GetValueNames)
        Assert.Contains("Plugin 'ABCDEFGHIJKLMNOPQRSTUVWXYZ' successfully unregistered!", log.ToString)
        Assert.Contains("Trigger 'Rooted' successfully unregistered!", log.ToString)
        ' The second uninstall finds nothing left and only logs it.
        Assert.Contains("Plugin 'Bar' could not be unregistered!", log.ToString)
        Assert.Contains("Trigger 'Relative' could not be unregistered!", log.ToString)
    End Sub

    <Fact>
    Public Sub Rollback_UndoesPerMachineInstallOnly()
        Registry.LocalMachine.CreateSubKey(VersionsKey & "14.0")
        Registry.CurrentUser.CreateSubKey(VersionsKey & "15.0")
        Dim installer As New SetupInstaller
        installer.RunInstall("TARGETDIR=" & TargetDir)
        ' Each hive gets its own version, 14.0 for the machine and 15.0 for the user, so the two
        ' installs never share keys.
        installer.RunInstall("TARGETDIR=" & TargetDir, "ALLUSERS=0")

        ' A per-user rollback must leave the per-user plug-in and script in place.
        installer.RunRollback("ALLUSERS=0")
        Assert.NotNull(Plugin("15.0", "Bar"))
        Assert.NotNull(Scripts(Registry.CurrentUser, "15.0").GetValue("Relative"))

        ' With no arguments, the rollback counts as per-machine and removes the 14.0 entries.
        installer.RunRollback()
        Assert.Null(Plugin("14.0", "Bar"))
        Assert.Null(Scripts(Registry.LocalMachine, "14.0").GetValue("Relative"))
    End Sub

    <Fact>
    Public Sub Install_WithComRegistration_FailsBeforeWritingAnything()
        Registry.LocalMachine.CreateSubKey(VersionsKey & "16.0")

        ' ThrowsAny is used because only a failure is required, not a particular exception type.
        Assert.ThrowsAny(Of Exception)(Sub() Call New ComInstaller().RunInstall("TARGETDIR=" & TargetDir))

        Assert.Null(Registry.LocalMachine.OpenSubKey(VersionsKey & "16.0\Plugins"))
    End Sub

End Class
