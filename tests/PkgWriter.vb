''' <summary>
''' Writes small Unreal packages for the tests, and runs UnExtract.exe on them.
''' </summary>
Public Class PkgWriter
    ''' <summary>
    ''' Written into the header as a 16-bit value by Save, and decides whether names are written
    ''' with a compact length prefix (64 and above).
    ''' </summary>
    Public Version As Integer
    ''' <summary>
    ''' The name table, in order of first use; an entry's position is the index other tables and
    ''' property data refer to.
    ''' </summary>
    Private ReadOnly names As New List(Of String)
    ''' <summary>
    ''' Each entry holds the name indices of the package and the class, the outer reference as a
    ''' plain integer, and the name index of the object.
    ''' </summary>
    Private ReadOnly imps As New List(Of Integer())
    ' Class, outer, name, flags, data.
    Public ReadOnly Exps As New List(Of Object())

    Public Sub New(Optional ByVal version As Integer = 69)
        Me.Version = version
    End Sub

    ''' <summary>
    ''' Adds a name only the first time it is seen, so repeated calls share one entry; for example
    ''' "Core" followed by "Package" gives 0 and 1, and "Core" again gives 0.
    ''' </summary>
    Public Function N(ByVal name As String) As Integer
        If Not names.Contains(name) Then names.Add(name)
        Return names.IndexOf(name)
    End Function

    ''' <summary>
    ''' Imports are referred to by negative numbers: the first import returns -1, the second -2, and
    ''' so on. That keeps them apart from exports, which count up from 1.
    ''' </summary>
    Public Function Import(ByVal pkg As String, ByVal cls As String, ByVal outer As Integer, ByVal name As String) As Integer
        imps.Add({N(pkg), N(cls), outer, N(name)})
        Return -imps.Count
    End Function

    ''' <summary>
    ''' Returns the 1-based export reference, so the first export is 1 and 0 can mean "no outer". A
    ''' data value of Nothing is stored as an empty byte array.
    ''' </summary>
    Public Function Export(ByVal cls As Integer, ByVal name As String, ByVal data As Buf, Optional ByVal outer As Integer = 0, Optional ByVal flags As Integer = 0) As Integer
        Exps.Add({cls, outer, N(name), flags, If(data Is Nothing, New Byte() {}, data.Bytes())})
        Return Exps.Count
    End Function

    ''' <summary>
    ''' The layout is a fixed header, then every export's data, then the names, imports and export
    ''' table. The six header fields that give the table counts and offsets are written as zeros
    ''' first and filled in at the end, once the offsets are known.
    ''' </summary>
    Public Function Save(ByVal file As String) As String
        Dim w As New Buf(Me)
        w.Write(&H9E2A83C1UI)
        w.Write(CShort(Version))
        w.Write(CShort(0))
        ' Seven 32-bit values fill offsets 8 to 35. Export data therefore starts at 36, and the
        ' six values from offset 12 onward are the ones patched later.
        w.I(1, 0, 0, 0, 0, 0, 0)
        Dim offsets As New List(Of Integer)
        For Each e In Exps
            ' Records where each export's bytes begin, for the offset field of its table entry.
            offsets.Add(CInt(w.BaseStream.Position))
            w.Write(CType(e(4), Byte()))
        Next
        Dim nameOffset = w.BaseStream.Position
        For Each s In names
            ' For example, "Core" is written as compact 5, then "Core" and a null byte, then a
            ' zero 32-bit value.
            If Version >= 64 Then w.CI(s.Length + 1)
            w.Write(Text.Encoding.ASCII.GetBytes(s & vbNullChar))
            w.I(0)
        Next
        Dim importOffset = w.BaseStream.Position
        For Each i In imps
            ' Package and class names are compact indices. The outer reference is a full 32-bit
            ' value, so it can hold a negative import reference.
            w.CI(i(0)).CI(i(1)).I(i(2)).CI(i(3))
        Next
        Dim exportOffset = w.BaseStream.Position
        For k = 0 To Exps.Count - 1
            Dim e = Exps(k)
            ' Class reference, a compact zero, the outer as 32 bits, the name, the flags, then the
            ' data size. The data offset follows only when the size is non-zero, so empty exports
            ' such as groups have no offset field.
            w.CI(e(0)).CI(0).I(e(1)).CI(e(2)).I(e(3)).CI(e(4).Length)
            If e(4).Length > 0 Then w.CI(offsets(k))
        Next
        ' Seeks back over the zeros written earlier. Bytes() still returns the whole stream,
        ' whatever the current position.
        w.BaseStream.Position = 12
        w.I(names.Count, nameOffset, Exps.Count, exportOffset, imps.Count, importOffset)
        IO.File.WriteAllBytes(file, w.Bytes())
        Return file
    End Function

    ''' <summary>
    ''' Each call makes a new folder under the system temp path, named with a GUID so tests do not
    ''' share output.
    ''' </summary>
    Public Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "unx" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Runs the program from the temp folder as a user would, answering its key prompt; returns what it printed.
    ''' </summary>
    Public Shared Function Run(ByVal ParamArray args As String()) As String
        ' Uses the copy of the program beside the test assembly and runs it through mono. The
        ' arguments are joined with single spaces.
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UnExtract.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {
            .UseShellExecute = False, .WorkingDirectory = Path.GetTempPath(), .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The working directory is the temp path, so a relative input such as "unx…/Tex.utx"
        ' resolves to a folder made by TempDir.
        Using p = Process.Start(psi)
            p.StandardInput.Write("x")
            p.StandardInput.Close()
            ' All standard output comes first, then all standard error; the two are not
            ' interleaved.
            Dim o = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return o
        End Using
    End Function
End Class

''' <summary>
''' A little-endian BinaryWriter over a memory stream. Its methods return the same instance so calls
''' can be chained. The PkgWriter is needed only by Nm and the property helpers that use it.
''' </summary>
Public Class Buf
    Inherits BinaryWriter
    Private ReadOnly pw As PkgWriter

    Public Sub New(Optional ByVal pw As PkgWriter = Nothing)
        MyBase.New(New MemoryStream)
        Me.pw = pw
    End Sub

    ''' <summary>
    ''' In the first byte, bit 7 is the sign, bit 6 says more bytes follow, and bits 0 to 5 hold the
    ''' low six bits. Each further byte carries seven bits, with bit 7 marking continuation; the
    ''' fifth byte holds the remainder with no flag. For example, 64 gives &amp;H40, then 1.
    ''' Integer.MinValue throws in Math.Abs.
    ''' </summary>
    Public Function CI(ByVal v As Integer) As Buf
        Dim a = Math.Abs(v)
        Dim b = If(v < 0, &H80, 0) Or (a And &H3F) Or If(a >= 64, &H40, 0)
        Write(CByte(b))
        a >>= 6
        For n = 1 To 4
            If a = 0 Then Exit For
            Write(CByte(If(n = 4, a, (a And &H7F) Or If(a >= 128, &H80, 0))))
            a >>= 7
        Next
        Return Me
    End Function

    Public Function I(ByVal ParamArray v As Integer()) As Buf
        For Each x In v
            Write(x)
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Keeps only the low eight bits, so 200 becomes &amp;HC8 and -1 becomes &amp;HFF.
    ''' </summary>
    Public Function U8(ByVal ParamArray v As Integer()) As Buf
        For Each x In v
            Write(CByte(x And &HFF))
        Next
        Return Me
    End Function

    Public Function F(ByVal ParamArray v As Single()) As Buf
        For Each x In v
            Write(x)
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Adds the name to the package's table if needed and writes its index as a compact value.
    ''' </summary>
    Public Function Nm(ByVal name As String) As Buf
        Return CI(pw.N(name))
    End Function

    Public Function IntP(ByVal name As String, ByVal v As Integer) As Buf
        Return Nm(name).U8(&H22).I(v)
    End Function

    Public Function ByteP(ByVal name As String, ByVal v As Integer) As Buf
        Return Nm(name).U8(&H1, v)
    End Function

    ''' <summary>
    ''' An object reference from -64 to 63, one byte as a compact index.
    ''' </summary>
    Public Function ObjP(ByVal name As String, ByVal ref As Integer) As Buf
        Return Nm(name).U8(&H5).CI(ref)
    End Function

    Public Function BoolP(ByVal name As String, ByVal v As Boolean) As Buf
        ' &HD3 is &H53 with bit 7 set, so the boolean sits in the tag byte's high bit; a zero byte
        ' follows.
        Return Nm(name).U8(If(v, &HD3, &H53), 0)
    End Function

    ''' <summary>
    ''' Writes the name that ends a property list. The tests read the bytes after it as the object's
    ''' own data.
    ''' </summary>
    Public Function None() As Buf
        Return Nm("None")
    End Function

    ''' <summary>
    ''' Flush is needed so buffered bytes reach the memory stream. ToArray returns the whole
    ''' contents regardless of position.
    ''' </summary>
    Public Function Bytes() As Byte()
        Flush()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function
End Class
