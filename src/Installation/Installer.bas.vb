' Registers and removes plugins, toolbars, triggered scripts and environment variables during a
' setup's install, uninstall and rollback events. A derived class declares these in Init, which
' the constructor runs against a private context object that every later handler reads. After
' install, the hive is chosen from ALLUSERS, the assembly is registered for COM if requested,
' entries are written under each numeric version subkey, and the environment variables are set.
' Uninstall and rollback undo only the COM and registry parts; environment variables stay in
' place.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports Microsoft.Win32
Imports Lordalia.Interfaces.Utilities.Installation

Namespace Installation
    <ComVisible(False)> <RunInstaller(True)> Public MustInherit Class Installer
        Inherits System.Configuration.Install.Installer
        ''' <summary>
        ''' Set from TARGETDIR in AfterInstall and read only by RegisterTriggers. It stays empty
        ''' when the parameter is absent, and throughout uninstall.
        ''' </summary>
        Dim _targetdir As String = ""

        ''' <summary>
        ''' This path is relative to the chosen hive. Each subkey below it whose name parses as a
        ''' number is treated as one installed version.
        ''' </summary>
        Private Const PluginSubKey As String = "Software\Lordalia\E3.series\"

        Private ReadOnly _initContext As New InstallerInitializationContext

        ''' <summary>
        ''' Init is called from the base constructor, so it runs before the derived class's own
        ''' field initializers and constructor body; derived fields it reads still hold their
        ''' defaults.
        ''' </summary>
        Protected MustOverride Sub Init(ByVal initContext As IInstallerInitializationContext)

        Public Sub New()
            Init(_initContext)
        End Sub

        ''' <summary>
        ''' A missing ALLUSERS parameter counts as all users. An empty value or "0" selects the
        ''' current user, and any other value, such as "1" or "2", selects all users.
        ''' </summary>
        Protected ReadOnly Property AllUsers As Boolean
            Get
                If Context.Parameters.ContainsKey("ALLUSERS") Then
                    Dim allUsersValue As String = Context.Parameters("ALLUSERS")
                    If String.IsNullOrEmpty(allUsersValue) OrElse allUsersValue = "0" Then Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The steps run in order: COM registration, then registry entries, then environment
        ''' variables. The Catch rethrows unchanged, so any failure propagates out of the install.
        ''' </summary>
        Private Sub Install_AfterInstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles MyBase.AfterInstall
            Try
                If Context.Parameters.ContainsKey("TARGETDIR") Then
                    _targetdir = Context.Parameters("TARGETDIR")
                End If
                ' The chosen hive drives version discovery and trigger registration, but
                ' RegisterPlugin always writes to HKLM.
                Dim loRegKey As RegistryKey
                If Not AllUsers Then
                    loRegKey = Registry.CurrentUser
                Else
                    loRegKey = Registry.LocalMachine
                End If

                If _initContext.RegisterExeForCom Then
                    Dim re As New RegistrationServices
                    ' SetCodeBase records the assembly's file location in the registry, so COM can
                    ' load it from the install folder outside the global assembly cache.
                    If Not re.RegisterAssembly(Me.GetType.Assembly, AssemblyRegistrationFlags.SetCodeBase) Then
                        Throw New InstallException("Failed to register for COM")
                    End If
                End If
                RegisterE3Objects(loRegKey)
                AddEnvironmentVariables()
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Uses the Machine target for all-users installs and the User target otherwise. Any
        ''' failure, for example missing rights to the machine environment, is swallowed, and the
        ''' install completes without the variables.
        ''' </summary>
        Private Sub AddEnvironmentVariables()
            Try
                Dim target As EnvironmentVariableTarget
                If AllUsers Then
                    target = EnvironmentVariableTarget.Machine
                Else
                    target = EnvironmentVariableTarget.User
                End If

                For Each envVariable In _initContext.EnvironmentVariables
                    Environment.SetEnvironmentVariable(envVariable.Name, envVariable.Value, target)
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Every plugin, toolbar and script is registered under each version subkey whose name
        ''' parses with NumberStyles.Number in en-GB. For example, "2.5" and "1,000" pass, while
        ''' "Settings" is skipped. If the settings key does not exist, the install fails only when
        ''' plugins or toolbars were declared; scripts alone are skipped silently.
        ''' </summary>
        Private Sub RegisterE3Objects(ByVal regKey As RegistryKey)
            Dim styles = Globalization.NumberStyles.Number
            Dim culture = Globalization.CultureInfo.CreateSpecificCulture("en-GB")
            Dim value As Single = 0

            Dim pluginEntry As Plugin
            Dim toolbarEntry As Toolbar

            Dim versionsKey As RegistryKey = regKey.OpenSubKey(PluginSubKey)
            If versionsKey IsNot Nothing Then
                For Each stringToTest In versionsKey.GetSubKeyNames
                    If Single.TryParse(stringToTest, styles, culture, value) Then
                        For Each pluginEntry In _initContext.Plugins
                            RegisterPlugin(PluginSubKey & stringToTest, pluginEntry)
                        Next
                        For Each toolbarEntry In _initContext.Toolbars
                            RegisterPlugin(PluginSubKey & stringToTest, toolbarEntry)
                        Next
                        RegisterTriggers(PluginSubKey & stringToTest, regKey)
                    End If
                Next
                versionsKey.Close()
            Else
                If _initContext.Plugins.Count > 0 Or _initContext.Toolbars.Count > 0 Then
                    Throw New InstallException("Failed to RegisterE3Objects, the defined Plugins could not be added. This may occure cause you do not have permission to add them, or the setup was run in 'only for user' mode")
                End If
            End If

        End Sub

        ''' <summary>
        ''' The key name uses the same 19-character cut, so a 25-character name is keyed by its
        ''' first 19 characters while the Name value keeps all 25. Any failure, such as missing
        ''' rights to HKLM, becomes an InstallException and stops the install.
        ''' </summary>
        Private Sub RegisterPlugin(ByVal regPath As String, ByVal pluginItem As Plugin)
            Try
                Dim name = ""
                If pluginItem.Name.Length > 19 Then
                    name = pluginItem.Name.Substring(0, 19)
                Else
                    name = pluginItem.Name
                End If
                Dim regKey = Registry.LocalMachine.CreateSubKey(regPath & "\Plugins\" & name)
                regKey.SetValue("Height", 16, RegistryValueKind.DWord)
                regKey.SetValue("Name", pluginItem.Name, RegistryValueKind.String)
                regKey.SetValue("Object", pluginItem.Object, RegistryValueKind.String)
                regKey.SetValue("InitMode", pluginItem.InitMode, RegistryValueKind.DWord)

                ' The comparison is by exact type, so a class derived from Toolbar would take the
                ' Else branch and be written as a plain plugin with width 0.
                If pluginItem.GetType Is GetType(Toolbar) Then
                    Dim toolbarItem = DirectCast(pluginItem, Toolbar)
                    regKey.SetValue("Type", 0, RegistryValueKind.DWord)
                    regKey.SetValue("Width", toolbarItem.Width, RegistryValueKind.DWord)
                Else
                    regKey.SetValue("Type", 1, RegistryValueKind.DWord)
                    regKey.SetValue("Width", 0, RegistryValueKind.DWord)
                End If
                regKey.Close()

            Catch ex As Exception
                Throw New InstallException("Failed to RegisterE3Objects, the defined Plugins could not be added. This may occure cause you do not have permission to add them, or the setup was run in 'only for user' mode")
            End Try
        End Sub

        ''' <summary>
        ''' Each script becomes a value under Triggered-Scripts in the chosen hive, named after the
        ''' script and holding its resolved path; a later script with the same name overwrites it.
        ''' If TARGETDIR was absent, Path.Combine with an empty string returns the path unchanged,
        ''' and GetFullPath then resolves it against the process's current directory.
        ''' </summary>
        Private Sub RegisterTriggers(ByVal regPath As String, ByVal regKey As RegistryKey)
            For Each script In _initContext.TriggeredScripts
                Dim scriptPath As String = script.Path
                ' "%APPDATA%\x.vbs" is expanded first, so it gets no TARGETDIR prefixed once the
                ' variable gives a rooted path.
                scriptPath = Environment.ExpandEnvironmentVariables(scriptPath)
                If Not Path.IsPathRooted(scriptPath) Then
                    ' For example, TARGETDIR "C:\Tools" and "scripts\..\run.vbs" give
                    ' "C:\Tools\run.vbs".
                    scriptPath = Path.Combine(_targetdir, scriptPath)
                    scriptPath = Path.GetFullPath(scriptPath)
                End If

                Dim scriptsKey As RegistryKey = regKey.CreateSubKey(regPath & "\Triggered-Scripts\")
                scriptsKey.SetValue(script.Name, scriptPath)
                scriptsKey.Close()
            Next
        End Sub

        ''' <summary>
        ''' Only a failed COM unregistration reaches this Catch and becomes an InstallException.
        ''' Registry cleanup reports its own errors without failing the uninstall.
        ''' </summary>
        Private Sub Install_BeforeUninstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles MyBase.BeforeUninstall
            Try
                UninstallEx()
            Catch ex As Exception
                Throw New InstallException("CustomAction::BeforeUninstall", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Mirrors the install: the same hive choice from ALLUSERS, COM unregistration only when
        ''' Init requested it, then removal of the registry entries.
        ''' </summary>
        Private Sub UninstallEx()
            Dim loRegKey As RegistryKey
            If Not AllUsers Then
                loRegKey = Registry.CurrentUser
            Else
                loRegKey = Registry.LocalMachine
            End If

            If _initContext.RegisterExeForCom Then
                Dim re As New RegistrationServices
                If Not re.UnregisterAssembly(Me.GetType.Assembly) Then
                    Throw New InstallException("Failed to unregister for COM")
                End If
            End If

            UnRegisterE3Objects(loRegKey)
        End Sub

        ''' <summary>
        ''' Uses the same version discovery as registration, so entries are removed only from
        ''' versions that are still present. Any exception is shown in a message box and swallowed,
        ''' and the uninstall continues.
        ''' </summary>
        Private Sub UnRegisterE3Objects(ByVal regKey As RegistryKey)
            Try
                Dim styles = Globalization.NumberStyles.Number
                Dim culture = Globalization.CultureInfo.CreateSpecificCulture("en-GB")
                Dim value As Single = 0

                Dim pluginEntry As Plugin
                Dim toolbarEntry As Toolbar

                Dim versionsKey As RegistryKey = regKey.OpenSubKey(PluginSubKey)
                If versionsKey IsNot Nothing Then
                    For Each stringToTest In versionsKey.GetSubKeyNames
                        If Single.TryParse(stringToTest, styles, culture, value) Then
                            For Each pluginEntry In _initContext.Plugins
                                UnRegisterPlugin(PluginSubKey & stringToTest, pluginEntry)
                            Next
                            For Each toolbarEntry In _initContext.Toolbars
                                UnRegisterPlugin(PluginSubKey & stringToTest, toolbarEntry)
                            Next
                            UnRegisterTriggers(PluginSubKey & stringToTest, regKey)
                        End If
                    Next
                    versionsKey.Close()
                End If

            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Uses the same 19-character cut as RegisterPlugin, so it deletes the key that was
        ''' created. A missing key or missing HKLM rights only logs a message.
        ''' </summary>
        Private Sub UnRegisterPlugin(ByVal regPath As String, ByVal pluginItem As Plugin)
            Try
                Dim name = ""
                If pluginItem.Name.Length > 19 Then
                    name = pluginItem.Name.Substring(0, 19)
                Else
                    name = pluginItem.Name
                End If
                Registry.LocalMachine.DeleteSubKeyTree(regPath & "\Plugins\" & name)
                Context.LogMessage("Plugin '" & pluginItem.Name & "' successfully unregistered!")
            Catch ex As Exception
                Context.LogMessage("Plugin '" & pluginItem.Name & "' could not be unregistered! Maybe the user has no permision to write to HKLM!")
            End Try
        End Sub

        ''' <summary>
        ''' Deletes only the values named after this installer's scripts and leaves the
        ''' Triggered-Scripts key and other values in place. A value that is not found is logged,
        ''' not thrown.
        ''' </summary>
        Private Sub UnRegisterTriggers(ByVal regPath As String, ByVal regKey As RegistryKey)
            For Each script In _initContext.TriggeredScripts
                Dim scriptsKey As RegistryKey = regKey.OpenSubKey(regPath & "\Triggered-Scripts\", True)
                If scriptsKey IsNot Nothing Then
                    Try
                        scriptsKey.DeleteValue(script.Name)
                        Context.LogMessage("Trigger '" & script.Name & "' successfully unregistered!")
                    Catch ex As Exception
                        Context.LogMessage("Trigger '" & script.Name & "' could not be unregistered!")
                    End Try
                    scriptsKey.Close()

                End If
            Next
        End Sub

        ''' <summary>
        ''' Cleanup on rollback happens only for all-users installs; a per-user rollback leaves
        ''' whatever was written.
        ''' </summary>
        Private Sub Install_AfterRollback(ByVal sender As Object, ByVal e As InstallEventArgs) Handles MyBase.AfterRollback
            Try
                If AllUsers Then
                    UninstallEx()
                End If
            Catch ex As Exception
                Throw New InstallException("CustomAction::AfterRollback", ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Holds what Init declares. The handlers read the lists in insertion order, and duplicates are
    ''' kept.
    ''' </summary>
    Friend Class InstallerInitializationContext
        Implements IInstallerInitializationContext

        Friend Property Toolbars As New List(Of Toolbar)
        Friend Property Plugins As New List(Of Plugin)
        Friend Property TriggeredScripts As New List(Of TriggeredScript)
        Friend Property EnvironmentVariables As New List(Of EnvironmentVariable)
        Public Property RegisterExeForCom As Boolean = False Implements IInstallerInitializationContext.RegisterExeForCom

        ''' <summary>
        ''' Without an explicit mode, toolbars default to InitModes.None, while plugins default to
        ''' InitModes.Both.
        ''' </summary>
        Public Sub AddToolbar(name As String, [object] As String, width As Integer) Implements IInstallerInitializationContext.AddToolbar
            Toolbars.Add(New Toolbar(name, [object], width, InitModes.None))
        End Sub

        Public Sub AddToolbar(name As String, [object] As String, width As Integer, initMode As InitModes) Implements IInstallerInitializationContext.AddToolbar
            Toolbars.Add(New Toolbar(name, [object], width, initMode))
        End Sub

        Public Sub AddPlugin(name As String, [object] As String) Implements IInstallerInitializationContext.AddPlugin
            Plugins.Add(New Plugin(name, [object], InitModes.Both))
        End Sub

        Public Sub AddPlugin(name As String, [object] As String, initMode As InitModes) Implements IInstallerInitializationContext.AddPlugin
            Plugins.Add(New Plugin(name, [object], initMode))
        End Sub

        Public Sub AddTriggeredScript(name As String, path As String) Implements IInstallerInitializationContext.AddTriggeredScript
            TriggeredScripts.Add(New TriggeredScript(name, path))
        End Sub

        Public Sub AddEnvironmentVariable(name As String, value As String) Implements IInstallerInitializationContext.AddEnvironmentVariable
            EnvironmentVariables.Add(New EnvironmentVariable(name, value))
        End Sub
    End Class

End Namespace
