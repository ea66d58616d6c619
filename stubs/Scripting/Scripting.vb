' Stand-in for the Windows Scripting Runtime (scrrun.dll), created by ProgId: only the members
' that Prisalia calls, on .NET's own collections and file system.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    ' Keys compare as text, case-sensitive, as the default binary compare mode does.
    <ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Private ReadOnly entries As New Dictionary(Of Object, Object)

        Public Function Exists(ByVal key As Object) As Boolean
            Return entries.ContainsKey(key)
        End Function

        Public Sub Add(ByVal key As Object, ByVal value As Object)
            entries.Add(key, value)
        End Sub

        Default Public Property Item(ByVal key As Object) As Object
            Get
                ' Reading a key that isn't there gives Nothing and adds nothing in this stub,
                ' unlike the Scripting Runtime's Dictionary, which adds the key with an empty
                ' item.
                Dim value As Object = Nothing
                entries.TryGetValue(key, value)
                Return value
            End Get
            Set(ByVal value As Object)
                entries(key) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return entries.Count
            End Get
        End Property
    End Class

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(ByVal path As String) As Boolean
            Return System.IO.File.Exists(path)
        End Function

        Public Function GetFile(ByVal path As String) As File
            If Not System.IO.File.Exists(path) Then Throw New FileNotFoundException("File not found", path)
            Return New File(New FileInfo(path))
        End Function

        Public Function GetFolder(ByVal path As String) As Folder
            If Not System.IO.Directory.Exists(path) Then Throw New DirectoryNotFoundException(path)
            Return New Folder(New DirectoryInfo(path))
        End Function
    End Class

    Public Class File
        Private ReadOnly info As FileInfo

        Public Sub New(ByVal info As FileInfo)
            Me.info = info
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return info.Name
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return info.FullName
            End Get
        End Property

        Public ReadOnly Property DateLastModified As Date
            Get
                Return info.LastWriteTime
            End Get
        End Property
    End Class

    Public Class Folder
        Private ReadOnly info As DirectoryInfo

        Public Sub New(ByVal info As DirectoryInfo)
            Me.info = info
        End Sub

        Public ReadOnly Property Files As List(Of File)
            Get
                Return info.GetFiles().Select(Function(f) New File(f)).ToList()
            End Get
        End Property
    End Class

End Namespace
