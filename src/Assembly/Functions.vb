' Resolves file-system paths against the folder that holds the calling assembly, so relative paths
' do not depend on the process's current directory.
Imports System.IO
Imports System.Reflection

Namespace Assembly
    Public Class Functions
        Public Shared Function GetInstallationPath() As String
            Dim location As String = System.Reflection.Assembly.GetCallingAssembly.Location
            Return IO.Path.GetDirectoryName(location)
        End Function

        ''' <summary>
        ''' For example, "..\cfg\a.xml" with an installation path of "C:\App\bin" becomes
        ''' "C:\App\cfg\a.xml"; rooted paths are only normalized.
        ''' </summary>
        Public Shared Function GetDissolvedPath(path As String) As String
            If path Is Nothing Then
                Throw New ArgumentNullException("path")
            End If
            If Not IO.Path.IsPathRooted(path) Then
                path = IO.Path.Combine(GetInstallationPath, path)
            End If
            Return IO.Path.GetFullPath(path)
        End Function
    End Class
End Namespace
