Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports dorrador.Sys.Data

Namespace Zip

    ''' <summary>ZIP archives of the files in a folder.</summary>
    Public Class ZipFunctions

        ''' <summary>
        ''' Packs the files of sFolder whose names match sFileRegex (case-insensitive) into
        ''' sFolder &amp; sZipName. sBasePath names a folder inside the archive ("" = top level).
        ''' </summary>
        Public Shared Function gbCreateZip(ByVal oClientInfo As ClientInfo, ByVal sBasePath As String, ByVal sFolder As String, _
                ByVal sFileRegex As String, ByVal sZipName As String) As Boolean
            ' The archive is written into the same folder it packs, which is why the loop below
            ' skips a file named sZipName and the archive never packs itself.
            Dim sZipFile As String = Path.Combine(sFolder, sZipName)
            ' An unanchored pattern matches anywhere in the name: "pdf" takes both "a.PDF" and
            ' "pdfnotes.txt", while "\.pdf$" takes only the first. An invalid pattern throws here,
            ' outside the Try, so it reaches the caller rather than oErrors.
            Dim oRegex As New Regex(sFileRegex, RegexOptions.IgnoreCase)

            Try
                ' FileMode.CreateNew below fails if the file already exists, so an older archive
                ' of the same name is removed first.
                If File.Exists(sZipFile) Then File.Delete(sZipFile)
                Using oZip As ZipArchive = New ZipArchive(New FileStream(sZipFile, FileMode.CreateNew), ZipArchiveMode.Create)
                    For Each sFile As String In Directory.GetFiles(sFolder)
                        Dim sName As String = Path.GetFileName(sFile)
                        If sName <> sZipName AndAlso oRegex.IsMatch(sName) Then
                            ' With sBasePath "docs\" and file "a.pdf" the entry becomes
                            ' "docs/a.pdf". Trailing slashes are trimmed so exactly one separator
                            ' joins the two parts.
                            Using oIn As Stream = File.OpenRead(sFile), oOut As Stream = oZip.CreateEntry(If(sBasePath = "", sName, sBasePath.TrimEnd("/"c, "\"c) & "/" & sName)).Open()
                                oIn.CopyTo(oOut)
                            End Using
                        End If
                    Next
                End Using
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen des ZIP-Archivs") & " " & ex.Message)
                Return False
            End Try
        End Function

    End Class

End Namespace
