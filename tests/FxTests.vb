''' <summary>
''' One package, Fx.utx, with a FireTexture, a WetTexture, a Font and a font neither layout reads.
''' </summary>
Public Class FxTests
    ''' <summary>
    ''' Sixteen known bytes used as the tail data of each export, then checked back in the written
    ''' files.
    ''' </summary>
    Private Shared ReadOnly Sparks As Integer() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
    Private Shared ReadOnly Dir As String = PkgWriter.TempDir()
    ''' <summary>
    ''' Shared fields initialize in declaration order, so Dir already exists when Extract runs and
    ''' Output holds what that run printed.
    ''' </summary>
    Private Shared ReadOnly Output As String = Extract()

    Private Shared Function Extract() As String
        Dim pw As New PkgWriter(69)
        Dim core = pw.Import("Core", "Package", 0, "Engine")
        Dim cls = Function(name As String) pw.Import("Core", "Class", core, name)
        ' After None, GetPalette reads a count of 2 and two 4-byte entries, which the FireTexture
        ' check expects as &HFF010203 and &HFF040506.
        Dim pal = pw.Export(cls("Palette"), "Pal", New Buf(pw).None().CI(2).U8(1, 2, 3, 0, 4, 5, 6, 0))
        Dim fire As New Buf(pw)
        fire.ObjP("Palette", pal).IntP("USize", 4).IntP("VSize", 4).BoolP("bRising", True).ByteP("RenderHeat", 100)
        ' After None, GetTexture reads one mip: the Int32 dropped from version 63, an empty data
        ' array, a 4 by 4 size and the two skipped bytes.
        fire.IntP("SparksLimit", 32).None().U8(1).I(0).CI(0).I(4, 4).U8(2, 2).CI(2).U8(Sparks)
        Dim flame = pw.Export(cls("FireTexture"), "Flame", fire)
        Dim wet As New Buf(pw)
        wet.IntP("USize", 8).IntP("VSize", 8).ObjP("SourceTexture", flame).ByteP("WaveAmp", 7)
        ' &H5A is type 10 with a size byte, so the struct name ADrop comes before the size 8. &HDA
        ' also sets bit 7, so an index byte of 1 follows the size and the second item is Drops(1).
        wet.Nm("Drops").U8(&H5A).Nm("ADrop").U8(8).U8(Sparks.Take(8).ToArray())
        wet.Nm("Drops").U8(&HDA).Nm("ADrop").U8(8, 1).U8(Sparks.Skip(8).ToArray()).None()
        pw.Export(cls("WetTexture"), "Water", wet)
        Dim page = pw.Export(cls("Texture"), "Page", TextureTests.Tex(pw, pal, 2, {0, 1, 1, 0}, False))
        ' The first layout SaveFont tries skips the page count and reads page 4 as the count,
        ' then the character count 2 as a page: export 2 is no Texture, so that try fails.
        pw.Export(cls("Font"), "Big", New Buf(pw).None().CI(1).CI(page).CI(2).U8(Sparks).U8(Sparks).I(256))
        ' Only None and one zero value, too little for either font layout.
        pw.Export(cls("Font"), "Broken", New Buf(pw).None().CI(0))
        Return PkgWriter.Run(pw.Save(Path.Combine(Dir, "Fx.utx")))
    End Function

    Private Shared Function Reader(ByVal name As String) As BinaryReader
        Return New BinaryReader(File.OpenRead(Path.Combine(Dir, "Fx/Textures", name)))
    End Function

    ''' <summary>
    ''' Reads bytes up to a 0, one character per byte, the inverse of WriteZString.
    ''' </summary>
    Friend Shared Function ZString(ByVal r As BinaryReader) As String
        Dim s = ""
        Dim b = r.ReadByte()
        Do While b <> 0
            s &= ChrW(b)
            b = r.ReadByte()
        Loop
        Return s
    End Function

    <Fact>
    Public Sub FireTextureFile()
        Using r = Reader("Flame.firet")
            ' Palette entries come back as ARGB Int32s with alpha FF, as GetPalette builds them.
            Assert.Equal({1, 4, 4, &HFF010203, &HFF040506, &HFF000000}, {r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32()})
            r.ReadBytes(253 * 4)
            Assert.True(r.ReadBoolean())
            Assert.Equal(100, r.ReadByte())
            Assert.Equal({32, 2}, {r.ReadInt32(), r.ReadInt32()})
            Assert.Equal(Sparks, r.ReadBytes(17).Select(Function(b) CInt(b)))
        End Using
        ' Exactly these three lines, so Palette, USize and VSize are not written to the ini.
        Assert.Equal({"bRising=True", "RenderHeat=100", "SparksLimit=32"}, File.ReadAllLines(Path.Combine(Dir, "Fx/Textures/Flame.ini")))
    End Sub

    <Fact>
    Public Sub WetTextureFile()
        Using r = Reader("Water.wett")
            Assert.Equal({2, 8, 8}, {r.ReadInt32(), r.ReadInt32(), r.ReadInt32()})
            Assert.Equal("Fx.Flame", ZString(r))
            Assert.Equal(7, r.ReadByte())
            Assert.Equal(2, r.ReadInt32())
            Assert.Equal(Sparks, r.ReadBytes(17).Select(Function(b) CInt(b)))
        End Using
        Assert.Contains("WaveAmp=7", File.ReadAllLines(Path.Combine(Dir, "Fx/Textures/Water.ini")))
    End Sub

    <Fact>
    Public Sub FontFile()
        Using r = Reader("Big.font")
            Assert.Equal({16, 1}, {r.ReadInt32(), r.ReadInt32()})
            Assert.Equal("Fx.Page", ZString(r))
            Assert.Equal(2, r.ReadInt32())
            Assert.Equal(Sparks.Concat(Sparks), r.ReadBytes(33).Select(Function(b) CInt(b)))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableFontIsReported()
        ' Output is the text captured when Extract ran the package.
        Assert.Contains("Exporting Font'Fx.Broken'..." & vbLf & "Can't export font", Output)
    End Sub
End Class
