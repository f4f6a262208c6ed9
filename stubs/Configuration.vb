' Stand-in for the installed mail server's configuration and registry access, which are not
' available here: both folders lie under one data folder named by CYLATIA_ROOT.
Imports System.IO

Namespace CylaTia.Administration

    Public Module modConfig

        Private Function GetDataDirectory(ByVal Name As String) As String
            Dim Root As String = Environment.GetEnvironmentVariable("CYLATIA_ROOT")
            If String.IsNullOrEmpty(Root) Then Root = Path.Combine(Environment.CurrentDirectory, "CylaTiaData")
            Dim Folder As String = Path.Combine(Root, Name)
            Directory.CreateDirectory(Folder)
            Return Folder
        End Function

        ''' <summary>
        ''' The configuration folder, or the named folder inside it. As on an installed server, it
        ''' holds the Migrate folder where the migration service writes its log.
        ''' </summary>
        Public Function GetMailConfigDirectory(ByVal Name As String) As String
            Dim Folder As String = GetDataDirectory(Path.Combine("Config", Name))
            Directory.CreateDirectory(Path.Combine(GetDataDirectory("Config"), "Migrate"))
            Return Folder
        End Function

        Public Function GetMailRoot() As String
            Return GetDataDirectory("Mail")
        End Function

    End Module

End Namespace

Namespace CylaTia

    Public Class CylaTiaRegistry

        ''' <summary>
        ''' Reads Name under HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\Key, or gives DefaultValue.
        ''' </summary>
        Public Shared Function GetValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
            Dim Value As Object = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\" & Key, Name, DefaultValue)
            Return If(Value, DefaultValue)
        End Function

    End Class

End Namespace
