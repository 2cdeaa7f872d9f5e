Namespace Models
    Public Class Plane
        Public X, Y, Z, W As Single
    End Class

    Public Class Node
        Public Plane As New Plane
        ''' <summary>
        ''' Read by GetModel as one Int64 straight after the four plane singles.
        ''' </summary>
        Public ZoneMask As Long
        Public NodeFlags, iZone0, iZone1, NumVertices As Byte
        ''' <summary>
        ''' iCollisionBound keeps only the first of the two compact indices GetModel reads at that
        ''' point; the second is dropped.
        ''' </summary>
        Public iVertPool, iSurf, iChild0, iChild1, iChild2, iCollisionBound, iLeaf0, iLeaf1 As Integer
    End Class

    Public Class Surf
        ''' <summary>
        ''' iLightMap keeps the first of two compacts read there, and PanV is followed by one more
        ''' compact that is read and dropped.
        ''' </summary>
        Public Texture, PolyFlags, pBase, vNormal, vTextureU, vTextureV, iLightMap As Integer
        Public PanU, PanV As Short
    End Class

    Public Class Vert
        Public pVertex As Integer
    End Class

    Public Class Zone
        Public ZoneActor As Integer
    End Class

    Public Class Leaf
        Public VisibleZones As Long
    End Class

    Public Class LightMap
        Public DataOffset, UClamp, VClamp, iLightActors As Integer
        Public Pan As Vector
        Public UScale, VScale As Single
    End Class

    ''' <summary>
    ''' Bytes with their size, as the .bsp writes the leaf hulls.
    ''' </summary>
    Public Class ByteList
        Inherits MemoryStream

        Public ReadOnly Property Size As Integer
            Get
                ' CInt throws OverflowException once the stream grows past Integer.MaxValue bytes.
                Return CInt(Length)
            End Get
        End Property
    End Class

    Public Class Model
        Public Name As String
        Public Level As PackageClasses.Package
        Public Vectors As New List(Of Vector)
        Public Points As New List(Of Vector)
        Public Nodes As New List(Of Node)
        Public Surfs As New List(Of Surf)
        Public Verts As New List(Of Vert)
        Public Zones As New List(Of Zone)
        ''' <summary>
        ''' Only the compact reference GetModel reads; no polygons are loaded into it.
        ''' </summary>
        Public Polys As Integer
        Public LightMaps As New List(Of LightMap)
        Public LightBits As Byte()
        ''' <summary>
        ''' GetModel fills this with one Write, so the stream position ends at the end of the hull
        ''' bytes.
        ''' </summary>
        Public LeafHulls As New ByteList
        Public Leaves As New List(Of Leaf)
        Public Lights As New List(Of Integer)
    End Class
End Namespace
