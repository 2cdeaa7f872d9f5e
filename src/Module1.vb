' Extracts assets from the Unreal packages given on the command line into files next to each
' package, then exports the level if the package contains one. Main reads the options into
' module-level fields and then calls ExtractPackage once per package, making that package's folder
' the current directory first. ExtractPackage walks the export table and sends each supported
' class to a Save routine that writes its own file format. SaveLevel writes actors to a .t3d text
' file and the level model to a binary .bsp file. All relative paths, temp files included, depend
' on the current directory that Main sets.
Imports System.IO
Imports System.Drawing.Imaging
Imports UPLib
Imports UPLib.ResExporters

Module Module1
    ''' <summary>
    ''' Sent to the JPEG encoder as its quality parameter; "-jpg-quality=" replaces the default of
    ''' 95. The JPG and OGG flags below are set only by their command-line switches and stay False
    ''' otherwise.
    ''' </summary>
    Private JPGQuality As Long = 95
    Private JPG As Boolean
    Private OGG As Boolean

    ''' <summary>
    ''' Resolves against the executable's folder rather than the current directory, because Main
    ''' moves the current directory to each package's folder; used to locate oggenc.exe.
    ''' </summary>
    Private Function InMyDir(ByVal path As String) As String
        Return System.IO.Path.Combine(My.Application.Info.DirectoryPath, path)
    End Function

    ''' <summary>
    ''' Both paths are resolved against the current directory, so a relative baseFolder such as
    ''' "Foo" means the folder named Foo next to the package being extracted.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Try
            ' The separator appended to root stops sibling folders from matching: with root
            ' "C:\Maps\Foo\", the target "C:\Maps\FooBar\x" fails, and "./Foo/Textures/../../x"
            ' resolves to "C:\Maps\x" and fails too.
            Dim root = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim full = System.IO.Path.GetFullPath(target)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            ' GetFullPath throws on malformed paths, for example names with invalid characters;
            ' these count as outside, so the caller reports the name and skips that export.
            Return False
        End Try
    End Function

    Private Sub WriteRed(ByVal msg As String)
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine(msg)
        Console.ResetColor()
    End Sub

    ''' <summary>
    ''' Returns the first installed codec whose FormatID equals the format's Guid, or Nothing when
    ''' no codec matches.
    ''' </summary>
    Private Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo
        Dim codecs As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Builds a parameter list with one entry, the quality from JPGQuality, and saves through the
    ''' JPEG codec found by GetEncoder.
    ''' </summary>
    Sub SaveJPG(ByVal bmp As System.Drawing.Bitmap, ByVal [file] As String)
        Dim ImageCodecInfo As System.Drawing.Imaging.ImageCodecInfo
        Dim Encoder As System.Drawing.Imaging.Encoder
        Dim EncoderParameter As System.Drawing.Imaging.EncoderParameter
        Dim EncoderParameters As System.Drawing.Imaging.EncoderParameters

        ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)
        Encoder = System.Drawing.Imaging.Encoder.Quality
        EncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
        EncoderParameter = New System.Drawing.Imaging.EncoderParameter(Encoder, JPGQuality)
        EncoderParameters.Param(0) = EncoderParameter
        bmp.Save([file], ImageCodecInfo, EncoderParameters)
    End Sub


    ''' <summary>
    ''' Names are relative to the current directory. i is incremented before its first use, so the
    ''' sequence is "temp.wav", then "temp2.wav", "temp3.wav" and so on, stopping at the first name
    ''' that does not exist yet.
    ''' </summary>
    Private Function GetTempFile(ByVal [extension] As String) As String
        Dim o = "temp" & [extension]
        Dim i = 1
        Do While IO.File.Exists(o)
            i += 1
            o = "temp" & i & [extension]
        Loop
        Return o
    End Function

    ''' <summary>
    ''' Each argument is checked as an existing file before it is checked as an option. Arguments
    ''' that match neither are ignored, and options are compared case-insensitively.
    ''' </summary>
    Sub Main()
        Dim inputs As New List(Of String)
        For Each arg In My.Application.CommandLineArgs
            If IO.File.Exists(arg) Then
                ' Stored as a full path because the current directory changes between packages,
                ' which would break a relative path given later.
                inputs.Add(Path.GetFullPath(arg))
            ElseIf arg.ToLower = "-jpg" Then
                JPG = True
            ElseIf arg.ToLower = "-ogg" Then
                OGG = True
            ElseIf arg.ToLower.StartsWith("-jpg-quality=") Then
                ' 13 is the length of "-jpg-quality=", so "-jpg-quality=80" gives 80.
                JPGQuality = CLng(arg.Substring(13))
            End If
        Next
        If inputs.Count = 0 Then
            Console.WriteLine("UnExtract" & vbNewLine & _
                            "by Selritec, 2021" & vbNewLine & _
                            vbNewLine & _
                            "Usage:" & vbNewLine & _
                            "Drag and drop one or more Unreal packages on the icon. The following assets will be extracted: BSP and actors, Texture, FireTexture, WetTexture, Font, Sound." & vbNewLine & _
                            vbNewLine & _
                            "Advanced usage:" & vbNewLine & _
                            "unextract [options] input [input2...]" & vbNewLine & _
                            "-jpg: Save opaque textures as JPG. May break masking." & vbNewLine & _
                            "-jpg-quality=num: Change JPG quality (0-100, default is 95)" & vbNewLine & _
                            "-ogg: Save all sounds as OGG (instead of WAV). There shouldn't be a noticeable " & _
                            " quality loss.")
            Console.WriteLine("Press any key to close...")
            Console.ReadKey(True)

        Else
            For Each p In inputs
                ' Relative output, temp files and the level files are created here, so each
                ' package's results sit beside that package.
                My.Computer.FileSystem.CurrentDirectory = Path.GetDirectoryName(p)
                ExtractPackage(p)
            Next
            Console.ForegroundColor = ConsoleColor.Green
            Console.WriteLine("Finished.")
            Console.ResetColor()
            Console.WriteLine("Press any key to close...")
            Console.ReadKey(True)
        End If
    End Sub

    ''' <summary>
    ''' Output goes to a folder named after the package file without its extension. For example,
    ''' "Foo.utx" exports into "./Foo/Textures/..." and "./Foo/Sounds/...".
    ''' </summary>
    Sub ExtractPackage(ByVal file As String)
        Console.WriteLine("Extracting " + file + "...")
        Dim outputRoot = "."
        Dim pkg As New UPLib.PackageClasses.Package(file)


        Dim folder = Path.GetFileNameWithoutExtension(file)

        For i = 0 To pkg.ExportTable.Count - 1
            Dim exp = pkg.ExportTable(i)
            ' Exports named "None" are skipped before any class dispatch.
            If Utils.NameEq(exp.ObjectNameStr, "None") Then
                Continue For
            End If
            ' This first Select only logs and creates the package folder for the supported
            ' classes; the second Select does the actual export.
            Select Case exp.ClassNameStr
                Case "Texture", "Sound", "FireTexture", "WetTexture", "Font"
                    ' i + 1 is passed because object references in this package model are 1-based
                    ' export indexes. The same convention appears elsewhere as ExportTable(ref -
                    ' 1).
                    Console.WriteLine("Exporting " + pkg.GetFullObjectName(i + 1, True) + "...")
                    If Not Directory.Exists(folder) Then
                        Directory.CreateDirectory(folder)
                    End If
            End Select
            Select Case exp.ClassNameStr
                Case "Texture"
                    Dim tex = GetTexture(exp)
                    Dim bmp = tex.ToBitmap(, True)
                    Dim pkgDir = ""
                    Dim pkgIndex = exp.Package
                    ' A non-zero Package reference adds a subfolder named after the enclosing
                    ' object, e.g. "Foo/Textures/Grp/Name". At zero the file goes directly in
                    ' Textures.
                    If pkgIndex <> 0 Then
                        pkgDir = pkg.GetShortObjectName(pkgIndex) & "/"
                    End If
                    Dim fn = Path.Combine(outputRoot, folder + "/Textures/" + pkgDir + exp.ObjectNameStr)
                    ' The object name comes from the package and may contain path segments such as
                    ' "..", so the combined path is checked before anything is written.
                    If Not IsInsideFolder(folder, fn) Then
                        WriteRed("ERROR: Invalid object name " + exp.ObjectNameStr)
                        Continue For
                    End If
                    Directory.CreateDirectory(folder + "/Textures/" + pkgDir)
                    ' Not binds tighter than Or here. PNG is used when -jpg is off, or when the
                    ' texture is masked or alpha-blended, since those need transparency. Only
                    ' opaque textures become JPG.
                    If Not JPG Or tex.bMasked Or tex.Props.GetBool("bAlphaBlend", False) Then
                        bmp.Save(fn + ".png", System.Drawing.Imaging.ImageFormat.Png)
                    Else
                        SaveJPG(bmp, fn + ".jpg")
                    End If
                    bmp.Dispose()
                    ' Properties go into a sibling .ini file sharing the image's base name.
                    SaveTexProps(exp, fn + ".ini")
                Case "FireTexture"
                    Dim pkgDir = ""
                    Dim pkgIndex = exp.Package
                    If pkgIndex <> 0 Then
                        pkgDir = pkg.GetShortObjectName(pkgIndex) & "/"
                    End If
                    Dim fn = Path.Combine(outputRoot, folder + "/Textures/" + pkgDir + exp.ObjectNameStr)
                    If Not IsInsideFolder(folder, fn) Then
                        WriteRed("ERROR: Invalid object name " + exp.ObjectNameStr)
                        Continue For
                    End If
                    Directory.CreateDirectory(folder + "/Textures/" + pkgDir)
                    ' FireTexture and WetTexture are written in their own binary formats rather
                    ' than as images, each with the same .ini of properties.
                    SaveFireTexture(exp, fn + ".firet")
                    SaveTexProps(exp, fn + ".ini")
                Case "WetTexture"
                    Dim pkgDir = ""
                    Dim pkgIndex = exp.Package
                    If pkgIndex <> 0 Then
                        pkgDir = pkg.GetShortObjectName(pkgIndex) & "/"
                    End If
                    Dim fn = Path.Combine(outputRoot, folder + "/Textures/" + pkgDir + exp.ObjectNameStr)
                    If Not IsInsideFolder(folder, fn) Then
                        WriteRed("ERROR: Invalid object name " + exp.ObjectNameStr)
                        Continue For
                    End If
                    Directory.CreateDirectory(folder + "/Textures/" + pkgDir)
                    SaveWetTexture(exp, fn + ".wett")
                    SaveTexProps(exp, fn + ".ini")
                Case "Font"
                    Dim pkgDir = ""
                    Dim pkgIndex = exp.Package
                    If pkgIndex <> 0 Then
                        pkgDir = pkg.GetShortObjectName(pkgIndex) & "/"
                    End If
                    Dim fn = Path.Combine(outputRoot, folder + "/Textures/" + pkgDir + exp.ObjectNameStr)
                    If Not IsInsideFolder(folder, fn) Then
                        WriteRed("ERROR: Invalid object name " + exp.ObjectNameStr)
                        Continue For
                    End If
                    Directory.CreateDirectory(folder + "/Textures/" + pkgDir)
                    ' Fonts get only the .font file; SaveFont prints an error when neither layout
                    ' attempt succeeds.
                    SaveFont(exp, fn + ".font")

                Case "Sound"
                    Dim pkgDir = ""
                    Dim pkgIndex = exp.Package
                    If pkgIndex <> 0 Then
                        pkgDir = pkg.GetShortObjectName(pkgIndex) & "/"
                    End If
                    Dim fn = Path.Combine(outputRoot, folder + "/Sounds/" + pkgDir + exp.ObjectNameStr)
                    If Not IsInsideFolder(folder, fn) Then
                        WriteRed("ERROR: Invalid object name " + exp.ObjectNameStr)
                        Continue For
                    End If
                    Directory.CreateDirectory(folder + "/Sounds/" + pkgDir)
                    If OGG Then
                        ' Both temp names are taken before either file exists. The .ogg name is
                        ' free when chosen and is only filled by the encoder.
                        Dim tmpwav = GetTempFile(".wav")
                        Dim tmpogg = GetTempFile(".ogg")
                        IO.File.WriteAllBytes(tmpwav, GetSound(exp))
                        ' Waits for the encoder to exit (no timeout), so the temp .wav is only
                        ' deleted and the .ogg only moved after encoding finishes.
                        Shell("""" & InMyDir("oggenc.exe") & """ -o " & tmpogg & " " & tmpwav, AppWinStyle.MinimizedFocus, True, -1)
                        IO.File.Delete(tmpwav)
                        ' File.Move fails if the .ogg already exists, so an earlier one is replaced.
                        IO.File.Delete(fn + ".ogg")
                        IO.File.Move(tmpogg, fn + ".ogg")
                    Else
                        IO.File.WriteAllBytes(fn + ".wav", GetSound(exp))
                    End If
            End Select
        Next

        ' Runs after all exports; the .t3d and .bsp files are named after the package and are
        ' written in the current directory, not inside the export folder.
        If IsALevel(pkg) Then
            Console.WriteLine("Exporting the level...")
            SaveLevel(pkg, folder + ".t3d", folder + ".bsp")
        End If
    End Sub

    ''' <summary>
    ''' Writes one "Name=Value" line per property, except the dimension, palette and timing entries
    ''' listed below.
    ''' </summary>
    Sub SaveTexProps(ByVal tex As UPLib.PackageClasses.ExportTableItem, ByVal [file] As String)
        ' GetProperties reads from the export's data stream, which earlier calls may have moved,
        ' so the stream is rewound first.
        tex.Data.R.BaseStream.Position = 0
        Dim p = tex.GetProperties
        Dim sw As StreamWriter = Nothing
        For i = 0 To p.Props.Count - 1
            Select Case p.Props(i).NameStr.ToLower
                Case "palette", "usize", "vsize", "ubits", "vbits", "uclamp", "vclamp", "mipzero", "maxcolor", _
                    "internaltime"
                    Continue For
            End Select
            ' The writer is created on the first property that is kept, so no .ini exists when
            ' every property is filtered out or there are none.
            If sw Is Nothing Then
                sw = New StreamWriter([file])
            End If
            sw.WriteLine(p.Props(i).NameStr & "=" & p.GetValueStr(i))
        Next
        If Not sw Is Nothing Then
            sw.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes a version-1 header, a fixed 256-entry ARGB palette, the fire settings, then raw cache
    ''' bytes taken from the export's native data.
    ''' </summary>
    Sub SaveFireTexture(ByVal ft As UPLib.PackageClasses.ExportTableItem, ByVal [file] As String)
        ft.Data.R.BaseStream.Position = 0
        Dim p = ft.GetProperties
        Using bw As New BinaryWriter(New FileStream([file], FileMode.Create, FileAccess.Write))
            'HEADER
            bw.Write(1) 'version
            bw.Write(p.GetInt("USize"))
            bw.Write(p.GetInt("VSize"))
            Dim pal = p.GetInt("Palette")
            ' Palette is a 1-based export reference, hence the -1.
            Dim ptbl = Textures.GetPalette(ft.Pkg.ExportTable(pal - 1))
            ' Always writes exactly 256 entries. Palettes with fewer colors are padded with opaque
            ' black, keeping the layout the same size for every texture.
            For i = 0 To 255
                If i < ptbl.Length Then
                    bw.Write(ptbl(i).ToArgb)
                Else
                    bw.Write(&HFF000000)
                End If
            Next
            ' bRising is written as a Boolean and RenderHeat is truncated to one byte.
            bw.Write(p.GetBool("bRising"))
            bw.Write(CByte(p.GetInt("RenderHeat")))
            bw.Write(p.GetInt("SparksLimit"))
            ' Reads continue from where GetProperties left the reader. The fields before the mip
            ' count are skipped unread, and one Int32 among them exists only when the package
            ' version is 63 or later.
            Dim r = ft.Data.R
            r.ReadByte()
            If ft.Pkg.PackageVersion >= 63 Then
                r.ReadInt32()
            End If
            r.ReadCompact()
            r.ReadInt32()
            r.ReadInt32()
            r.ReadByte()
            r.ReadByte()
            'CACHE
            Dim NumMips = r.ReadCompact
            ' The mip count is followed by 8 bytes per mip taken straight from the stream, so
            ' NumMips = 3 copies 24 bytes.
            bw.Write(NumMips) 'nummips
            'Cache Item 1 (only the first Cache Item
            'seems to be used in FireTextures)
            bw.Write(r.ReadBytes(8 * NumMips))
        End Using
    End Sub

    ''' <summary>
    ''' Version-2 layout: sizes, source texture name, wave amplitude as a byte, then a count of
    ''' Drops entries followed by their raw bytes.
    ''' </summary>
    Sub SaveWetTexture(ByVal wt As UPLib.PackageClasses.ExportTableItem, ByVal [file] As String)
        wt.Data.R.BaseStream.Position = 0
        Dim p = wt.GetProperties
        Using bw As New UnBinaryWriter(New FileStream([file], FileMode.Create, FileAccess.Write))
            'HEADER
            bw.WriteInt32(2) 'version
            bw.WriteInt32(p.GetInt("USize"))
            bw.WriteInt32(p.GetInt("VSize"))
            ' SourceTexture is stored as a full object name rather than an index, so the file does
            ' not depend on export order.
            Dim srctex = wt.Pkg.GetFullObjectName(p.GetInt("SourceTexture"))
            bw.WriteZString(srctex)
            bw.WriteByte(CByte(p.GetInt("WaveAmp")))
            ' Drops appears as several properties with the same name. They are counted in a first
            ' pass because the count is written before the data.
            Dim numDropWaves As Integer = 0
            For Each prop In p.Props
                If Utils.StrEq(prop.NameStr, "Drops") Then numDropWaves += 1
            Next
            bw.WriteInt32(numDropWaves)

            For Each prop In p.Props
                If Utils.StrEq(prop.NameStr, "Drops") Then
                    ' Every entry must be exactly 8 bytes; otherwise the exception propagates out
                    ' of ExtractPackage.
                    If prop.RawValue.Length <> 8 Then
                        Throw New Exception("sizeof(Drops[0])<>8")
                    End If
                    bw.Write(prop.RawValue)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Tries the layout with one leading byte skipped first, then without; either attempt recreates
    ''' the output file with FileMode.Create.
    ''' </summary>
    Sub SaveFont(ByVal font As UPLib.PackageClasses.ExportTableItem, ByVal [file] As String)
        If Not SaveFontInternal(font, [file], 1) Then
            If Not SaveFontInternal(font, [file], 0) Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("Can't export font")
                Console.ResetColor()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False as soon as the data fails a sanity check or any exception is thrown, which
    ''' lets SaveFont retry with the other layout.
    ''' </summary>
    Function SaveFontInternal(ByVal font As UPLib.PackageClasses.ExportTableItem, ByVal [file] _
                              As String, ByVal hack As Integer) As Boolean
        font.Data.R.BaseStream.Position = 0
        Try
            Dim p = font.GetProperties
            ' hack is converted to Boolean, so 1 skips one byte before the page count and 0 reads
            ' it directly.
            If hack Then font.Data.R.ReadByte()
            Dim NumPages = font.Data.R.ReadCompact()
            ' A count of 0 or above 255 is taken as a sign the wrong layout was guessed.
            If NumPages = 0 Or NumPages > 255 Then
                Return False
            End If
            Using bw As New UnBinaryWriter(New FileStream([file], FileMode.Create, FileAccess.Write))
                bw.WriteInt32(16)
                bw.WriteInt32(NumPages)
                For i = 0 To NumPages - 1
                    Dim page = font.Data.R.ReadCompact
                    ' Page 0 is accepted as no texture. Other pages must be 1-based references to
                    ' exports of class Texture.
                    If page < 0 Then
                        Return False
                    ElseIf page > 0 AndAlso Not Utils.NameEq(font.Pkg.ExportTable(page - 1).ClassNameStr, "Texture") Then
                        Return False
                    End If
                    bw.WriteZString(font.Pkg.GetFullObjectName(page))
                    ' Per page, the texture name and character count are written, then the raw
                    ' character records.
                    Dim NumChars = font.Data.R.ReadCompact
                    If NumChars > 255 Then
                        Return False
                    End If
                    bw.WriteInt32(NumChars)
                    ' Each character takes four 4-byte values, so NumChars = 96 copies 1536 bytes.
                    bw.Write(font.Data.R.ReadBytes(NumChars * 4 * 4))
                Next
            End Using
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only Model exports with ObjectFlags exactly &amp;H70001 qualify. One named "Model1" wins
    ''' immediately; otherwise the candidate with the largest OriginalSize is returned, or Nothing
    ''' if none qualifies.
    ''' </summary>
    Function FindLevelModel(ByVal pkg As UPLib.PackageClasses.Package) As UPLib.PackageClasses.ExportTableItem
        Dim models As New List(Of UPLib.PackageClasses.ExportTableItem)
        For Each exp In pkg.ExportTable
            If Utils.StrEq(exp.ClassNameStr, "Model") Then
                If exp.ObjectFlags = &H70001 Then
                    If Utils.StrEq(exp.ObjectNameStr, "Model1") Then
                        Return exp
                    Else
                        models.Add(exp)
                    End If
                End If
            End If
        Next
        Dim maxsize = 0
        Dim maxexp As UPLib.PackageClasses.ExportTableItem = Nothing
        For i = 0 To models.Count - 1
            ' The comparison is strict, so on a tie the earlier export in the table is kept.
            If models(i).OriginalSize > maxsize Then
                maxsize = models(i).OriginalSize
                maxexp = models(i)
            End If
        Next
        Return maxexp
    End Function

    ''' <summary>
    ''' A package counts as a level only if it has an export named "MyLevel" of class "Level".
    ''' </summary>
    Function IsALevel(ByVal pkg As UPLib.PackageClasses.Package) As Boolean
        For Each exp In pkg.ExportTable
            If Utils.StrEq(exp.ObjectNameStr, "MyLevel") And Utils.StrEq(exp.ClassNameStr, "Level") Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' The .t3d is always produced, even when no level model is found; in that case only the
    ''' message is printed and no .bsp is written.
    ''' </summary>
    Sub SaveLevel(ByVal pkg As UPLib.PackageClasses.Package, ByVal t3dfile As String, ByVal bspfile As String)
        Dim t3d As New StreamWriter(t3dfile)
        Dim actors = pkg.GetActorList
        Dim lvlmdlexp = FindLevelModel(pkg)
        Dim lvlmdl As UPLib.Models.Model = Nothing
        If Not lvlmdlexp Is Nothing Then
            lvlmdl = GetModel(lvlmdlexp)
        Else
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Level model not found.")
            Console.ResetColor()
        End If

        Using t3d
            t3d.WriteLine("Begin Map")
            For i = 0 To actors.GetUpperBound(0)
                ' The actor list holds 1-based export references; zero entries are skipped.
                If actors(i) <> 0 Then t3d.Write(ActorToT3D(pkg.ExportTable(actors(i) - 1)))
            Next
            t3d.WriteLine("End Map")
        End Using
        ' The .t3d is closed before the binary model is written. Without a model there is no .bsp.
        If Not lvlmdl Is Nothing Then SaveLevelModel(lvlmdl, bspfile)
    End Sub

    ''' <summary>
    ''' Negates all three components. Surface normals are flipped this way in both the polygon text
    ''' and the .bsp file.
    ''' </summary>
    Public Function FlipVector(ByVal vect As UPLib.Vector) As UPLib.Vector
        Return New Vector(-vect.X, -vect.Y, -vect.Z)
    End Function

    ''' <summary>
    ''' Emits the level model as one brush actor, with one polygon per BSP node that has vertices,
    ''' taking texture and mapping data from the node's surface.
    ''' </summary>
    Public Sub WriteLevelModel(ByVal mdl As UPLib.Models.Model, ByVal stream As System.IO.StreamWriter)
        stream.WriteLine("Begin Actor Class=Brush Name=Brush0")
        stream.WriteLine("MainScale=(SheerAxis=SHEER_ZX)")
        stream.WriteLine("PostScale=(SheerAxis=SHEER_ZX)")
        stream.WriteLine("Group=""Cube""")

        stream.WriteLine("Begin Brush Name=" + mdl.Name)
        stream.WriteLine("Begin PolyList")

        For Each node In mdl.Nodes
            If node.NumVertices > 0 Then
                Dim surf = mdl.Surfs(node.iSurf)

                stream.Write("Begin Polygon")
                ' Texture, Flags and Pan lines are written only when non-zero.
                If surf.Texture <> 0 Then
                    stream.Write(" Texture=" + mdl.Level.GetFullObjectName(surf.Texture, False))
                End If
                If surf.PolyFlags <> 0 Then
                    stream.Write(" Flags=" & surf.PolyFlags)
                End If
                stream.WriteLine()
                stream.WriteLine("Origin " + mdl.Points(surf.pBase).ToT3DString)
                stream.WriteLine("Normal " + FlipVector(mdl.Vectors(surf.vNormal)).ToT3DString)
                stream.WriteLine("TextureU " + mdl.Vectors(surf.vTextureU).ToT3DString)
                stream.WriteLine("TextureV " + mdl.Vectors(surf.vTextureV).ToT3DString)
                If surf.PanU <> 0 Or surf.PanV <> 0 Then
                    stream.WriteLine("Pan U=" & surf.PanU & " V=" & surf.PanV)
                End If

                ' Walks the node's vertex pool range backwards, e.g. iVertPool 10 and NumVertices
                ' 4 give vertices 13, 12, 11, 10, together with the flipped normal above.
                For i = node.iVertPool + node.NumVertices - 1 To node.iVertPool Step -1
                    stream.WriteLine("Vertex " + mdl.Points(mdl.Verts(i).pVertex).ToT3DString)
                Next
                stream.WriteLine("End Polygon")
            End If
        Next
        stream.WriteLine("End PolyList")
        stream.WriteLine("End Brush")

        stream.WriteLine("Brush=Model'MyLevel." + mdl.Name + "'")
        stream.WriteLine("End Actor")
    End Sub

    ''' <summary>
    ''' Builds the T3D text for one actor: its class and name, the polygons of its brush if it has
    ''' one, then its properties.
    ''' </summary>
    Function ActorToT3D(ByVal act As UPLib.PackageClasses.ExportTableItem) As String
        Dim Pkg = act.Pkg
        Dim SB As New System.Text.StringBuilder
        Dim p = act.GetProperties
        Dim brush = p.GetInt("Brush")
        ' Actors of class Brush that reference a brush model produce no output at all.
        If brush <> 0 And Utils.StrEq(act.ClassNameStr, "Brush") Then
            'Constructive solid geometry brush, ignoring...
            Return ""
        End If
        SB.Append("Begin Actor Class=")
        SB.Append(act.ClassNameStr)
        SB.Append(" Name=")
        SB.AppendLine(act.ObjectNameStr)
        If brush <> 0 Then
            Dim exp = Pkg.ExportTable(brush - 1)
            SB.Append("Begin Brush Name=")
            SB.AppendLine(exp.ObjectNameStr)
            ' The brush model's Polys field is a 1-based reference to the polygon export whose
            ' text is embedded; at zero an error comment line is written in its place.
            Dim Polys = GetModel(exp).Polys
            If Polys <> 0 Then
                SB.AppendLine(GetPolys(Pkg.ExportTable(Polys - 1)).ToString())
            Else
                SB.AppendLine("; ERROR: Can't find Polys")
            End If
            SB.AppendLine("End Brush")
        End If
        For Each prop In p.ToStringList
            Select Case prop.Name.ToLower
                ' These property names are left out of the output, compared case-insensitively.
                Case "bselected", "level", "oldlocation", "region", "xlevel"
                    Continue For
            End Select
            SB.AppendLine(prop.Name & "=" & prop.Value)
        Next
        SB.AppendLine("End Actor")

        Return SB.ToString()
    End Function
    ''' <summary>
    ''' Each array is written as an Int32 count followed by its items, in a fixed order. When an
    ''' index fails validation, an error is printed and the method returns, so the file ends at that
    ''' point.
    ''' </summary>
    Sub SaveLevelModel(ByVal mdl As UPLib.Models.Model, ByVal [file] As String)
        Using bw As New UnBinaryWriter(New FileStream([file], FileMode.Create, IO.FileAccess.Write))
            bw.WriteInt32(&H18)
            Dim pkg = mdl.Level
            ' Class and object names for every export are written first, so references stored
            ' later as export numbers can be resolved from this file alone.
            bw.WriteInt32(pkg.ExportTable.Count)
            For Each o In pkg.ExportTable
                bw.WriteZString(o.ClassNameStr)
                bw.WriteZString(o.ObjectNameStr)
            Next
            bw.WriteInt32(mdl.Vectors.Count)
            For Each v In mdl.Vectors
                bw.WriteVector(v)
            Next
            bw.WriteInt32(mdl.Points.Count)
            For Each p In mdl.Points
                bw.WriteVector(p)
            Next
            bw.WriteInt32(mdl.Verts.Count)
            For Each v In mdl.Verts
                bw.WriteInt32(v.pVertex)
            Next
            bw.WriteInt32(mdl.Lights.Count)
            For Each l As Integer In mdl.Lights
                ' Light references may be 0 or any 1-based export number up to the table size.
                If l < 0 Or l > pkg.ExportTable.Count Then
                    WriteRed("ERROR: Invalid light reference")
                    Return
                End If
                bw.WriteInt32(l)
            Next
            bw.WriteInt32(mdl.LightBits.Length)
            bw.Write(mdl.LightBits)
            bw.WriteInt32(mdl.LightMaps.Count)
            For Each lm In mdl.LightMaps

                ' An offset equal to LightBits.Length points just past the data. It is written as
                ' -1 with a warning instead of being rejected.
                If lm.DataOffset < 0 Or lm.DataOffset > mdl.LightBits.Length Then
                    WriteRed("ERROR: Invalid LightMap.DataOffset")
                    Return
                ElseIf lm.DataOffset = mdl.LightBits.Length Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine("Suspicious LightMap.DataOffset")
                    Console.ResetColor()
                    bw.WriteInt32(-1)
                Else
                    bw.WriteInt32(lm.DataOffset)
                End If
                bw.WriteVector(lm.Pan)
                bw.WriteInt32(lm.UClamp)
                bw.WriteInt32(lm.VClamp)
                bw.WriteSingle(lm.UScale)
                bw.WriteSingle(lm.VScale)
                ' -1 is accepted for both iLightActors and iLightMap, and any other value must
                ' index an existing entry.
                If lm.iLightActors < -1 Or lm.iLightActors >= mdl.Lights.Count Then
                    WriteRed("ERROR: Invalid LightMap.iLightActors")
                    Return
                Else
                    bw.WriteInt32(lm.iLightActors)
                End If
            Next
            bw.WriteInt32(mdl.Surfs.Count)
            For Each s In mdl.Surfs
                ' Surfaces without a texture get an empty name instead of a full object name.
                If s.Texture = 0 Then
                    bw.WriteZString("")
                Else
                    bw.WriteZString(mdl.Level.GetFullObjectName(s.Texture))
                End If
                bw.WriteInt32(s.PolyFlags)
                If s.iLightMap < -1 Or s.iLightMap >= mdl.LightMaps.Count Then
                    WriteRed("ERROR: Invalid BspSurf.iLightMap")
                    Return
                Else
                    bw.WriteInt32(s.iLightMap)
                End If
                ' pBase, vNormal, vTextureU and vTextureV are each checked against their array
                ' before the referenced vector is written inline.
                If s.pBase < 0 Or s.pBase >= mdl.Points.Count Then
                    WriteRed("ERROR: Invalid BspSurf.pBase")
                    Return
                Else
                    bw.WriteVector(mdl.Points(s.pBase))
                End If
                If s.vNormal < 0 Or s.vNormal >= mdl.Vectors.Count Then
                    WriteRed("ERROR: Invalid BspSurf.vNormal")
                    Return
                Else
                    bw.WriteVector(FlipVector(mdl.Vectors(s.vNormal)))
                End If
                If s.vTextureU < 0 Or s.vTextureU >= mdl.Vectors.Count Then
                    WriteRed("ERROR: Invalid BspSurf.vTextureU")
                    Return
                Else
                    bw.WriteVector(mdl.Vectors(s.vTextureU))
                End If
                If s.vTextureV < 0 Or s.vTextureV >= mdl.Vectors.Count Then
                    WriteRed("ERROR: Invalid BspSurf.vTextureV")
                    Return
                Else
                    bw.WriteVector(mdl.Vectors(s.vTextureV))
                End If
                bw.WriteInt16(s.PanU)
                bw.WriteInt16(s.PanV)
            Next
            bw.WriteInt32(mdl.Nodes.Count)
            For Each n In mdl.Nodes
                bw.WriteSingle(n.Plane.X)
                bw.WriteSingle(n.Plane.Y)
                bw.WriteSingle(n.Plane.Z)
                bw.WriteSingle(n.Plane.W)
                bw.Write(n.ZoneMask)
                bw.WriteByte(n.NodeFlags)
                bw.WriteInt32(n.iVertPool)
                ' Only iSurf is range-checked among the node fields; the child, leaf and vertex
                ' pool indexes are written as they are.
                If n.iSurf < 0 Or n.iSurf >= mdl.Surfs.Count Then
                    WriteRed("ERROR: Invalid BspNode.iSurf")
                    Return
                Else
                    bw.WriteInt32(n.iSurf)
                End If
                bw.WriteInt32(n.iChild0)
                bw.WriteInt32(n.iChild1)
                bw.WriteInt32(n.iChild2)
                bw.WriteByte(n.iZone0)
                bw.WriteByte(n.iZone1)
                bw.WriteByte(n.NumVertices)
                bw.WriteInt32(n.iLeaf0)
                bw.WriteInt32(n.iLeaf1)
            Next

            bw.WriteInt32(mdl.Zones.Count)
            For Each z In mdl.Zones
                ' Zone actors use the same 1-based export range as lights, with 0 allowed.
                If z.ZoneActor < 0 Or z.ZoneActor > pkg.ExportTable.Count Then
                    WriteRed("ERROR: Invalid ZoneInfo reference")
                    Return
                Else
                    bw.Write(z.ZoneActor)
                End If
            Next
            bw.WriteInt32(mdl.Leaves.Count)
            For Each l In mdl.Leaves
                bw.Write(l.VisibleZones)
            Next
            ' The count written is LeafHulls.Size divided by 4, e.g. Size 400 writes 100, followed
            ' by the raw array.
            bw.WriteInt32(CInt(mdl.LeafHulls.Size / 4))
            bw.Write(mdl.LeafHulls.ToArray())
            ' Collision bounds follow in the same order as the node list written earlier, one per
            ' node, without a count of their own.
            For Each n In mdl.Nodes
                bw.Write(n.iCollisionBound)
            Next
        End Using
    End Sub

End Module
