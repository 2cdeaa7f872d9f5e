Imports System.Drawing

Public Class TextureTests
    ''' <summary>
    ''' Palette entries 0 to 3, referred to by pixel index. The masked Brick expects index 0 to come
    ''' out transparent.
    ''' </summary>
    Private Shared ReadOnly Colours As Color() = {Color.FromArgb(10, 20, 30), Color.FromArgb(200, 0, 0), Color.FromArgb(0, 200, 0), Color.FromArgb(0, 0, 200)}

    ''' <summary>
    ''' Tex.utx: palette Colours, masked 2x2 Walls.Brick, opaque 16x16 Sky of noise, and one more texture named name.
    ''' </summary>
    Private Shared Function MakeTextures(ByVal dir As String, Optional ByVal name As String = "Floor") As String
        Dim pw As New PkgWriter(69)
        Dim core = pw.Import("Core", "Package", 0, "Engine")
        Dim pal As New Buf(pw)
        ' The palette data is an empty property list, the entry count, then four bytes per colour:
        ' R, G, B and a zero.
        pal.None().CI(4)
        For Each c In Colours
            pal.U8(c.R, c.G, c.B, 0)
        Next
        Dim palRef = pw.Export(pw.Import("Core", "Class", core, "Palette"), "Pal", pal)
        Dim texClass = pw.Import("Core", "Class", core, "Texture")
        Dim group = pw.Export(pw.Import("Core", "Class", core, "Package"), "Walls", Nothing)
        pw.Export(texClass, "Brick", Tex(pw, palRef, 2, {0, 1, 2, 3}, True), group)
        Dim noise(255) As Integer
        For k = 0 To 255
            ' Every value falls between 0 and 3, so it is a valid palette index. For example, k =
            ' 17 gives (119 + 1) Mod 4 = 0.
            noise(k) = (k * 7 + k \ 16) Mod 4
        Next
        pw.Export(texClass, "Sky", Tex(pw, palRef, 16, noise, False))
        ' The last texture takes the caller's name, so the path test can give it a name containing
        ' "../".
        pw.Export(texClass, name, Tex(pw, palRef, 2, {1, 1, 1, 1}, False))
        Return pw.Save(Path.Combine(dir, "Tex.utx"))
    End Function

    ''' <summary>
    ''' Builds texture data: properties (palette reference, sizes, masked flag, LODSet), then
    ''' compact 1, a 32-bit zero, the pixel count, one byte per pixel index, the width and height,
    ''' and two bytes of 1.
    ''' </summary>
    Friend Shared Function Tex(ByVal pw As PkgWriter, ByVal palRef As Integer, ByVal size As Integer, ByVal px As Integer(), ByVal masked As Boolean) As Buf
        Dim b As New Buf(pw)
        b.ObjP("Palette", palRef).IntP("USize", size).IntP("VSize", size).BoolP("bMasked", masked).ByteP("LODSet", 2).None()
        Return b.CI(1).I(0).CI(px.Length).U8(px).I(size, size).U8(1, 1)
    End Function

    <Fact>
    Public Sub WritesPngWithPaletteAndIni()
        Dim dir = PkgWriter.TempDir()
        MakeTextures(dir)
        ' This is a path relative to the temp folder, which works because Run starts the program
        ' there.
        Dim output = PkgWriter.Run(Path.GetFileName(dir) & "/Tex.utx")
        Assert.Contains("Exporting Texture'Tex.Walls.Brick'...", output)
        Assert.Contains("Finished.", output)
        Using bmp As New Bitmap(Path.Combine(dir, "Tex/Textures/Walls/Brick.png"))
            Assert.Equal(0, bmp.GetPixel(0, 0).A)
            ' Pixels are stored row by row: Brick's {0, 1, 2, 3} puts index 1 at (1,0) and index 3
            ' at (1,1).
            Assert.Equal(Colours(1).ToArgb(), bmp.GetPixel(1, 0).ToArgb())
            Assert.Equal(Colours(3).ToArgb(), bmp.GetPixel(1, 1).ToArgb())
        End Using
        ' Only bMasked and LODSet are expected in the ini; the palette reference and sizes are not
        ' listed.
        Assert.Equal({"bMasked=True", "LODSet=2"}, File.ReadAllLines(Path.Combine(dir, "Tex/Textures/Walls/Brick.ini")))
        Assert.True(File.Exists(Path.Combine(dir, "Tex/Textures/Sky.png")))
    End Sub

    <Fact>
    Public Sub JpgForOpaqueOnlyWithQuality()
        Dim dir = PkgWriter.TempDir()
        Dim pkg = MakeTextures(dir)
        PkgWriter.Run("-jpg", pkg)
        Dim sky = Path.Combine(dir, "Tex/Textures/Sky.jpg")
        Dim fine = New FileInfo(sky).Length
        ' Brick is masked, so it must stay a PNG even with -jpg.
        Assert.True(File.Exists(Path.Combine(dir, "Tex/Textures/Walls/Brick.png")))
        ' Deleting the first JPEG makes sure the size checked next comes from the low-quality run.
        File.Delete(sky)
        PkgWriter.Run("-jpg-quality=5", "-jpg", pkg)
        Assert.True(New FileInfo(sky).Length < fine)
        Using bmp As New Bitmap(sky)
            Assert.Equal(16, bmp.Width)
        End Using
    End Sub

    <Fact>
    Public Sub NameClimbingOutIsRefused()
        Dim dir = PkgWriter.TempDir()
        ' The export with the climbing name must be refused, while the other textures in the same
        ' package are still written.
        Dim output = PkgWriter.Run(MakeTextures(dir, "../../Evil"))
        Assert.Contains("ERROR: Invalid object name ../../Evil", output)
        Assert.Empty(Directory.GetFiles(dir, "Evil*", SearchOption.AllDirectories))
        Assert.True(File.Exists(Path.Combine(dir, "Tex/Textures/Sky.png")))
    End Sub

    <Fact>
    Public Sub NoInputPrintsUsage()
        ' With no arguments, the program prints its usage line.
        Assert.Contains("unextract [options] input [input2...]", PkgWriter.Run())
    End Sub
End Class
