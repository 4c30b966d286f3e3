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
