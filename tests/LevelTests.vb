''' <summary>
''' DM-Test.unr: a PlayerStart, a Mover with its brush, a CSG Brush and the level model Model1.
''' </summary>
Public Class LevelTests
    ''' <summary>
    ''' Passing 0 for modelFlags is what makes the level model go unfound in
    ''' NoLevelModelStillWritesT3d.
    ''' </summary>
    Private Shared Function MakeMap(ByVal dir As String, ByVal iLightMap As Integer, Optional ByVal modelFlags As Integer = &H70001) As String
        Dim pw As New PkgWriter(69)
        Dim engine = pw.Import("Core", "Package", 0, "Engine")
        Dim cls = Function(name As String) pw.Import("Core", "Class", engine, name)
        Dim tex = pw.Import("Engine", "Texture", engine, "DefaultTexture")
        Dim start As New Buf(pw)
        ' PlayerStart0 is exported with &H2000000, so GetProperties first skips a state frame: a
        ' non-zero node reference, a zero, twelve bytes for its Int64 and Int32, and the extra
        ' compact read because node is not 0.
        start.CI(cls("PlayerStart")).CI(0).I(0, 0, 0).CI(-1)
        start.Nm("Location").U8(&H3A).Nm("Vector").F(128, -64.5, 0)
        start.Nm("Rotation").U8(&H3A).Nm("Rotator").I(0, 16384, 0)
        ' &H85 is an object with a 1-byte value and index 1, which renders as
        ' Skins(1)=Texture'Engine.DefaultTexture'.
        start.Nm("Skins").U8(&H85, 1).CI(tex).None()
        ' The 0 is an empty actor slot, which GetActorList keeps as 0.
        Dim actors As New List(Of Integer) From {pw.Export(cls("PlayerStart"), "PlayerStart0", start, 0, &H2000000), 0}
        ' GetPolys reads count 1, a dropped Int32 and 3 vertices, then origin, normal (0,0,1),
        ' TextureU and TextureV, followed by three vertex vectors.
        Dim poly = New Buf(pw).None().I(1, 1).CI(3).F(0, 0, 0, 0, 0, 1, 1, 0, 0, 0, 1, 0)
        ' Flags 32, a dropped compact, the texture, three dropped compacts (the Nm value among
        ' them), then PanU 16 and PanV 0.
        poly.F(1, 2, 3, 4, 5, 6, 7, 8, 9).I(32).CI(0).CI(tex).Nm("None").CI(0).CI(0).U8(16, 0, 0, 0)
        Dim brush = pw.Export(cls("Model"), "Model2", Model(pw, pw.Export(cls("Polys"), "Polys3", poly), -1, False))
        actors.Add(pw.Export(cls("Mover"), "Mover0", New Buf(pw).ObjP("Brush", brush).None()))
        actors.Add(pw.Export(cls("Brush"), "Brush0", New Buf(pw).ObjP("Brush", brush).None()))
        pw.Export(cls("Model"), "Model1", Model(pw, tex, iLightMap, True), 0, modelFlags)
        ' The count appears twice because GetActorList sizes its array from the first and drops
        ' the second.
        Dim level = New Buf(pw).None().I(actors.Count, actors.Count)
        actors.ForEach(Sub(a) level.CI(a))
        pw.Export(cls("Level"), "MyLevel", level)
        Return pw.Save(Path.Combine(dir, "DM-Test.unr"))
    End Function

    ''' <summary>
    ''' A brush model with only its Polys, or a level model of one square surface and node.
    ''' </summary>
    Private Shared Function Model(ByVal pw As PkgWriter, ByVal ref As Integer, ByVal iLightMap As Integer, ByVal level As Boolean) As Buf
        ' GetModel skips 25 + 16 = 41 bytes after the properties, and New Integer(40) {} has 41
        ' zeros.
        Dim b = New Buf(pw).None().U8(New Integer(40) {})
        ' A brush model has empty vector, point, node, surface and vertex arrays, a dropped Int32
        ' and zero zones, then the Polys reference and empty tail arrays.
        If Not level Then Return b.CI(0).CI(0).CI(0).CI(0).CI(0).I(0, 0).CI(ref).CI(0).CI(0).CI(0).CI(0).CI(0).CI(0).I(0, 0)
        b.CI(3).F(0, 0, -1, 1, 0, 0, 0, 1, 0).CI(4).F(0, 0, 0, 64, 0, 0, 64, 64, 0, 0, 64, 0)
        ' One node with plane (0,0,1,0), ZoneMask 1, three child indices of -1, zones 1 and 1, and
        ' 4 vertices.
        b.CI(1).F(0, 0, 1, 0).I(1, 0).U8(0).CI(0).CI(0).CI(-1).CI(-1).CI(-1).CI(0).CI(0).U8(1, 1, 4).I(0, 0)
        ' One surface: the texture, flags 32768, vectors 0, 1 and 2, and iLightMap, which the
        ' error test sets to 5.
        b.CI(1).CI(ref).I(32768).CI(0).CI(0).CI(1).CI(2).CI(iLightMap).CI(0).U8(0, 0, 0, 0).CI(0)
        b.CI(4).CI(0).CI(0).CI(1).CI(0).CI(2).CI(0).CI(3).CI(0)
        ' A dropped Int32 and one zone, then counts of zero until two hull items (8 bytes), one
        ' leaf with VisibleZones 1, and no lights.
        b.I(0, 1).CI(0).I(0, 0, 0, 0).CI(0).CI(0).CI(0).CI(0).CI(2).I(7, 9).CI(1).CI(0).CI(0).CI(0).I(1, 0).CI(0)
        Return b.I(0, 0)
    End Function

    <Fact>
    Public Sub WritesT3dAndBsp()
        Dim dir = PkgWriter.TempDir()
        Assert.Contains("Exporting the level...", PkgWriter.Run(MakeMap(dir, -1)))
        Dim t3d = File.ReadAllText(Path.Combine(dir, "DM-Test.t3d")).Replace(vbCrLf, vbLf)
        Assert.StartsWith("Begin Map" & vbLf & "Begin Actor Class=PlayerStart Name=PlayerStart0" & vbLf &
            "Location=(X=128.000000,Y=-64.500000,Z=0.000000)" & vbLf & "Rotation=(Pitch=0,Yaw=16384,Roll=0)" & vbLf &
            "Skins(1)=Texture'Engine.DefaultTexture'" & vbLf & "End Actor" & vbLf & "Begin Actor Class=Mover Name=Mover0" & vbLf &
            "Begin Brush Name=Model2" & vbLf & "Begin PolyList" & vbLf & "Begin Polygon Texture=Engine.DefaultTexture Flags=32" & vbLf &
            "Origin +00000.000000,+00000.000000,+00000.000000" & vbLf & "Normal +00000.000000,+00000.000000,+00001.000000", t3d)
        Assert.Contains("Pan U=16 V=0" & vbLf & "Vertex +00001.000000,+00002.000000,+00003.000000" & vbLf, t3d)
        Assert.EndsWith("End PolyList" & vbLf & "End Brush" & vbLf & "Brush=Model'DM-Test.Model2'" & vbLf & "End Actor" & vbLf & "End Map" & vbLf, t3d)
        Using r As New BinaryReader(File.OpenRead(Path.Combine(dir, "DM-Test.bsp")))
            Assert.Equal(&H18, r.ReadInt32())
            ' Each count covers two zero-terminated strings, so the loop runs twice the count.
            For k = 1 To r.ReadInt32() * 2
                FxTests.ZString(r)
            Next
            r.ReadBytes(r.ReadInt32() * 12)
            r.ReadBytes(r.ReadInt32() * 12)
            ' Verts, no lights, no light bits, no light maps, one surface.
            Assert.Equal({4, 0, 1, 2, 3, 0, 0, 0, 1}, Enumerable.Range(0, 9).Select(Function(k) r.ReadInt32()))
            Assert.Equal("Engine.DefaultTexture", FxTests.ZString(r))
            r.ReadBytes(4 * 2 + 12 * 4 + 4)
            Assert.Equal(1, r.ReadInt32())
        End Using
    End Sub

    <Fact>
    Public Sub BadReferenceStopsTheBsp()
        ' iLightMap 5 points past the model's empty light map list.
        Assert.Contains("ERROR: Invalid BspSurf.iLightMap", PkgWriter.Run(MakeMap(PkgWriter.TempDir(), 5)))
    End Sub

    <Fact>
    Public Sub NoLevelModelStillWritesT3d()
        Dim dir = PkgWriter.TempDir()
        Dim output = PkgWriter.Run(MakeMap(dir, -1, 0))
        Assert.Contains("Level model not found." & vbLf & "Finished.", output.Replace(vbCrLf, vbLf))
        ' The t3d is still written in full, while the bsp file is never created.
        Assert.EndsWith("End Map", File.ReadAllText(Path.Combine(dir, "DM-Test.t3d")).TrimEnd())
        Assert.False(File.Exists(Path.Combine(dir, "DM-Test.bsp")))
    End Sub
End Class
