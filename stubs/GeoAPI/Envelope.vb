' Stand-in for the old GeoAPI and NetTopologySuite 1.x types that the plug-in uses, which no
' package registry serves any more. It holds only the members that the plug-in calls and hands
' the geometry on to NuGet's NetTopologySuite 2.6.0.
Imports GeoAPI.Geometries
Imports NTS = NetTopologySuite.Geometries

Namespace GeoAPI.Geometries

    Public Interface IEnvelope
        ReadOnly Property MinX As Double
        ReadOnly Property MaxX As Double
        ReadOnly Property MinY As Double
        ReadOnly Property MaxY As Double
        ReadOnly Property Area As Double
        ReadOnly Property Centre As NTS.Coordinate
        Function Contains(ByVal p As NTS.Coordinate) As Boolean
        Function Contains(ByVal other As IEnvelope) As Boolean
        Function Intersects(ByVal other As IEnvelope) As Boolean
        Function Union(ByVal other As IEnvelope) As IEnvelope
    End Interface

End Namespace

Namespace GisSharpBlog.NetTopologySuite.Geometries

    Public Class Coordinate
        Inherits NTS.Coordinate

        Public Sub New(ByVal x As Double, ByVal y As Double)
            MyBase.New(x, y)
        End Sub
    End Class

    ''' <summary>
    ''' Every value is fixed at construction here, while the old NetTopologySuite Envelope could be
    ''' changed in place, for example with ExpandToInclude.
    ''' </summary>
    Public Class Envelope
        Implements IEnvelope

        Private ReadOnly Box As NTS.Envelope
        Public ReadOnly Property MinX As Double Implements IEnvelope.MinX
        Public ReadOnly Property MaxX As Double Implements IEnvelope.MaxX
        Public ReadOnly Property MinY As Double Implements IEnvelope.MinY
        Public ReadOnly Property MaxY As Double Implements IEnvelope.MaxY
        Public ReadOnly Property Area As Double Implements IEnvelope.Area
        Public ReadOnly Property Centre As NTS.Coordinate Implements IEnvelope.Centre

        Public Sub New(ByVal p1 As Coordinate, ByVal p2 As Coordinate)
            Box = New NTS.Envelope(p1, p2)
            MinX = Box.MinX
            MaxX = Box.MaxX
            MinY = Box.MinY
            MaxY = Box.MaxY
            Area = Box.Area
            Centre = Box.Centre
        End Sub

        Public Function Contains(ByVal p As NTS.Coordinate) As Boolean Implements IEnvelope.Contains
            Return Box.Contains(p)
        End Function

        Public Function Contains(ByVal other As IEnvelope) As Boolean Implements IEnvelope.Contains
            Return Box.Contains(CType(other, Envelope).Box)
        End Function

        Public Function Intersects(ByVal other As IEnvelope) As Boolean Implements IEnvelope.Intersects
            Return Box.Intersects(CType(other, Envelope).Box)
        End Function

        Public Function Distance(ByVal other As Envelope) As Double
            Return Box.Distance(other.Box)
        End Function

        ''' <summary>
        ''' The smallest box that holds both boxes.
        ''' </summary>
        Public Function Union(ByVal other As IEnvelope) As IEnvelope Implements IEnvelope.Union
            Dim both As NTS.Envelope = Box.ExpandedBy(CType(other, Envelope).Box)
            Return New Envelope(New Coordinate(both.MinX, both.MinY), New Coordinate(both.MaxX, both.MaxY))
        End Function
    End Class

End Namespace
