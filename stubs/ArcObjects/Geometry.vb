' Stand-in for ArcGIS Desktop's geometry library: envelopes, points and spatial references with
' plain arithmetic. There is no projection engine.
Namespace ESRI.ArcGIS.Geometry

    Public Interface IPoint
        Property X As Double
        Property Y As Double
        Sub PutCoords(x As Double, y As Double)
    End Interface

    Public Class Point
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub PutCoords(x As Double, y As Double) Implements IPoint.PutCoords
            Me.X = x : Me.Y = y
        End Sub
    End Class

    Public Interface IEnvelope
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Property LowerLeft As IPoint
        Property UpperRight As IPoint
        ReadOnly Property UpperLeft As IPoint
        ReadOnly Property IsEmpty As Boolean
        Sub PutCoords(xMin As Double, yMin As Double, xMax As Double, yMax As Double)
        Sub Intersect(other As IEnvelope)
        Sub Union(other As IEnvelope)
    End Interface

    Public Interface IEnvelope2
        Inherits IEnvelope
    End Interface

    ''' <summary>An axis-aligned rectangle; a new one is empty until its four sides are set.</summary>
    Public Class Envelope
        Implements IEnvelope2
        Public Property XMin As Double = Double.NaN Implements IEnvelope.XMin
        Public Property XMax As Double = Double.NaN Implements IEnvelope.XMax
        Public Property YMin As Double = Double.NaN Implements IEnvelope.YMin
        Public Property YMax As Double = Double.NaN Implements IEnvelope.YMax

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IEnvelope.IsEmpty
            Get
                Return Double.IsNaN(XMin + XMax + YMin + YMax)
            End Get
        End Property

        Public Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return Corner(XMin, YMin)
            End Get
            Set(value As IPoint)
                XMin = value.X : YMin = value.Y
            End Set
        End Property

        Public Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return Corner(XMax, YMax)
            End Get
            Set(value As IPoint)
                XMax = value.X : YMax = value.Y
            End Set
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return Corner(XMin, YMax)
            End Get
        End Property

        Private Shared Function Corner(x As Double, y As Double) As IPoint
            Dim p As New Point
            p.PutCoords(x, y)
            Return p
        End Function

        Public Sub PutCoords(xMin As Double, yMin As Double, xMax As Double, yMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = xMin : Me.YMin = yMin : Me.XMax = xMax : Me.YMax = yMax
        End Sub

        ''' <summary>Keeps the area common to both; empty where they don't overlap.</summary>
        Public Sub Intersect(other As IEnvelope) Implements IEnvelope.Intersect
            If IsEmpty OrElse other.IsEmpty Then PutCoords(Double.NaN, Double.NaN, Double.NaN, Double.NaN) : Return
            PutCoords(Math.Max(XMin, other.XMin), Math.Max(YMin, other.YMin), Math.Min(XMax, other.XMax), Math.Min(YMax, other.YMax))
            If XMin > XMax OrElse YMin > YMax Then PutCoords(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        End Sub

        Public Sub Union(other As IEnvelope) Implements IEnvelope.Union
            If other.IsEmpty Then Return
            If IsEmpty Then PutCoords(other.XMin, other.YMin, other.XMax, other.YMax) : Return
            PutCoords(Math.Min(XMin, other.XMin), Math.Min(YMin, other.YMin), Math.Max(XMax, other.XMax), Math.Max(YMax, other.YMax))
        End Sub
    End Class

    Public Enum esriSRGeoCSType
        esriSRGeoCS_WGS1984 = 4326
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property FactoryCode As Integer
    End Interface

    ''' <summary>A coordinate system known by its code; geographic ones are in degrees, the rest in metres.</summary>
    Public Class SpatialReference
        Implements ISpatialReference
        Friend ReadOnly Units As esriSystem.esriUnits

        Friend Sub New(code As Integer, units As esriSystem.esriUnits)
            FactoryCode = code
            Me.Units = units
        End Sub

        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
    End Class

    Public Interface ISpatialReferenceFactory
        Function CreateGeographicCoordinateSystem(code As Integer) As ISpatialReference
        Function CreateProjectedCoordinateSystem(code As Integer) As ISpatialReference
    End Interface

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory

        ''' <summary>
        ''' Any code gives a system in decimal degrees, whereas ArcObjects throws when the code
        ''' names no geographic coordinate system.
        ''' </summary>
        Public Function CreateGeographicCoordinateSystem(code As Integer) As ISpatialReference Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Return New SpatialReference(code, esriSystem.esriUnits.esriDecimalDegrees)
        End Function

        ''' <summary>
        ''' Any code gives a system in metres. ArcObjects throws for an unknown code and takes the
        ''' units from the projected system itself, which for some systems are feet.
        ''' </summary>
        Public Function CreateProjectedCoordinateSystem(code As Integer) As ISpatialReference Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Return New SpatialReference(code, esriSystem.esriUnits.esriMeters)
        End Function
    End Class
End Namespace
