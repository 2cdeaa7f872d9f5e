Imports UPLib
Imports UPLib.PackageClasses

Public Class ReaderTests
    <Fact>
    Public Sub CompactIndex()
        ' Each key is the expected value and each array is its encoded form. For example, 8192 is
        ' &H40 (no low bits, more flag set), then &H80 (zero with continuation), then 1. 134217728
        ' needs all five bytes, which reaches the unflagged fifth byte.
        Dim cases = New Dictionary(Of Integer, Byte()) From {{0, {&H0}}, {-1, {&H81}}, {64, {&H40, &H1}}, {-64, {&HC0, &H1}},
            {8192, {&H40, &H80, &H1}}, {134217728, {&H40, &H80, &H80, &H80, &H1}}}
        For Each c In cases
            Assert.Equal(c.Key, New UnReader(New MemoryStream(c.Value)).ReadCompact())
        Next
    End Sub

    ''' <summary>
    ''' The two versions fall on either side of 64, so both the plain and the length-prefixed name
    ''' layouts are read.
    ''' </summary>
    <Theory>
    <InlineData(61)>
    <InlineData(69)>
    Public Sub NameTableAndObjectNames(ByVal version As Integer)
        Dim pw As New PkgWriter(version)
        Dim engine = pw.Import("Core", "Package", 0, "Engine")
        Dim texClass = pw.Import("Core", "Class", engine, "Texture")
        Dim group = pw.Export(0, "Walls", Nothing)
        Dim wall = pw.Export(texClass, "Wall", New Buf(pw).None(), group)
        Dim pkg As New Package(pw.Save(Path.Combine(PkgWriter.TempDir(), "MyTex.utx")))
        Assert.Equal(version, pkg.PackageVersion)
        ' The order follows the calls: Import adds Core, Package and Engine. In the Export for
        ' Wall, the Buf argument adds None before Export adds the name Wall.
        Assert.Equal({"Core", "Package", "Engine", "Class", "Texture", "Walls", "None", "Wall"}, pkg.Names)
        ' ExportTable is 0-based, so entry 0 is the group Walls, whose class reference is 0.
        Assert.Equal("Class", pkg.ExportTable(0).ClassNameStr)
        ' The package part comes from the file name MyTex, followed by the outer chain from the
        ' group down to the object.
        Assert.Equal("Texture'MyTex.Walls.Wall'", pkg.GetFullObjectName(wall, True))
        ' The import resolves through its outer import, Engine.
        Assert.Equal("Engine.Texture", pkg.GetFullObjectName(texClass))
        Assert.Equal("Wall", pkg.GetShortObjectName(wall))
    End Sub

    <Fact>
    Public Sub PropertyTags()
        Dim pw As New PkgWriter(69)
        Dim b As New Buf(pw)
        ' State frame: Node 0, so no code offset.
        b.CI(0).CI(0).I(0, 0, 0)
        b.BoolP("bOn", True).BoolP("bOff", False).IntP("Count", -5).ByteP("Style", 3)
        ' The byte after the tag is the array index, 2. The value is the name index of Wall, which
        ' GetInt returns as a number.
        b.Nm("Names").U8(&H86, 2).Nm("Wall")
        ' &H80 followed by 200 is expected to read as index 200. The next line's &HC0, 1, &H11,
        ' &H70 is expected to read as &H011170, which is 70000.
        b.Nm("Values").U8(&HA2, &H80, 200).I(7)
        b.Nm("Values").U8(&HA2, &HC0, 1, &H11, &H70).I(8)
        ' A struct property names its struct, Vector, before the three floats; the next line does
        ' the same for Color with four bytes.
        b.Nm("Where").U8(&H3A).Nm("Vector").F(1, -2.5, 3)
        b.Nm("Color").U8(&H2A).Nm("Color").U8(1, 2, 3, 0)
        b.Nm("Title").U8(&H5D, 4).CI(3).U8(65, 66, 0)
        ' The short and the three bytes that follow make up Big's value, expected to be stored raw
        ' as three bytes; Blob's value, after its 32-bit 2, is two bytes. Neither appears in the
        ' string list.
        b.Nm("Big").U8(&H69).Write(CShort(3))
        b.U8(1, 2, 3)
        b.Nm("Blob").U8(&H79).I(2).U8(9, 9)
        ' The 12345 after None is read back from the data stream. This checks that reading the
        ' properties stops just past the terminator.
        b.None().I(12345)
        pw.Export(0, "Thing", b, 0, &H2000000)
        Dim exp = New Package(pw.Save(Path.Combine(PkgWriter.TempDir(), "P.u"))).ExportTable(0)
        Dim p = exp.GetProperties()
        Assert.Equal(12345, exp.Data.R.ReadInt32())
        ' Looking up "BON" finds bOn, so names are expected to match regardless of case.
        Assert.True(p.GetBool("BON"))
        ' A default is returned only when the property is absent, as bMissing shows. GetInt gives
        ' 0 for a missing property.
        Assert.False(p.GetBool("bOff", True))
        Assert.True(p.GetBool("bMissing", True))
        Assert.Equal({-5, 3, pw.N("Wall"), 0}, {p.GetInt("Count"), p.GetInt("Style"), p.GetInt("Names"), p.GetInt("Missing")})
        ' Props is in file order: Big is entry 10 and Blob is entry 11.
        Assert.Equal({3, 2}, {p.Props(10).RawValue.Length, p.Props(11).RawValue.Length})
        Assert.Equal({"bOn=True", "bOff=False", "Count=-5", "Style=3", "Names(2)=Wall", "Values(200)=7", "Values(70000)=8",
            "Where=(X=1.000000,Y=-2.500000,Z=3.000000)", "Color=(R=1,G=2,B=3,A=0)", "Title=""AB"""},
            p.ToStringList().Select(Function(i) i.Name & "=" & i.Value))
    End Sub
End Class
