Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' Creates the databases that are missing, from the shipped scripts (folder sql beside the program's
    ''' assemblies): the system database from system.sql and system.*.sql, then every customer database named in
    ''' its tsDatabases from customer.sql and customer.*.sql, each set of files in name order. Batches in a file
    ''' are split at lines holding only GO.
    ''' </summary>
    Public Class DatabaseSetup

        ''' <summary>The folder of the shipped scripts: sql beside dorrador.Sys.dll (or the application's bin).</summary>
        Public Shared Function gsDefaultScriptFolder() As String
            Dim colCandidates As New List(Of String)
            Try
                colCandidates.Add(Path.Combine(Path.GetDirectoryName(New Uri(GetType(DatabaseSetup).Assembly.CodeBase).LocalPath), "sql"))
            Catch ex As Exception
            End Try
            colCandidates.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql"))
            colCandidates.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin", "sql"))
            For Each sFolder As String In colCandidates
                If File.Exists(Path.Combine(sFolder, "system.sql")) Then Return sFolder
            Next
            Return colCandidates(0)
        End Function

        ''' <summary>Makes sure the system and the customer databases exist, and each customer database's upload
        ''' folders (by name and by folder name) below sUploadFolder (default: CustomUpload of the web application);
        ''' True when all scripts ran.</summary>
        Public Shared Function gbEnsureDatabases(Optional ByVal sScriptFolder As String = "", Optional ByVal sUploadFolder As String = "") As Boolean
            If sScriptFolder Is Nothing OrElse sScriptFolder = "" Then sScriptFolder = gsDefaultScriptFolder()
            Dim sSystem As String = DataConn.gsSystemDatabase
            If Not gbDatabaseExists(sSystem) Then mCreate(sSystem, sScriptFolder, "system")
            Dim colCustomers As New List(Of String)
            Using oConn As New SqlConnection(DataConn.gsGetConnectionString(sSystem))
                oConn.Open()
                Using oCmd As New SqlCommand("SELECT DatabaseName FROM tsDatabases", oConn)
                    Using oReader As SqlDataReader = oCmd.ExecuteReader()
                        Do While oReader.Read()
                            If Not oReader.IsDBNull(0) Then colCustomers.Add(oReader.GetString(0))
                        Loop
                    End Using
                End Using
            End Using
            If sUploadFolder = "" AndAlso System.Web.HttpRuntime.AppDomainAppPath IsNot Nothing Then sUploadFolder = Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "CustomUpload")
            For Each sDatabase As String In colCustomers
                If Not gbDatabaseExists(sDatabase) Then mCreate(sDatabase, sScriptFolder, "customer")
                If sUploadFolder <> "" Then
                    Directory.CreateDirectory(Path.Combine(sUploadFolder, sDatabase))
                    Directory.CreateDirectory(Path.Combine(sUploadFolder, Tools.StringFunctions.gsEncryptString(sDatabase)))
                End If
            Next
            Return True
        End Function

        Public Shared Function gbDatabaseExists(ByVal sDatabase As String) As Boolean
            Using oConn As New SqlConnection(DataConn.gsGetConnectionString("master"))
                oConn.Open()
                Using oCmd As New SqlCommand("SELECT name FROM master..sysdatabases WHERE name=@p0", oConn)
                    oCmd.Parameters.AddWithValue("@p0", sDatabase)
                    Using oReader As SqlDataReader = oCmd.ExecuteReader()
                        Return oReader.Read()
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>The script files of a kind (system / customer) in the order they run.</summary>
        Public Shared Function gasScriptFiles(ByVal sScriptFolder As String, ByVal sKind As String) As List(Of String)
            Dim colFiles As New List(Of String)
            colFiles.Add(Path.Combine(sScriptFolder, sKind & ".sql"))
            Dim asMore As String() = Directory.GetFiles(sScriptFolder, sKind & ".*.sql")
            Array.Sort(asMore, StringComparer.Ordinal)
            colFiles.AddRange(asMore)
            Return colFiles
        End Function

        Private Shared Sub mCreate(ByVal sDatabase As String, ByVal sScriptFolder As String, ByVal sKind As String)
            Using oConn As New SqlConnection(DataConn.gsGetConnectionString("master"))
                oConn.Open()
                Using oCmd As New SqlCommand("CREATE DATABASE [" & sDatabase.Replace("]", "]]") & "]", oConn)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
            Using oConn As New SqlConnection(DataConn.gsGetConnectionString(sDatabase))
                oConn.Open()
                For Each sFile As String In gasScriptFiles(sScriptFolder, sKind)
                    For Each sBatch As String In Regex.Split(File.ReadAllText(sFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        If Regex.Replace(sBatch, "--[^\n]*", "").Trim() = "" Then Continue For
                        Using oCmd As New SqlCommand(sBatch, oConn)
                            Try
                                oCmd.ExecuteNonQuery()
                            Catch ex As SqlException
                                Throw New DataException(Path.GetFileName(sFile) & ": " & ex.Message, ex)
                            End Try
                        End Using
                    Next
                Next
            End Using
        End Sub

    End Class

End Namespace
