Imports System.Collections.Generic

Namespace Global.dorrador.Sys.FileObjects

    ''' <summary>
    ''' File-system access in the manner the code uses it (folders, files, copy, delete). Paths
    ''' may be written with backslashes; they are turned into the platform's separator.
    ''' </summary>
    Public Class FileSystem

        Public Shared Function gsLocalPath(ByVal sPath As String) As String
            If sPath Is Nothing Then Return ""
            If IO.Path.DirectorySeparatorChar = "/"c Then Return sPath.Replace("\"c, "/"c)
            Return sPath
        End Function

        Public Shared Function FileExists(ByVal sPath As String) As Boolean
            Return IO.File.Exists(gsLocalPath(sPath))
        End Function

        Public Shared Function FolderExists(ByVal sPath As String) As Boolean
            Return IO.Directory.Exists(gsLocalPath(sPath))
        End Function

        ''' <summary>The folder, or Nothing when it does not exist.</summary>
        Public Shared Function GetFolder(ByVal sPath As String) As Folder
            If Not FolderExists(sPath) Then Return Nothing
            Return New Folder(gsLocalPath(sPath))
        End Function

        Public Shared Sub CopyFile(ByVal sSource As String, ByVal sTarget As String, Optional ByVal bOverwrite As Boolean = True)
            IO.File.Copy(gsLocalPath(sSource), gsLocalPath(sTarget), bOverwrite)
        End Sub

        ''' <summary>Creates the folder and any missing parent folders.</summary>
        Public Shared Sub CreateFolder(ByVal sPath As String)
            IO.Directory.CreateDirectory(gsLocalPath(sPath))
        End Sub

        ''' <summary>Opens a new text file (UTF-8) for writing; an existing file is replaced when bOverwrite is set.</summary>
        Public Shared Function CreateTextFile(ByVal sPath As String, Optional ByVal bOverwrite As Boolean = True) As FileWriter
            Dim sLocal As String = gsLocalPath(sPath)
            If Not bOverwrite AndAlso IO.File.Exists(sLocal) Then Throw New IO.IOException("File exists: " & sPath)
            Return New FileWriter(sLocal)
        End Function

        Public Shared Sub DeleteFile(ByVal sPath As String, Optional ByVal bForce As Boolean = False)
            Dim sLocal As String = gsLocalPath(sPath)
            If bForce AndAlso IO.File.Exists(sLocal) Then IO.File.SetAttributes(sLocal, IO.FileAttributes.Normal)
            IO.File.Delete(sLocal)
        End Sub
    End Class

    Public Class Folder
        Private msPath As String

        Public Sub New(ByVal sPath As String)
            msPath = sPath
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return msPath
            End Get
        End Property

        Public ReadOnly Property Files As List(Of File)
            Get
                Dim colFiles As New List(Of File)
                For Each sFile As String In IO.Directory.GetFiles(msPath)
                    colFiles.Add(New File(sFile))
                Next
                Return colFiles
            End Get
        End Property
    End Class

    Public Class File
        Private msPath As String

        Public Sub New(ByVal sPath As String)
            msPath = sPath
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(msPath)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return msPath
            End Get
        End Property
    End Class

    ''' <summary>A text file opened for writing by FileSystem.CreateTextFile.</summary>
    Public Class FileWriter
        Private moWriter As IO.StreamWriter

        Public Sub New(ByVal sPath As String)
            moWriter = New IO.StreamWriter(sPath, False, New Text.UTF8Encoding(False))
        End Sub

        Public Sub Write(ByVal sText As String)
            moWriter.Write(sText)
        End Sub

        Public Sub Close()
            If moWriter IsNot Nothing Then moWriter.Close()
            moWriter = Nothing
        End Sub
    End Class

End Namespace
