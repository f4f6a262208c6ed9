' Stand-in for the PriraTo library's type extension, which is not available here.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace PriraTo

    Public Module TypeExtensions

        ''' <summary>
        ''' Loads the .NET assemblies in the folder, skipping other files, and returns the classes
        ''' derived from BaseType; ExcludeAbstract leaves out abstract classes.
        ''' </summary>
        <Extension>
        Public Function FindImplementingTypes(ByVal BaseType As Type, ByVal Folder As DirectoryInfo, ByVal ExcludeAbstract As Boolean) As List(Of Type)
            Dim Found As New List(Of Type)
            For Each File As FileInfo In Folder.GetFiles("*.dll").Concat(Folder.GetFiles("*.exe"))
                Dim Types As Type()
                Try
                    Types = Assembly.LoadFrom(File.FullName).GetTypes()
                Catch ex As ReflectionTypeLoadException
                    Types = ex.Types
                Catch ex As Exception
                    Continue For ' not a .NET assembly
                End Try
                For Each T As Type In Types
                    If T IsNot Nothing AndAlso T.IsClass AndAlso T.IsSubclassOf(BaseType) AndAlso Not (ExcludeAbstract AndAlso T.IsAbstract) AndAlso Not Found.Contains(T) Then Found.Add(T)
                Next
            Next
            Return Found
        End Function

    End Module

End Namespace
