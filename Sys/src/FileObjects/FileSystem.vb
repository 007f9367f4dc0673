Imports System.Collections.Generic

Namespace Global.dorrador.Sys.FileObjects

    ''' <summary>
    ''' File-system access in the manner the code uses it (folders, files, copy, delete). Paths
    ''' may be written with backslashes; they are turned into the platform's separator.
    ''' </summary>
    Public Class FileSystem

        ''' <summary>
        ''' On a system whose separator is '/', backslashes become slashes, e.g. "docs\a.txt"
        ''' becomes "docs/a.txt"; elsewhere the path is returned as given, and Nothing becomes "".
        ''' </summary>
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
            ' The Folder keeps the converted path, so its Path, Name and listings use platform
            ' separators.
            Return New Folder(gsLocalPath(sPath))
        End Function

        Public Shared Sub CopyFile(ByVal sSource As String, ByVal sTarget As String, Optional ByVal bOverwrite As Boolean = True)
            ' With bOverwrite False, IO.File.Copy throws when the target already exists.
            IO.File.Copy(gsLocalPath(sSource), gsLocalPath(sTarget), bOverwrite)
        End Sub

        ''' <summary>Creates the folder and any missing parent folders.</summary>
        Public Shared Sub CreateFolder(ByVal sPath As String)
            IO.Directory.CreateDirectory(gsLocalPath(sPath))
        End Sub

        ''' <summary>Opens a new text file (UTF-8) for writing; an existing file is replaced when bOverwrite is set.</summary>
        Public Shared Function CreateTextFile(ByVal sPath As String, Optional ByVal bOverwrite As Boolean = True) As FileWriter
            Dim sLocal As String = gsLocalPath(sPath)
            ' The existence check runs only when overwriting is refused; otherwise FileWriter
            ' truncates an existing file.
            If Not bOverwrite AndAlso IO.File.Exists(sLocal) Then Throw New IO.IOException("File exists: " & sPath)
            Return New FileWriter(sLocal)
        End Function

        Public Shared Sub DeleteFile(ByVal sPath As String, Optional ByVal bForce As Boolean = False)
            Dim sLocal As String = gsLocalPath(sPath)
            ' Clearing the attributes first lets bForce delete a read-only file, on which
            ' IO.File.Delete would throw; a missing file is no error for IO.File.Delete.
            If bForce AndAlso IO.File.Exists(sLocal) Then IO.File.SetAttributes(sLocal, IO.FileAttributes.Normal)
            IO.File.Delete(sLocal)
        End Sub

        Public Shared Function GetDirectoryName(ByVal sPath As String) As String
            Return IO.Path.GetDirectoryName(gsLocalPath(sPath))
        End Function

        Public Shared Function GetFile(ByVal sPath As String) As File
            ' The exception carries the path as the caller passed it, not the converted one.
            If Not IO.File.Exists(gsLocalPath(sPath)) Then Throw New IO.FileNotFoundException("File not found", sPath)
            Return New File(gsLocalPath(sPath))
        End Function

        ''' <summary>Opens a text file for reading.</summary>
        Public Shared Function OpenTextFile(ByVal sPath As String) As FileReader
            Return New FileReader(gsLocalPath(sPath))
        End Function

        ''' <summary>Opens a text file for appending (made when missing).</summary>
        Public Shared Function AppendTextFile(ByVal sPath As String) As FileWriter
            ' Append mode keeps existing content and creates the file when missing; the encoding
            ' is UTF-8 without a byte order mark.
            Return New FileWriter(gsLocalPath(sPath), True)
        End Function

        ''' <summary>Opens a new UTF-16 text file for writing.</summary>
        Public Shared Function CreateTextFileUnicode(ByVal sPath As String, Optional ByVal bOverwrite As Boolean = True) As FileWriter
            Dim sLocal As String = gsLocalPath(sPath)
            If Not bOverwrite AndAlso IO.File.Exists(sLocal) Then Throw New IO.IOException("File exists: " & sPath)
            ' UnicodeEncoding is UTF-16 little-endian, and the writer puts its byte order mark at
            ' the start of the file.
            Return New FileWriter(sLocal, False, New Text.UnicodeEncoding())
        End Function

        Public Shared Function gbCreateFolder(ByVal sPath As String) As Boolean
            IO.Directory.CreateDirectory(gsLocalPath(sPath))
            ' Always True; a failure surfaces as an exception from CreateDirectory, not as False.
            Return True
        End Function

        ''' <summary>Deletes a folder, with everything in it when bRecursive is set.</summary>
        Public Shared Function gbDeleteFolder(ByVal sPath As String, Optional ByVal bRecursive As Boolean = False) As Boolean
            Dim sLocal As String = gsLocalPath(sPath)
            ' A missing folder gives False; without bRecursive, a folder that still holds entries
            ' makes Delete throw.
            If Not IO.Directory.Exists(sLocal) Then Return False
            IO.Directory.Delete(sLocal, bRecursive)
            Return True
        End Function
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

        Public ReadOnly Property Name As String
            Get
                ' Trailing separators are trimmed first because GetFileName of "C:\data\" is "";
                ' trimmed, it gives "data".
                Return IO.Path.GetFileName(msPath.TrimEnd("/"c, "\"c))
            End Get
        End Property

        Public ReadOnly Property SubFolders As List(Of Folder)
            Get
                Dim colFolders As New List(Of Folder)
                ' Each read lists the immediate subfolders anew as full paths; nothing is cached.
                For Each sFolder As String In IO.Directory.GetDirectories(msPath)
                    colFolders.Add(New Folder(sFolder))
                Next
                Return colFolders
            End Get
        End Property

        Public ReadOnly Property Files As List(Of File)
            Get
                Dim colFiles As New List(Of File)
                For Each sFile As String In IO.Directory.GetFiles(msPath)
                    ' Like SubFolders, only the folder's direct files are listed, freshly on each
                    ' read.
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

        Public Property bReadOnly As Boolean
            Get
                ' ReadOnly is one bit of the attribute mask, so it is tested and set without
                ' touching the other attributes.
                Return (IO.File.GetAttributes(msPath) And IO.FileAttributes.ReadOnly) <> 0
            End Get
            Set(ByVal bValue As Boolean)
                Dim nAttributes As IO.FileAttributes = IO.File.GetAttributes(msPath)
                If bValue Then nAttributes = nAttributes Or IO.FileAttributes.ReadOnly Else nAttributes = nAttributes And Not IO.FileAttributes.ReadOnly
                IO.File.SetAttributes(msPath, nAttributes)
            End Set
        End Property
    End Class

    ''' <summary>A text file opened for writing by FileSystem.CreateTextFile.</summary>
    Public Class FileWriter
        Private moWriter As IO.StreamWriter

        Public Sub New(ByVal sPath As String)
            ' UTF8Encoding(False) writes no byte order mark.
            moWriter = New IO.StreamWriter(sPath, False, New Text.UTF8Encoding(False))
        End Sub

        Public Sub New(ByVal sPath As String, ByVal bAppend As Boolean, Optional ByVal oEncoding As Text.Encoding = Nothing)
            ' Without an encoding this falls back to the same BOM-less UTF-8 as the one-argument
            ' constructor.
            moWriter = New IO.StreamWriter(sPath, bAppend, If(oEncoding, New Text.UTF8Encoding(False)))
        End Sub

        Public Sub Write(ByVal sText As String)
            moWriter.Write(sText)
        End Sub

        Public Sub WriteLine(ByVal sText As String)
            ' Lines end in CR LF on every platform, not in the platform's own newline.
            moWriter.Write(sText & vbCrLf)
        End Sub

        Public Sub Close()
            If moWriter IsNot Nothing Then moWriter.Close()
            ' Clearing the reference makes a second Close do nothing.
            moWriter = Nothing
        End Sub
    End Class

    ''' <summary>A text file opened for reading by FileSystem.OpenTextFile.</summary>
    Public Class FileReader
        Private moReader As IO.StreamReader

        Public Sub New(ByVal sPath As String)
            ' True lets the reader pick the encoding from a byte order mark, so files from
            ' CreateTextFileUnicode read back correctly; without a mark it reads UTF-8.
            moReader = New IO.StreamReader(sPath, True)
        End Sub

        ''' <summary>The next line; "" at the end of the file.</summary>
        Public Function ReadLine() As String
            Return If(moReader.ReadLine(), "")
        End Function

        Public Function ReadAll() As String
            Return moReader.ReadToEnd()
        End Function

        Public Sub Close()
            If moReader IsNot Nothing Then moReader.Close()
            moReader = Nothing
        End Sub
    End Class

End Namespace
