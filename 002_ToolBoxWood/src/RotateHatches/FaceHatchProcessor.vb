Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst


Namespace RotateHatches
''' <summary>
''' Works on the face hatches of one drawing view. BeforeIteration must run for each view before its
''' hatches are processed, so the stored view and transform belong to that view.
''' </summary>
Public Class FaceHatchProcessor

#Region " Constants ------------------------------------------------------------------------------ "

    Private Const CFaceHatchAngleDeg As Double = 43
    Private Const CPi As Double = 3.14159265358979
    Private Const CPiD2 As Double = 1.5707963267949
    Private Const CPi3D2 As Double = 4.71238898038469
    Private Const CPi2 As Double = 6.28318530717959

#End Region ' Constants

#Region " Fields --------------------------------------------------------------------------------- "

    Private Const ENABLEUSEMATERIALHATCH As Boolean = True

    Private _swView As View
    Private _swMathUtil As MathUtility
    Private _swViewXform As MathTransform

#End Region ' Fields

#Region " Public Methods ------------------------------------------------------------------------- "

    Public Sub BeforeIteration(swApp As SldWorks, swView As View)
        _swView = swView
        _swMathUtil = swApp.GetMathUtility
        _swViewXform = swView.ModelToViewTransform
    End Sub

    ''' <summary>
    ''' Turns the hatch to the direction of its face's longest straight edge in the view, plus
    ''' CFaceHatchAngleDeg. An edge and its reverse are one direction. A face without a straight
    ''' edge of two distinct ends leaves the hatch as it is; so does a material hatch while
    ''' ENABLEUSEMATERIALHATCH is off.
    ''' </summary>
    Public Sub Process(swFaceHatch As FaceHatch)
        If swFaceHatch.UseMaterialHatch AndAlso Not ENABLEUSEMATERIALHATCH Then Exit Sub

        Dim swFace As Face2 = swFaceHatch.Face
        Dim startPt As Object = Nothing
        Dim endPt As Object = Nothing
        Dim maxLength As Double = 0
        For Each swEdge As Edge In swFace.GetEdges
            Dim swCurve As Curve = swEdge.GetCurve
            Dim swStart As Vertex = swEdge.GetStartVertex
            Dim swEnd As Vertex = swEdge.GetEndVertex
            If swCurve.IsLine AndAlso swStart IsNot Nothing AndAlso swEnd IsNot Nothing Then
                Dim p1 As Object = swStart.GetPoint
                Dim p2 As Object = swEnd.GetPoint
                Dim length As Double = Math.Sqrt((p2(0) - p1(0)) ^ 2 + (p2(1) - p1(1)) ^ 2 + (p2(2) - p1(2)) ^ 2)
                If length > maxLength Then
                    maxLength = length
                    startPt = p1
                    endPt = p2
                End If
            End If
        Next
        If startPt Is Nothing Then Exit Sub

        ' Both ends into the view, then the direction of the line between them.
        Dim viewStart As MathPoint = DirectCast(_swMathUtil.CreatePoint(startPt), MathPoint).MultiplyTransform(_swViewXform)
        Dim viewEnd As MathPoint = DirectCast(_swMathUtil.CreatePoint(endPt), MathPoint).MultiplyTransform(_swViewXform)
        Dim angleRad As Double
        If Not GetAngleOfVector2D(viewStart.ArrayData(0), viewStart.ArrayData(1), viewEnd.ArrayData(0), viewEnd.ArrayData(1), angleRad) Then Exit Sub

        ' [0, 2π) folded into (-π/2, π/2].
        If angleRad > CPi3D2 Then
            angleRad = angleRad - CPi2
        ElseIf angleRad > CPiD2 Then
            angleRad = angleRad - CPi
        End If

        angleRad = angleRad + DegToRad(CFaceHatchAngleDeg)
        If angleRad < 0 Then angleRad = angleRad + CPi2
        If angleRad >= CPi2 Then angleRad = angleRad - CPi2

        ' A hatch from the material takes no angle of its own, so it gets its own hatch first.
        If swFaceHatch.UseMaterialHatch Then swFaceHatch.UseMaterialHatch = False
        swFaceHatch.Angle = angleRad
    End Sub

#End Region ' Public Methods

#Region " Private Methods ------------------------------------------------------------------------ "

    ''' <summary>
    ''' Returns False and leaves angleRad unchanged when the two points coincide. Otherwise the
    ''' result lies in [0, 2π). For example, dx = -1 and dy = -1 gives Atan(1) + π = 5π/4.
    ''' </summary>
    Private Function GetAngleOfVector2D(startX As Double, startY As Double, endX As Double,
                                        endY As Double, ByRef angleRad As Double) As Boolean

        ' Get the angle in radians of a line defined by the given start
        ' and ending points.

        Dim dx As Double
        Dim dy As Double
        Dim success As Boolean

        If (startX = endX) And (startY = endY) Then
            success = False
        Else
            dx = endX - startX
            dy = endY - startY

            angleRad = 0#
            If (dx <> 0) Then

                angleRad = Math.Atan(dy / dx)
                ' Atan only yields -π/2..π/2. Adding π corrects the left half, and adding 2π lifts
                ' negative lower-right angles, e.g. dx = 1, dy = -1 gives 7π/4.
                If (dx < 0) Then
                    angleRad = angleRad + CPi
                ElseIf (dy < 0) Then
                    angleRad = angleRad + CPi * 2
                End If

            ElseIf (dy <> 0) Then

                If (dy > 0) Then
                    angleRad = CPi / 2
                Else
                    angleRad = 3 * CPi / 2
                End If
            End If

            success = True
        End If

        Return success

    End Function

    ''' <summary>
    ''' For example, 43 degrees gives about 0.7505 rad.
    ''' </summary>
    Private Function DegToRad(valueDeg As Double) As Double
        DegToRad = valueDeg * CPi / 180.0
    End Function

    Private Function RadToDeg(valueRad As Double) As Double
        RadToDeg = valueRad / CPi * 180.0
    End Function

#End Region ' Private Methods

End Class
End Namespace
