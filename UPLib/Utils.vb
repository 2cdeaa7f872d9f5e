''' <summary>
''' Shared helpers for the readers and writers. NameEq and StrEq compare without case, Vector
''' formats T3D coordinates, UnReader adds Unreal's compact index and vector reads to BinaryReader,
''' and UnBinaryWriter adds the matching writes. In a compact index, bit 7 of the first byte is the
''' sign, bit 6 says more bytes follow, and the low 6 bits are the lowest value bits. Later bytes
''' add 7 bits each while bit 7 is set, so &amp;H41 followed by &amp;H01 gives 1 + 64 = 65.
''' </summary>
Public Module Utils
    ''' <summary>
    ''' Names and strings compare without case in Unreal.
    ''' </summary>
    Public Function NameEq(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function StrEq(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function
End Module

Public Class Vector
    Public X, Y, Z As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    ''' <summary>
    ''' The T3D form: +00128.000000,-00064.500000,+00000.000000
    ''' </summary>
    Public Function ToT3DString() As String
        ' Sign always shown, at least five integer digits and six decimals, for example -64.5
        ' gives -00064.500000.
        Const f = "+00000.000000;-00000.000000"
        Return X.ToString(f, CultureInfo.InvariantCulture) & "," & Y.ToString(f, CultureInfo.InvariantCulture) & _
            "," & Z.ToString(f, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' Reads the export data and the package tables; adds the compact index.
''' </summary>
Public Class UnReader
    Inherits BinaryReader

    Public Sub New(ByVal s As Stream)
        MyBase.New(s)
    End Sub

    Public Function ReadCompact() As Integer
        Dim b = ReadByte()
        Dim neg = (b And &H80) <> 0
        Dim v = b And &H3F
        If (b And &H40) <> 0 Then
            Dim shift = 6
            Do
                b = ReadByte()
                ' The fifth byte contributes only 5 bits at shift 27 and ends the value whatever
                ' its bit 7 is.
                If shift = 27 Then
                    v = v Or ((b And &H1F) << 27)
                    Exit Do
                End If
                v = v Or ((b And &H7F) << shift)
                shift += 7
            Loop While (b And &H80) <> 0
        End If
        Return If(neg, -v, v)
    End Function

    Public Function ReadVector() As Vector
        Return New Vector(ReadSingle(), ReadSingle(), ReadSingle())
    End Function
End Class

Public Class UnBinaryWriter
    Inherits BinaryWriter

    Public Sub New(ByVal s As Stream)
        MyBase.New(s)
    End Sub

    Public Sub WriteInt32(ByVal v As Integer)
        Write(v)
    End Sub

    Public Sub WriteInt16(ByVal v As Short)
        Write(v)
    End Sub

    Public Sub WriteByte(ByVal v As Byte)
        Write(v)
    End Sub

    Public Sub WriteSingle(ByVal v As Single)
        Write(v)
    End Sub

    ''' <summary>
    ''' The characters as single bytes, then a 0 byte.
    ''' </summary>
    Public Sub WriteZString(ByVal s As String)
        For Each c In s
            ' Only the low byte of each character is kept, so a character above 255 loses its high
            ' bits.
            Write(CByte(AscW(c) And &HFF))
        Next
        Write(CByte(0))
    End Sub

    Public Sub WriteVector(ByVal v As Vector)
        Write(v.X)
        Write(v.Y)
        Write(v.Z)
    End Sub
End Class
