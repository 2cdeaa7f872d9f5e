Imports System.Drawing.Imaging
Imports UPLib.Models
Imports UPLib.PackageClasses

Namespace ResExporters
    Public Class Mip
        ''' <summary>
        ''' Palette indices, one byte per pixel; ToBitmap reads USize*VSize of them.
        ''' </summary>
        Public Data As Byte()
        Public USize, VSize As Integer
    End Class

    Public Class Texture
        Public Props As Properties
        Public bMasked As Boolean
        Public Mips As New List(Of Mip)
        Public Palette As Color()

        ''' <summary>
        ''' The P8 mip through the palette; with alpha, a masked texture's index 0 is transparent.
        ''' </summary>
        Public Function ToBitmap(Optional ByVal mip As Integer = 0, Optional ByVal alpha As Boolean = False) As Bitmap
            Dim m = Mips(mip)
            ' One ARGB Int32 per pixel, matching the 32bppArgb layout below.
            Dim px(m.USize * m.VSize - 1) As Integer
            For i = 0 To px.Length - 1
                ' With alpha on a masked texture, index 0 becomes 0, which is transparent black;
                ' every other pixel takes its palette colour, which is opaque because GetPalette
                ' sets alpha to 255.
                px(i) = If(alpha And bMasked And m.Data(i) = 0, 0, Palette(m.Data(i)).ToArgb())
            Next
            Dim bmp As New Bitmap(m.USize, m.VSize, PixelFormat.Format32bppArgb)
            Dim bd = bmp.LockBits(New Rectangle(0, 0, m.USize, m.VSize), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            For y = 0 To m.VSize - 1
                ' Copied one row at a time to bd.Scan0 plus y*Stride, so the copy is correct
                ' whatever padding the bitmap's rows have.
                Runtime.InteropServices.Marshal.Copy(px, y * m.USize, bd.Scan0 + y * bd.Stride, m.USize)
            Next
            ' The pixels are committed on unlock, so this must come before the bitmap is returned.
            bmp.UnlockBits(bd)
            Return bmp
        End Function
    End Class

    Public Module Textures
        Public Function GetTexture(ByVal exp As ExportTableItem) As Texture
            Dim r = exp.Data.R
            ' Position 0 makes GetProperties skip a state frame, the same as ClassData would.
            r.BaseStream.Position = 0
            Dim t As New Texture With {.Props = exp.GetProperties()}
            t.bMasked = t.Props.GetBool("bMasked")
            ' The upper bound is read once. Each mip is then an Int32 dropped from version 63, a
            ' compact data length and its bytes, Int32 USize and VSize, and two bytes dropped.
            For i = 1 To r.ReadCompact()
                If exp.Pkg.PackageVersion >= 63 Then r.ReadInt32()
                Dim m As New Mip With {.Data = r.ReadBytes(r.ReadCompact()), .USize = r.ReadInt32(), .VSize = r.ReadInt32()}
                r.ReadBytes(2)
                t.Mips.Add(m)
            Next
            ' GetInt returns reference+1-style values, so subtracting 1 indexes ExportTable; this
            ' requires the palette to be an export of the same package, since 0 or a negative
            ' import reference indexes out of range and throws.
            t.Palette = GetPalette(exp.Pkg.ExportTable(t.Props.GetInt("Palette") - 1))
            Return t
        End Function

        ''' <summary>
        ''' A Palette export's colours, opaque.
        ''' </summary>
        Public Function GetPalette(ByVal exp As ExportTableItem) As Color()
            Dim r = exp.ClassData()
            ' A compact count, then four bytes per entry. Only the first three are used, as R, G
            ' and B, so bytes 1,2,3,0 become &HFF010203.
            Dim c(r.ReadCompact() - 1) As Color
            For i = 0 To c.Length - 1
                Dim b = r.ReadBytes(4)
                c(i) = Color.FromArgb(255, b(0), b(1), b(2))
            Next
            Return c
        End Function
    End Module

    Public Module Sounds
        ''' <summary>
        ''' The sound's data as stored: a whole WAV file.
        ''' </summary>
        Public Function GetSound(ByVal exp As ExportTableItem) As Byte()
            Dim r = exp.ClassData()
            ' After the properties, one compact and (from version 63) one Int32 are dropped; then
            ' a compact length gives the size of the returned bytes.
            r.ReadCompact()
            If exp.Pkg.PackageVersion >= 63 Then r.ReadInt32()
            Return r.ReadBytes(r.ReadCompact())
        End Function
    End Module

    Public Class Polygon
        Public Origin, Normal, TextureU, TextureV As Vector
        Public Vertices As New List(Of Vector)
        Public PolyFlags, Texture As Integer
        Public PanU, PanV As Short
    End Class

    Public Class Polys
        ''' <summary>
        ''' Used to resolve each polygon's Texture reference to a dotted name without a class
        ''' prefix.
        ''' </summary>
        Public Pkg As Package
        Public Items As New List(Of Polygon)

        ''' <summary>
        ''' The T3D PolyList, each polygon as WriteLevelModel writes one, vertices in stored order.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder
            sb.Append("Begin PolyList")
            For Each p In Items
                sb.AppendLine().Append("Begin Polygon")
                ' Texture and Flags are written only when they are non-zero, and on the Begin
                ' Polygon line itself, for example "Begin Polygon Texture=Engine.DefaultTexture
                ' Flags=32".
                If p.Texture <> 0 Then sb.Append(" Texture=" & Pkg.GetFullObjectName(p.Texture))
                If p.PolyFlags <> 0 Then sb.Append(" Flags=" & p.PolyFlags)
                sb.AppendLine().AppendLine("Origin " & p.Origin.ToT3DString())
                sb.AppendLine("Normal " & p.Normal.ToT3DString())
                sb.AppendLine("TextureU " & p.TextureU.ToT3DString())
                sb.AppendLine("TextureV " & p.TextureV.ToT3DString())
                ' A Pan line is written when either value is non-zero, so U=16 V=0 still produces
                ' "Pan U=16 V=0".
                If p.PanU <> 0 Or p.PanV <> 0 Then sb.AppendLine("Pan U=" & p.PanU & " V=" & p.PanV)
                For Each v In p.Vertices
                    sb.AppendLine("Vertex " & v.ToT3DString())
                Next
                sb.Append("End Polygon")
            Next
            ' The result ends with "End PolyList" and no trailing line break.
            Return sb.AppendLine().Append("End PolyList").ToString()
        End Function
    End Class

    Public Module Levels
        ''' <summary>
        ''' Returns v; the other arguments are fields that are read and dropped.
        ''' </summary>
        Private Function Keep(Of T)(ByVal v As T, ByVal ParamArray dropped As Object()) As T
            ' VB evaluates arguments left to right, so v is read first and the dropped fields
            ' follow it in stream order; Keep(r.ReadCompact(), r.ReadCompact()) keeps the first of
            ' two consecutive compacts.
            Return v
        End Function

        Private Function ReadArray(Of T)(ByVal r As UnReader, ByVal item As Func(Of T)) As List(Of T)
            Dim l As New List(Of T)
            ' The compact count is evaluated once, and item runs that many times on the same
            ' reader, so item must consume exactly one element.
            For i = 1 To r.ReadCompact()
                l.Add(item())
            Next
            Return l
        End Function

        ''' <summary>
        ''' A Model export in full.
        ''' </summary>
        Public Function GetModel(ByVal exp As ExportTableItem) As Model
            Dim r = exp.ClassData()
            Dim m As New Model With {.Name = exp.ObjectNameStr, .Level = exp.Pkg}
            ' Skips 41 bytes after the properties, before the first array.
            r.ReadBytes(25 + 16)
            m.Vectors = ReadArray(Of Vector)(r, AddressOf r.ReadVector)
            m.Points = ReadArray(Of Vector)(r, AddressOf r.ReadVector)
            ' Each initializer's reads run in the order written, so reordering members here would
            ' misread the stream.
            m.Nodes = ReadArray(r, Function() New Node With {
                .Plane = New Plane With {.X = r.ReadSingle(), .Y = r.ReadSingle(), .Z = r.ReadSingle(), .W = r.ReadSingle()},
                .ZoneMask = r.ReadInt64(), .NodeFlags = r.ReadByte(), .iVertPool = r.ReadCompact(),
                .iSurf = r.ReadCompact(), .iChild0 = r.ReadCompact(), .iChild1 = r.ReadCompact(),
                .iChild2 = r.ReadCompact(), .iCollisionBound = Keep(r.ReadCompact(), r.ReadCompact()),
                .iZone0 = r.ReadByte(), .iZone1 = r.ReadByte(), .NumVertices = r.ReadByte(),
                .iLeaf0 = r.ReadInt32(), .iLeaf1 = r.ReadInt32()})
            m.Surfs = ReadArray(r, Function() New Surf With {.Texture = r.ReadCompact(), .PolyFlags = r.ReadInt32(),
                .pBase = r.ReadCompact(), .vNormal = r.ReadCompact(), .vTextureU = r.ReadCompact(),
                .vTextureV = r.ReadCompact(), .iLightMap = Keep(r.ReadCompact(), r.ReadCompact()),
                .PanU = r.ReadInt16(), .PanV = Keep(r.ReadInt16(), r.ReadCompact())})
            m.Verts = ReadArray(r, Function() New Vert With {.pVertex = Keep(r.ReadCompact(), r.ReadCompact())})
            ' An Int32 is dropped, and the zone count that follows is an Int32, not a compact;
            ' each zone keeps its compact actor and drops two Int64s.
            r.ReadInt32()
            For i = 1 To r.ReadInt32()
                m.Zones.Add(New Zone With {.ZoneActor = Keep(r.ReadCompact(), r.ReadInt64(), r.ReadInt64())})
            Next
            m.Polys = r.ReadCompact()
            m.LightMaps = ReadArray(r, Function() New LightMap With {.DataOffset = r.ReadInt32(), .Pan = r.ReadVector(),
                .UClamp = r.ReadCompact(), .VClamp = r.ReadCompact(), .UScale = r.ReadSingle(), .VScale = r.ReadSingle(),
                .iLightActors = r.ReadInt32()})
            m.LightBits = r.ReadBytes(r.ReadCompact())
            ' A compact count of 25-byte items is skipped whole.
            r.ReadBytes(25 * r.ReadCompact())
            ' The compact counts 4-byte items, so 2 reads 8 bytes.
            Dim hulls = r.ReadBytes(4 * r.ReadCompact())
            m.LeafHulls.Write(hulls, 0, hulls.Length)
            m.Leaves = ReadArray(r, Function()
                                        ' Three compacts per leaf are read and dropped before
                                        ' VisibleZones.
                                        Keep(r.ReadCompact(), r.ReadCompact(), r.ReadCompact())
                                        Return New Leaf With {.VisibleZones = r.ReadInt64()}
                                    End Function)
            m.Lights = ReadArray(Of Integer)(r, AddressOf r.ReadCompact)
            Return m
        End Function

        ''' <summary>
        ''' A Polys export: the brush polygons.
        ''' </summary>
        Public Function GetPolys(ByVal exp As ExportTableItem) As Polys
            Dim r = exp.ClassData()
            Dim res As New Polys With {.Pkg = exp.Pkg}
            ' The first Int32 is the polygon count, and a second Int32 is dropped.
            Dim num = r.ReadInt32()
            r.ReadInt32()
            For i = 1 To num
                ' Each polygon is a compact vertex count, four vectors, the vertices, Int32 flags,
                ' one dropped compact, the texture compact, three dropped compacts, then PanU and
                ' PanV as Int16.
                Dim n = r.ReadCompact()
                Dim p As New Polygon With {.Origin = r.ReadVector(), .Normal = r.ReadVector(), .TextureU = r.ReadVector(), .TextureV = r.ReadVector()}
                For k = 1 To n
                    p.Vertices.Add(r.ReadVector())
                Next
                p.PolyFlags = r.ReadInt32()
                r.ReadCompact()
                p.Texture = r.ReadCompact()
                r.ReadCompact()
                r.ReadCompact()
                r.ReadCompact()
                p.PanU = r.ReadInt16()
                p.PanV = r.ReadInt16()
                res.Items.Add(p)
            Next
            Return res
        End Function
    End Module
End Namespace
