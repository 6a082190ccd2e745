Imports System.ComponentModel
Imports System.Configuration.Install
Imports Lordalia.Interfaces.Utilities.Installation
Imports Lordalia.Utilities.Assembly
Imports Lordalia.Utilities.TranslatableE3Texts

''' <summary>
''' What a setup project writes: an installer that names its plug-ins, toolbar, script and variable.
''' </summary>
<RunInstaller(True)> Public Class ExampleInstaller
    Inherits Lordalia.Utilities.Installation.Installer

    Protected Overrides Sub Init(initContext As IInstallerInitializationContext)
        initContext.AddPlugin("Lordalia Example Wiring Plugin", "Lordalia.Example.WiringPlugin")
        initContext.AddPlugin("Example Reports", "Lordalia.Example.Reports", InitModes.None)
        initContext.AddToolbar("Example Toolbar", "Lordalia.Example.Toolbar", 240)
        initContext.AddTriggeredScript("ExampleOnSave", "scripts/on-save.vbs")
        initContext.AddEnvironmentVariable("LORDALIA_EXAMPLE", "1")
    End Sub

    ''' <summary>
    ''' Stands in for Windows Installer, which on Windows gives the installer its Context and raises
    ''' its events; Mono has no such host.
    ''' </summary>
    Public Shared Function Main(args() As String) As Integer
        ' Only these three words start an installer phase; parse and path are checked after them,
        ' so a missing or unknown first word falls through to the usage text.
        Dim phases = {"install", "uninstall", "rollback"}
        If args.Length >= 1 AndAlso phases.Contains(args(0)) Then
            Dim installer As New ExampleInstaller
            ' InstallContext parses the remaining NAME=value arguments into its Parameters, where
            ' the installer finds settings such as TARGETDIR and ALLUSERS; Nothing as the log path
            ' means no log file is written.
            installer.Context = New InstallContext(Nothing, args.Skip(1).ToArray)
            Try
                Select Case args(0)
                    Case "install"
                        ' Each phase raises its Before event and then its After event, as the host
                        ' would, with Nothing as the saved state; an exception from either prints
                        ' its message and ends with exit code 1.
                        installer.OnBeforeInstall(Nothing)
                        installer.OnAfterInstall(Nothing)
                    Case "uninstall"
                        installer.OnBeforeUninstall(Nothing)
                        installer.OnAfterUninstall(Nothing)
                    Case "rollback"
                        installer.OnBeforeRollback(Nothing)
                        installer.OnAfterRollback(Nothing)
                End Select
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return 1
            End Try
        ElseIf args.Length = 2 AndAlso args(0) = "parse" Then
            Dim parser As New Parser
            parser.Parse(args(1))
            Console.WriteLine(parser.FormatText)
            For Each translatableText In parser.TranslatableTexts
                ' Prints each reference's type, value and project languages, in the same order as
                ' the numbered format items in FormatText.
                Console.WriteLine("{0} {1} {2}", translatableText.GetType.Name, translatableText.Value, translatableText.ProjectLanguages)
            Next
            ' ToString writes the references back into the text, so for input such as "Pump
            ' &#42;/3" this line repeats the input.
            Console.WriteLine(parser.ToString)
        ElseIf args.Length = 2 AndAlso args(0) = "path" Then
            ' A relative path comes back combined with the folder of the library assembly, and a
            ' rooted one comes back unchanged.
            Console.WriteLine(Functions.GetDissolvedPath(args(1)))
        Else
            Console.WriteLine("Usage: Example install|uninstall|rollback [NAME=value ...]")
            Console.WriteLine("       Example parse TEXT")
            Console.WriteLine("       Example path PATH")
            Return 1
        End If
        ' Every successful branch returns zero, and usage or installer failure returns one.
        Return 0
    End Function
End Class
