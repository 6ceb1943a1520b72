' ArcObjects の代わり (stand-in): 点、点の集まり、矩形と地理座標系 (JGD2000, 104020 のみ)。
' アドインが呼ぶメンバーだけを持つ。

Namespace Geometry
    Public Interface IPoint
        Property X As Double
        Property Y As Double
    End Interface

    Public Class Point
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y
    End Class

    Public Interface IPointCollection
        Sub AddPoint(inPoint As IPoint)
    End Interface

    Public Class Multipoint
        Implements IPointCollection
        Friend ReadOnly Points As New List(Of IPoint)

        Public Sub AddPoint(inPoint As IPoint) Implements IPointCollection.AddPoint
            Points.Add(inPoint)
        End Sub
    End Class

    Public Interface IEnvelope
        ReadOnly Property XMin As Double
        ReadOnly Property YMin As Double
        ReadOnly Property XMax As Double
        ReadOnly Property YMax As Double
    End Interface

    Friend Class Envelope
        Implements IEnvelope

        Public Sub New(xMin As Double, yMin As Double, xMax As Double, yMax As Double)
            Me.XMin = xMin
            Me.YMin = yMin
            Me.XMax = xMax
            Me.YMax = yMax
        End Sub

        Public ReadOnly Property XMin As Double Implements IEnvelope.XMin
        Public ReadOnly Property YMin As Double Implements IEnvelope.YMin
        Public ReadOnly Property XMax As Double Implements IEnvelope.XMax
        Public ReadOnly Property YMax As Double Implements IEnvelope.YMax
    End Class

    Public Enum esriGeometryType
        esriGeometryPolygon = 4
    End Enum

    Public Interface ISpatialReference
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Friend Class GeographicCoordinateSystem
        Implements IGeographicCoordinateSystem
        ''' <summary>
        ''' GCS_JGD_2000 (104020) の定義。.prj ファイルの中身になる。
        ''' </summary>
        Friend Const JGD2000 As String = "GEOGCS[""GCS_JGD_2000"",DATUM[""D_JGD_2000"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

        Public Sub New(code As String)
            ' Only 104020 is accepted here; ArcObjects creates any of its predefined geographic
            ' coordinate systems from their codes.
            If code <> "104020" Then Throw New ArgumentException("座標系 " & code & " はありません")
        End Sub
    End Class

    Public Class SpatialReferenceEnvironment
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
            Return New GeographicCoordinateSystem(gcsType.ToString)
        End Function
    End Class
End Namespace
