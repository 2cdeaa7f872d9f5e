Namespace PackageClasses
    Public Class ImportTableItem
        Public ClassName, ObjectName As String
        ''' <summary>
        ''' Outer reference in the same encoding as OuterOf uses: positive is an export index plus
        ''' one, negative an import, 0 none.
        ''' </summary>
        Public Package As Integer
    End Class

    ''' <summary>
    ''' The serialized bytes of one export, read once and shared by all readers of the export.
    ''' </summary>
    Public Class ExportData
        ''' <summary>
        ''' Every caller shares this one reader and its position, so each sets Position itself
        ''' before it reads.
        ''' </summary>
        Public R As UnReader
    End Class

    Public Class ExportTableItem
        Public Pkg As Package
        ''' <summary>
        ''' An object reference to the export's class; 0 makes ClassNameStr return "Class".
        ''' </summary>
        Friend ClassIndex As Integer
        Public ObjectNameStr As String
        Public Package As Integer
        Public ObjectFlags As Integer
        Public OriginalSize As Integer
        ''' <summary>
        ''' Stays 0 when OriginalSize is 0, because the table stores no offset then.
        ''' </summary>
        Friend SerialOffset As Integer
        Private _data As ExportData

        Public ReadOnly Property ClassNameStr As String
            Get
                Return If(ClassIndex = 0, "Class", Pkg.GetShortObjectName(ClassIndex))
            End Get
        End Property

        Public ReadOnly Property Data As ExportData
            Get
                ' The reader is built on first use and reused after that; its MemoryStream covers
                ' only this export's slice of Pkg.Bytes and is not writable, so position 0 is
                ' SerialOffset in the file.
                If _data Is Nothing Then
                    Dim ms As New MemoryStream(Pkg.Bytes, SerialOffset, OriginalSize, False)
                    _data = New ExportData With {.R = New UnReader(ms)}
                End If
                Return _data
            End Get
        End Property

        ''' <summary>
        ''' Rewinds the reader and leaves it past the properties, where the class's own data starts.
        ''' </summary>
        Friend Function ClassData() As UnReader
            ' Rewinding to 0 is what lets GetProperties skip the state frame of an object that has
            ' one.
            Data.R.BaseStream.Position = 0
            GetProperties()
            Return Data.R
        End Function

        ''' <summary>
        ''' Reads the tagged properties from the reader's position and leaves it just past "None".
        ''' At position 0 an object with RF_HasStack first has its state frame skipped.
        ''' </summary>
        Public Function GetProperties() As Properties
            Dim r = Data.R
            ' The skip only happens at position 0, so a call made from the middle of the stream
            ' never skips. The frame is a compact node, one more compact, an Int64, an Int32 and,
            ' only when node is non-zero, a final compact.
            If (ObjectFlags And &H2000000) <> 0 AndAlso r.BaseStream.Position = 0 Then
                Dim node = r.ReadCompact()
                r.ReadCompact()
                r.ReadInt64()
                r.ReadInt32()
                If node <> 0 Then r.ReadCompact()
            End If
            Dim res As New Properties With {.Pkg = Pkg}
            Do
                ' An index past the name table throws ArgumentOutOfRangeException.
                Dim name = Pkg.Names(r.ReadCompact())
                If Utils.NameEq(name, "None") Then Exit Do
                Dim p As New Prop With {.NameStr = name}
                ' Bits 0-3 give the type, bits 4-6 the size code, and bit 7 gives either the bool
                ' value or an array index. For example &H3A is type 10 (struct) with size code 3,
                ' so 12 bytes.
                Dim info = r.ReadByte()
                p.Type = info And &HF
                ' The struct name comes before any size byte or array index, so for &H5A the order
                ' is the name, then the size byte.
                If p.Type = 10 Then p.StructName = Pkg.Names(r.ReadCompact())
                Dim size As Integer
                Select Case (info >> 4) And 7
                    Case 0 : size = 1
                    Case 1 : size = 2
                    Case 2 : size = 4
                    Case 3 : size = 12
                    Case 4 : size = 16
                    Case 5 : size = r.ReadByte()
                    Case 6 : size = r.ReadUInt16()
                    Case 7 : size = r.ReadInt32()
                End Select
                ' For type 3 the flag is the value itself and no index byte follows; for any other
                ' type it announces an array index.
                If (info And &H80) <> 0 Then
                    If p.Type = 3 Then
                        p.BoolValue = True
                    Else
                        ' One byte below &H80 gives 0-127, a 10xxxxxx lead gives a 14-bit index
                        ' over two bytes, and otherwise 30 bits over four bytes. For example, info
                        ' &H85 then byte 1 gives an object property with a 1-byte value at
                        ' ArrayIndex 1.
                        Dim b As Integer = r.ReadByte()
                        If b < &H80 Then
                            p.ArrayIndex = b
                        ElseIf (b And &HC0) = &H80 Then
                            p.ArrayIndex = ((b And &H7F) << 8) Or r.ReadByte()
                        Else
                            p.ArrayIndex = ((b And &H3F) << 24) Or (CInt(r.ReadByte()) << 16) Or _
                                (CInt(r.ReadByte()) << 8) Or r.ReadByte()
                        End If
                    End If
                End If
                ' The value is kept undecoded; GetInt and GetValueStr interpret it later by Type.
                p.RawValue = r.ReadBytes(size)
                res.Props.Add(p)
            Loop
            Return res
        End Function
    End Class

    Public Class Package
        Public PackageVersion As Integer
        Public Names As New List(Of String)
        ''' <summary>
        ''' Filled in file order, so a negative reference -n reads entry n-1.
        ''' </summary>
        Friend ImportTable As New List(Of ImportTableItem)
        Public ExportTable As New List(Of ExportTableItem)
        ''' <summary>
        ''' The whole file stays in memory so each export can later open a reader over its own
        ''' slice.
        ''' </summary>
        Friend Bytes As Byte()
        Private ReadOnly _name As String

        Public Sub New(ByVal file As String)
            _name = Path.GetFileNameWithoutExtension(file)
            Bytes = IO.File.ReadAllBytes(file)
            Dim r As New UnReader(New MemoryStream(Bytes, False))
            ' The first four bytes must match the package tag, or loading stops here.
            If r.ReadUInt32() <> &H9E2A83C1UI Then Throw New InvalidDataException(file & " is not an Unreal package")
            PackageVersion = r.ReadUInt16()
            r.ReadUInt16()
            r.ReadUInt32()
            Dim nameCount = r.ReadInt32(), nameOffset = r.ReadInt32()
            Dim exportCount = r.ReadInt32(), exportOffset = r.ReadInt32()
            Dim importCount = r.ReadInt32(), importOffset = r.ReadInt32()

            r.BaseStream.Position = nameOffset
            For i = 1 To nameCount
                ' Before version 64 names have no length prefix, so len starts at -1 and only the
                ' 0 byte ends the name. From 64 the compact length counts the terminator, so
                ' "Abcd" stored as 5 leaves len at 0 and nothing extra is skipped.
                Dim len = If(PackageVersion < 64, -1, r.ReadCompact())
                Dim sb As New Text.StringBuilder
                Do
                    Dim b = r.ReadByte()
                    len -= 1
                    If b = 0 Then Exit Do
                    ' Each byte maps to the character with the same code; no multi-byte decoding
                    ' is done.
                    sb.Append(ChrW(b))
                Loop
                ' A length that counts more than the characters and the 0 leaves the rest unread.
                If len > 0 Then r.ReadBytes(len)
                Names.Add(sb.ToString())
                ' A 32-bit field after every name is read and dropped.
                r.ReadUInt32()
            Next

            r.BaseStream.Position = importOffset
            For i = 1 To importCount
                ' A leading compact of each import entry is dropped.
                r.ReadCompact()
                ' Initializer members run in the order written, which must match the stream order:
                ' class name, package, object name.
                ImportTable.Add(New ImportTableItem With {.ClassName = Names(r.ReadCompact()), .Package = r.ReadInt32(),
                    .ObjectName = Names(r.ReadCompact())})
            Next

            r.BaseStream.Position = exportOffset
            For i = 1 To exportCount
                Dim e As New ExportTableItem With {.Pkg = Me, .ClassIndex = r.ReadCompact()}
                ' A compact after the class reference is read and dropped.
                r.ReadCompact()
                e.Package = r.ReadInt32()
                e.ObjectNameStr = Names(r.ReadCompact())
                e.ObjectFlags = r.ReadInt32()
                e.OriginalSize = r.ReadCompact()
                ' The offset only exists in the stream when the size is non-zero, so reading it
                ' unconditionally would shift every later entry.
                If e.OriginalSize > 0 Then e.SerialOffset = r.ReadCompact()
                ExportTable.Add(e)
            Next
        End Sub

        Private Function OuterOf(ByVal ref As Integer) As Integer
            ' Callers never pass 0: GetFullObjectName returns before it and stops its loop at 0.
            Return If(ref > 0, ExportTable(ref - 1).Package, ImportTable(-ref - 1).Package)
        End Function

        Public Function GetShortObjectName(ByVal ref As Integer) As String
            If ref = 0 Then Return "None"
            ' Example: ref 3 reads ExportTable(2), ref -2 reads ImportTable(1).
            Return If(ref > 0, ExportTable(ref - 1).ObjectNameStr, ImportTable(-ref - 1).ObjectName)
        End Function

        ''' <summary>
        ''' The dotted path through the object's outers: an export's starts with this package's
        ''' name, an import's with its top package. With withClass: Texture'MyTex.Group.Wall'.
        ''' </summary>
        Public Function GetFullObjectName(ByVal ref As Integer, Optional ByVal withClass As Boolean = False) As String
            If ref = 0 Then Return "None"
            Dim name = GetShortObjectName(ref)
            Dim outer = OuterOf(ref)
            ' Each step prepends the next outer, so an import DefaultTexture whose outer is the
            ' Engine package import becomes "Engine.DefaultTexture".
            Do While outer <> 0
                name = GetShortObjectName(outer) & "." & name
                outer = OuterOf(outer)
            Loop
            ' Only exports get the file's own name in front, so export Flame in Fx.utx becomes
            ' "Fx.Flame".
            If ref > 0 Then name = _name & "." & name
            If Not withClass Then Return name
            Return If(ref > 0, ExportTable(ref - 1).ClassNameStr, ImportTable(-ref - 1).ClassName) & "'" & name & "'"
        End Function

        ''' <summary>
        ''' The actor references of MyLevel, 0 for an empty slot.
        ''' </summary>
        Public Function GetActorList() As Integer()
            ' Only the first export matching both names, compared without case, is read.
            For Each e In ExportTable
                If Utils.NameEq(e.ObjectNameStr, "MyLevel") AndAlso Utils.NameEq(e.ClassNameStr, "Level") Then
                    Dim r = e.ClassData()
                    ' The first Int32 sizes the array and the second is dropped, so a count of 0
                    ' gives a(-1), an empty array.
                    Dim a(r.ReadInt32() - 1) As Integer
                    r.ReadInt32()
                    For i = 0 To a.Length - 1
                        a(i) = r.ReadCompact()
                    Next
                    Return a
                End If
            Next
            ' A package with no MyLevel export gives an empty array rather than Nothing.
            Return New Integer() {}
        End Function
    End Class

    Public Class Prop
        Public NameStr, StructName As String
        Public Type As Integer
        Public ArrayIndex As Integer
        Public BoolValue As Boolean
        Public RawValue As Byte()

        ''' <summary>
        ''' A reader over the value's bytes.
        ''' </summary>
        Friend Function R() As UnReader
            ' Each call returns a new reader at position 0, independent of the shared export
            ' reader.
            Return New UnReader(New MemoryStream(RawValue, False))
        End Function
    End Class

    Public Class PropItem
        Public Name, Value As String
    End Class

    Public Class Properties
        Public Pkg As Package
        Public Props As New List(Of Prop)

        Private Function Find(ByVal name As String) As Prop
            ' Returns the first stored match, so for a static array this is whichever element came
            ' first in the stream.
            Return Props.Find(Function(p) Utils.NameEq(p.NameStr, name))
        End Function

        ''' <summary>
        ''' Byte, Int, Object or Class reference, Name index; 0 when absent.
        ''' </summary>
        Public Function GetInt(ByVal name As String) As Integer
            Dim p = Find(name)
            If p Is Nothing Then Return 0
            ' 1 is a byte, 2 an Int32, and 5, 6 and 8 hold a compact reference or name index; any
            ' other type gives 0.
            Select Case p.Type
                Case 1 : Return p.RawValue(0)
                Case 2 : Return BitConverter.ToInt32(p.RawValue, 0)
                Case 5, 6, 8 : Return p.R().ReadCompact()
            End Select
            Return 0
        End Function

        Public Function GetBool(ByVal name As String, Optional ByVal [default] As Boolean = False) As Boolean
            Dim p = Find(name)
            ' BoolValue is only set for type 3 with bit 7, so a present property of another type
            ' gives False, not the default.
            Return If(p Is Nothing, [default], p.BoolValue)
        End Function

        ''' <summary>
        ''' The value as a T3D writes it, or Nothing for one it cannot render.
        ''' </summary>
        Public Function GetValueStr(ByVal i As Integer) As String
            Dim p = Props(i)
            Dim r = p.R()
            Dim inv = CultureInfo.InvariantCulture
            Select Case p.Type
                Case 1 : Return p.RawValue(0).ToString()
                Case 2 : Return r.ReadInt32().ToString()
                Case 3 : Return If(p.BoolValue, "True", "False")
                ' Invariant culture keeps "." as the decimal separator whatever the machine
                ' locale.
                Case 4 : Return r.ReadSingle().ToString("0.000000", inv)
                ' Gives Texture'Engine.DefaultTexture' with the class and quotes, but a reference
                ' of 0 gives bare "None".
                Case 5, 8 : Return Pkg.GetFullObjectName(r.ReadCompact(), True)
                Case 6 : Return Pkg.Names(r.ReadCompact())
                Case 13
                    ' A compact length, then that many bytes, each mapped to a character; the
                    ' trailing 0 is trimmed before the quotes are added.
                    Dim s = New String(Array.ConvertAll(r.ReadBytes(r.ReadCompact()), Function(b) ChrW(b)))
                    Return """" & s.TrimEnd(ChrW(0)) & """"
                Case 10
                    ' Only vector, rotator and color structs render; any other struct name falls
                    ' through to Nothing.
                    Select Case p.StructName.ToLower()
                        Case "vector"
                            Return String.Format(inv, "(X={0:0.000000},Y={1:0.000000},Z={2:0.000000})", r.ReadSingle(), r.ReadSingle(), r.ReadSingle())
                        Case "rotator"
                            Return String.Format("(Pitch={0},Yaw={1},Roll={2})", r.ReadInt32(), r.ReadInt32(), r.ReadInt32())
                        Case "color"
                            Return String.Format("(R={0},G={1},B={2},A={3})", r.ReadByte(), r.ReadByte(), r.ReadByte(), r.ReadByte())
                    End Select
            End Select
            ' ToStringList drops every property that reaches this line.
            Return Nothing
        End Function

        ''' <summary>
        ''' Name=Value items for a T3D; a static-array element past the first is named Name(i).
        ''' </summary>
        Public Function ToStringList() As List(Of PropItem)
            Dim l As New List(Of PropItem)
            For i = 0 To Props.Count - 1
                Dim v = GetValueStr(i)
                If v Is Nothing Then Continue For
                Dim n = Props(i).NameStr
                ' Element 0 keeps the bare name; Skins at index 1 becomes "Skins(1)".
                If Props(i).ArrayIndex > 0 Then n &= "(" & Props(i).ArrayIndex & ")"
                l.Add(New PropItem With {.Name = n, .Value = v})
            Next
            Return l
        End Function
    End Class
End Namespace
