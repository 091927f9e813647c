' Stand-in for ArcGIS Desktop's system library: units, rectangles, cancel tracking and variant arrays.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriUnits
        esriInches = 1
        esriMeters = 9
        esriDecimalDegrees = 11
    End Enum

    Public Interface IUnitConverter
        Function ConvertUnits(value As Double, fromUnits As esriUnits, toUnits As esriUnits) As Double
    End Interface

    ''' <summary>Converts linear units by their length in metres; a degree is 111,319.49 m (WGS84 at the equator).</summary>
    Public Class UnitConverter
        Implements IUnitConverter

        Private Shared Function Metres(units As esriUnits) As Double
            Select Case units
                Case esriUnits.esriInches : Return 0.0254
                Case esriUnits.esriDecimalDegrees : Return 111319.49
                ' This stub counts any unit other than inches and degrees as one metre, so an
                ' esriUnits code not listed here converts as if it were metres. ArcGIS instead
                ' converts each of its units by that unit's own length.
                Case Else : Return 1
            End Select
        End Function

        Public Function ConvertUnits(value As Double, fromUnits As esriUnits, toUnits As esriUnits) As Double Implements IUnitConverter.ConvertUnits
            Return value * Metres(fromUnits) / Metres(toUnits)
        End Function
    End Class

    Public Class UnitConverterClass
        Inherits UnitConverter
    End Class

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Interface ITrackCancel
        Sub Reset()
        Property CancelOnClick As Boolean
        Property CancelOnKeyPress As Boolean
        Function [Continue]() As Boolean
    End Interface

    Public Interface IStepProgressor
    End Interface

    Public Interface IVariantArray
        Sub Add(value As Object)
        ReadOnly Property Count As Integer
        ReadOnly Property Element(index As Integer) As Object
    End Interface

    Public Class VarArrayClass
        Implements IVariantArray
        Private ReadOnly items As New List(Of Object)

        Public Sub Add(value As Object) Implements IVariantArray.Add
            items.Add(value)
        End Sub

        Public ReadOnly Property Count As Integer Implements IVariantArray.Count
            Get
                Return items.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As Object Implements IVariantArray.Element
            Get
                Return items(index)
            End Get
        End Property
    End Class
End Namespace
