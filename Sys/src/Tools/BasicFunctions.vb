Imports System.IO
Imports System.Reflection

Namespace Global.dorrador.Sys.Tools

    ''' <summary>Basic helpers: creating a class of the program by name, the application's event log.</summary>
    Public Module BasicFunctions

        Private ReadOnly moTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly moLogLock As New Object

        ''' <summary>Like VB's UBound: the last index of the array's dimension lRank.</summary>
        Public Function UBound(ByVal aArray As Array, Optional ByVal lRank As Integer = 1) As Integer
            Return aArray.GetUpperBound(lRank - 1)
        End Function

        ''' <summary>Like VB's IIf: bTrue's value when the condition holds, else bFalse's (both are evaluated).</summary>
        Public Function IIf(ByVal bCondition As Boolean, ByVal vntTrue As Object, ByVal vntFalse As Object) As Object
            If bCondition Then Return vntTrue
            Return vntFalse
        End Function

        ''' <summary>
        ''' Makes an object of the class sClassName (full name) from the assembly sAssemblyName. The stored assembly
        ''' name may be an old one: then the program's assemblies (loaded ones, then the DLLs beside this one and in
        ''' bin) are searched for the full class name. With one argument it is the class name. Nothing if not found.
        ''' </summary>
        Public Function CreateObject(ByVal sAssemblyName As String, Optional ByVal sClassName As String = "") As Object
            If sClassName Is Nothing OrElse sClassName = "" Then sClassName = sAssemblyName
            Dim oType As Type = goFindType(sAssemblyName, sClassName)
            If oType Is Nothing Then Return Nothing
            Return Activator.CreateInstance(oType)
        End Function

        ''' <summary>The type of a class by assembly and full name (see CreateObject); Nothing if not found.</summary>
        Public Function goFindType(ByVal sAssemblyName As String, ByVal sClassName As String) As Type
            Dim oType As Type = Nothing
            Dim sKey As String = sAssemblyName & "|" & sClassName
            SyncLock moTypes
                If moTypes.TryGetValue(sKey, oType) Then Return oType
            End SyncLock
            Try
                If sAssemblyName IsNot Nothing AndAlso sAssemblyName <> "" AndAlso sAssemblyName <> sClassName Then
                    oType = Assembly.Load(sAssemblyName).GetType(sClassName, False, True)
                End If
            Catch ex As Exception
                oType = Nothing
            End Try
            If oType Is Nothing Then oType = moSearchLoaded(sClassName)
            If oType Is Nothing Then
                For Each sFile As String In mcolProgramDlls()
                    Try
                        Dim sName As String = AssemblyName.GetAssemblyName(sFile).Name
                        If AppDomain.CurrentDomain.GetAssemblies().Any(Function(a) a.GetName().Name = sName) Then Continue For
                        oType = Assembly.Load(AssemblyName.GetAssemblyName(sFile)).GetType(sClassName, False, True)
                    Catch ex As Exception
                        oType = Nothing
                    End Try
                    If oType IsNot Nothing Then Exit For
                Next
            End If
            If oType IsNot Nothing Then
                SyncLock moTypes
                    moTypes(sKey) = oType
                End SyncLock
            End If
            Return oType
        End Function

        Private Function moSearchLoaded(ByVal sClassName As String) As Type
            For Each oAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim oType As Type = Nothing
                Try
                    oType = oAssembly.GetType(sClassName, False, True)
                Catch ex As Exception
                End Try
                If oType IsNot Nothing Then Return oType
            Next
            Return Nothing
        End Function

        Private Function mcolProgramDlls() As List(Of String)
            Dim colFolders As New List(Of String)
            colFolders.Add(AppDomain.CurrentDomain.BaseDirectory)
            colFolders.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin"))
            Try
                colFolders.Add(Path.GetDirectoryName(New Uri(GetType(BasicFunctions).Assembly.CodeBase).LocalPath))
            Catch ex As Exception
            End Try
            Dim colFiles As New List(Of String)
            For Each sFolder As String In colFolders
                If Directory.Exists(sFolder) Then colFiles.AddRange(Directory.GetFiles(sFolder, "*.dll"))
            Next
            Return colFiles
        End Function

        ''' <summary>Path of the application's event log file (appSettings "LogFile", else dorrador.log in the temp folder).</summary>
        Public Function gsLogFile() As String
            Dim sFile As String = Global.System.Configuration.ConfigurationManager.AppSettings("LogFile")
            If sFile Is Nothing OrElse sFile = "" Then sFile = Path.Combine(Path.GetTempPath(), "dorrador.log")
            Return sFile
        End Function

        ''' <summary>Writes a line to the application's event log (time, source, type, id, text).</summary>
        Public Sub LogSysEvent(ByVal sMessage As String, Optional ByVal sSource As String = "dorrador", Optional ByVal lEventType As Integer = 0, Optional ByVal lEventID As Integer = 0)
            Dim sLine As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & sSource & vbTab & lEventType & vbTab & lEventID & vbTab & sMessage
            Global.System.Diagnostics.Trace.WriteLine(sLine)
            Try
                SyncLock moLogLock
                    File.AppendAllText(gsLogFile(), sLine & Environment.NewLine)
                End SyncLock
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        ''' <summary>Kind of an event log entry (the code spells each kind in several ways).</summary>
        Public Enum wfEnumEventLogEntryTypes
            wfError = 1
            wfEventLogEntryTypeError = 1
            wfEventTypeError = 1
            wfWarning = 2
            wfInformation = 4
            wfEventTypeAuditFailure = 16
        End Enum

        ''' <summary>A random password of lLength letters and digits (without the easily confused 0, O, 1, l, I).</summary>
        Public Function gsCreatePassword(Optional ByVal lLength As Integer = 6) As String
            Const sChars As String = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"
            Dim abRandom(Math.Max(lLength, 1) - 1) As Byte
            Using oRng As New Global.System.Security.Cryptography.RNGCryptoServiceProvider
                oRng.GetBytes(abRandom)
            End Using
            Dim oResult As New Global.System.Text.StringBuilder
            For i As Integer = 0 To lLength - 1
                oResult.Append(sChars(abRandom(i) Mod sChars.Length))
            Next
            Return oResult.ToString()
        End Function

        ''' <summary>True when the text is a plausible mail address (name@domain.tld).</summary>
        Public Function gbCheckEmailAdress(ByVal sAddress As String) As Boolean
            If String.IsNullOrEmpty(sAddress) Then Return False
            Return Global.System.Text.RegularExpressions.Regex.IsMatch(sAddress.Trim(), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
        End Function

        ''' <summary>Checks a text against a format: KEY = letters, digits, "_", "-" and "." only; NUMBER = digits only.</summary>
        Public Function gbCheckFormat(ByVal sFormat As String, ByVal sText As String) As Boolean
            If sText Is Nothing Then Return False
            Select Case UCase(sFormat)
                Case "KEY"
                    Return Global.System.Text.RegularExpressions.Regex.IsMatch(sText, "^[A-Za-z0-9_\-\.]*$")
                Case "NUMBER"
                    Return Global.System.Text.RegularExpressions.Regex.IsMatch(sText, "^[0-9]*$")
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>True for Nothing and database NULL.</summary>
        Public Function IsNull(ByVal vntValue As Object) As Boolean
            Return vntValue Is Nothing OrElse TypeOf vntValue Is DBNull
        End Function


        Private Function moCipher(ByVal sKey As String) As Global.System.Security.Cryptography.Aes
            Dim oAes As Global.System.Security.Cryptography.Aes = Global.System.Security.Cryptography.Aes.Create()
            Using oSha As Global.System.Security.Cryptography.SHA256 = Global.System.Security.Cryptography.SHA256.Create()
                Dim abHash As Byte() = oSha.ComputeHash(Global.System.Text.Encoding.UTF8.GetBytes(If(sKey, "")))
                oAes.Key = abHash
                oAes.IV = abHash.Take(16).ToArray()
            End Using
            Return oAes
        End Function

        ''' <summary>Encrypts a text with a key (AES); the result is URL-safe base64 (-, _ and no padding).</summary>
        Public Function gsEncrypt(ByVal sText As String, ByVal sKey As String) As String
            Using oAes As Global.System.Security.Cryptography.Aes = moCipher(sKey)
                Dim abPlain As Byte() = Global.System.Text.Encoding.UTF8.GetBytes(If(sText, ""))
                Dim abCipher As Byte() = oAes.CreateEncryptor().TransformFinalBlock(abPlain, 0, abPlain.Length)
                Return Convert.ToBase64String(abCipher).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Using
        End Function

        ''' <summary>The text of gsEncrypt with the same key; "" when the cipher is not one.</summary>
        Public Function gsDecrypt(ByVal sCipher As String, ByVal sKey As String) As String
            Try
                Dim sBase64 As String = If(sCipher, "").Replace("-"c, "+"c).Replace("_"c, "/"c)
                If sBase64 = "" Then Return ""
                sBase64 &= New String("="c, (4 - sBase64.Length Mod 4) Mod 4)
                Dim abCipher As Byte() = Convert.FromBase64String(sBase64)
                Using oAes As Global.System.Security.Cryptography.Aes = moCipher(sKey)
                    Return Global.System.Text.Encoding.UTF8.GetString(oAes.CreateDecryptor().TransformFinalBlock(abCipher, 0, abCipher.Length))
                End Using
            Catch
                Return ""
            End Try
        End Function

    End Module

End Namespace
