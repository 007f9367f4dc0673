' Stand-in replacing SQL Server for this program: TDS 7.4 token writing and reading helpers.
Imports System.IO
Imports System.Text

' Builds the token stream of one reply; remembers where each DONE token's status sits so that all
' but the last one can get the "more" bit.
Friend Class TdsWriter

    Public Shared ReadOnly gabCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private moStream As New MemoryStream()
    Private mcDoneOffsets As New List(Of Integer)

    Public Sub B(ByVal l As Integer)
        moStream.WriteByte(CByte(l And &HFF))
    End Sub

    Public Sub Bytes(ByVal ab As Byte())
        moStream.Write(ab, 0, ab.Length)
    End Sub

    Public Sub U16(ByVal l As Integer)
        B(l) : B(l >> 8)
    End Sub

    Public Sub I32(ByVal l As Integer)
        Bytes(BitConverter.GetBytes(l))
    End Sub

    Public Sub I64(ByVal l As Long)
        Bytes(BitConverter.GetBytes(l))
    End Sub

    Public Sub BVarchar(ByVal s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarchar(ByVal s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ENVCHANGE with B_VARCHAR values (database, language, packet size)
    Public Sub EnvChange(ByVal lType As Integer, ByVal sNew As String, ByVal sOld As String)
        Dim lLen As Integer = 1 + 1 + sNew.Length * 2 + 1 + sOld.Length * 2
        B(&HE3) : U16(lLen) : B(lType) : BVarchar(sNew) : BVarchar(sOld)
    End Sub

    ' ENVCHANGE with B_VARBYTE values (collation, transactions)
    Public Sub EnvChangeBytes(ByVal lType As Integer, ByVal abNew As Byte(), ByVal abOld As Byte())
        B(&HE3) : U16(3 + abNew.Length + abOld.Length) : B(lType)
        B(abNew.Length) : Bytes(abNew) : B(abOld.Length) : Bytes(abOld)
    End Sub

    Public Sub Message(ByVal bError As Boolean, ByVal lNumber As Integer, ByVal sMessage As String, ByVal lClass As Integer)
        Const sServer As String = "SQLSTANDIN"
        Dim lLen As Integer = 4 + 1 + 1 + 2 + sMessage.Length * 2 + 1 + sServer.Length * 2 + 1 + 4
        B(If(bError, &HAA, &HAB)) : U16(lLen) : I32(lNumber) : B(1) : B(lClass)
        UsVarchar(sMessage) : BVarchar(sServer) : BVarchar("") : I32(1)
    End Sub

    Public Sub LoginAck()
        Const sName As String = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + sName.Length * 2 + 4)
        B(1) : Bytes(New Byte() {&H74, 0, 0, 4}) : BVarchar(sName) : Bytes(New Byte() {12, 0, &HF, &HA0})
    End Sub

    ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF)
    Public Sub Done(ByVal lToken As Integer, ByVal lStatus As Integer, ByVal lCurCmd As Integer, ByVal lRows As Long)
        B(lToken)
        mcDoneOffsets.Add(CInt(moStream.Length))
        U16(lStatus) : U16(lCurCmd) : I64(lRows)
    End Sub

    ' Sets the "more" bit on every DONE but the last and returns the bytes.
    Public Function Finish() As Byte()
        Dim ab As Byte() = moStream.ToArray()
        For i As Integer = 0 To mcDoneOffsets.Count - 2
            ab(mcDoneOffsets(i)) = CByte(ab(mcDoneOffsets(i)) Or 1)
        Next
        Return ab
    End Function

End Class

' Reads little-endian values from a request payload.
Friend Class TdsReader

    Public mab As Byte()
    Public mlPos As Integer

    Public Sub New(ByVal ab As Byte(), ByVal lPos As Integer)
        mab = ab : mlPos = lPos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return mlPos >= mab.Length
        End Get
    End Property

    Public Function U8() As Integer
        mlPos += 1
        Return mab(mlPos - 1)
    End Function

    Public Function U16() As Integer
        mlPos += 2
        Return mab(mlPos - 2) Or (CInt(mab(mlPos - 1)) << 8)
    End Function

    Public Function I32() As Integer
        mlPos += 4
        Return BitConverter.ToInt32(mab, mlPos - 4)
    End Function

    Public Function U32() As UInteger
        mlPos += 4
        Return BitConverter.ToUInt32(mab, mlPos - 4)
    End Function

    Public Function I64() As Long
        mlPos += 8
        Return BitConverter.ToInt64(mab, mlPos - 8)
    End Function

    Public Function Take(ByVal l As Integer) As Byte()
        Dim ab(l - 1) As Byte
        Array.Copy(mab, mlPos, ab, 0, l)
        mlPos += l
        Return ab
    End Function

    Public Function BVarchar() As String
        Dim l As Integer = U8()
        Return Encoding.Unicode.GetString(Take(l * 2))
    End Function

    ' partially length-prefixed value of a (max) type; Nothing for NULL
    Public Function Plp() As Byte()
        Dim lTotal As Long = I64()
        If lTotal = -1 Then Return Nothing
        Dim oStream As New MemoryStream()
        Do
            Dim l As Integer = CInt(U32())
            If l = 0 Then Exit Do
            oStream.Write(mab, mlPos, l)
            mlPos += l
        Loop
        Return oStream.ToArray()
    End Function

End Class
