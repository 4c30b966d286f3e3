' Draws helper geometry into the model given at construction: a vector, a point or the axes of a
' transform. Each method follows the same steps. It opens a 3D sketch, adds lines or a point, and
' closes the sketch by calling Insert3DSketch2 a second time. It then renames the newest feature
' and clears the selection.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class Visualize

    Dim _swApp As SldWorks
    Dim _swModel As ModelDoc2
    Sub New(ByVal app As SldWorks, ByVal model As ModelDoc2)
        MyBase.New
        _swApp = app
        _swModel = model
    End Sub

    ''' <summary>
    ''' Draws a line from the origin along the vector scaled by 0.1. For example, (1,0,0) ends at
    ''' (0.1,0,0) in model units, which are meters.
    ''' </summary>
    Public Sub CreateVector(ByVal vector As MathVector)
        Dim startPt(2) As Double
        Dim vectorPts(2) As Double
        Dim nextPt As Object
        Dim arrayData As Object
        Dim featureName As String = String.Empty
        Dim featureNames(6) As String
        Dim vectorLength As Double = 0.1


        ' Insert3DSketch2 toggles sketch mode: this call opens the 3D sketch and the matching
        ' later call closes it.
        _swModel.Insert3DSketch2(True)

        startPt(0) = 0
        startPt(1) = 0
        startPt(2) = 0
        nextPt = vector.ArrayData
        arrayData = startPt

        _swModel.CreateLine2(arrayData(0), arrayData(1), arrayData(2), arrayData(0) + (vectorLength * nextPt(0)), arrayData(1) + (vectorLength * nextPt(1)), arrayData(2) + (vectorLength * nextPt(2)))

        _swModel.Insert3DSketch2(True)
        ' The sketch that was just closed is the last feature added, so that sketch is the one
        ' renamed.
        _swModel.Extension.GetLastFeatureAdded().Name = featureName & "-Normal"
        _swModel.ClearSelection2(True)

    End Sub

    Public Sub CreatePoint(ByVal point As MathPoint)

        Dim normalAxisPts(2) As Double
        Dim offsetAxisPts(2) As Double
        Dim featureName As String = String.Empty
        Dim featureNames(6) As String

        _swModel.Insert3DSketch2(True)
        _swModel.CreatePoint2(point.ArrayData(0), point.ArrayData(1), point.ArrayData(2)) 'global coordinates

        _swModel.Insert3DSketch2(True)
        _swModel.Extension.GetLastFeatureAdded().Name = featureName & "-Punkt"
        _swModel.ClearSelection2(True)

    End Sub

    ''' <summary>
    ''' MathTransform.ArrayData holds the 3x3 rotation in elements 0-8 and the translation in 9-11.
    ''' Each rotation row is drawn as a 0.1-long line from the translated origin.
    ''' </summary>
    Public Sub CreateTransForm(ByVal trans As MathTransform)

        Dim startPt(2) As Double
        Dim vectorPts(2) As Double
        Dim arrayData As Object
        Dim nextPt As Object
        Dim featureName As String = String.Empty
        Dim featureNames(6) As String
        Dim vectorLength As Double = 0.1

        _swModel.Insert3DSketch2(True)

        nextPt = trans.ArrayData
        ' The start point is the translation. For example, elements 9-11 = (0.05,0,0) start all
        ' three lines at x = 0.05.
        startPt(0) = nextPt(9)
        startPt(1) = nextPt(10)
        startPt(2) = nextPt(11)
        arrayData = startPt

        _swModel.CreateLine2(arrayData(0), arrayData(1), arrayData(2), arrayData(0) + vectorLength * nextPt(0), arrayData(1) + vectorLength * nextPt(1), arrayData(2) + vectorLength * nextPt(2)) ' 1. Einheitsvektor (Normale)
        _swModel.CreateLine2(arrayData(0), arrayData(1), arrayData(2), arrayData(0) + vectorLength * nextPt(3), arrayData(1) + vectorLength * nextPt(4), arrayData(2) + vectorLength * nextPt(5)) ' 2. Einheitsvektor (Schnittgerade)
        _swModel.CreateLine2(arrayData(0), arrayData(1), arrayData(2), arrayData(0) + vectorLength * nextPt(6), arrayData(1) + vectorLength * nextPt(7), arrayData(2) + vectorLength * nextPt(8)) ' 3. Einheitsvektor (orthogonal aufs Vektorpaar)

        _swModel.Insert3DSketch2(True)
        ' All three lines share one sketch, so only one feature gets renamed.
        _swModel.Extension.GetLastFeatureAdded.Name = featureName & "-Normal"
        _swModel.ClearSelection2(True)

    End Sub


End Class
