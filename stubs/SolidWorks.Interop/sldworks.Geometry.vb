' Stand-in for the CAD host's geometry interop (SolidWorks.Interop.sldworks): entities, faces,
' edges, bodies, components, reference planes, mass properties, sketches and drawing views.
' A CAD system is not rebuilt here. A body is a box that surface cuts clip at their planes; its
' volume and centre of mass are integrated over that clipped box.
' Members marked "host side" let the example and the tests build a model and read it back.
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    ''' <summary>
    ''' Models part geometry as boxes. A body spans Min to Max, its faces are planar with explicit
    ''' edges, and each surface cut kept on it leaves only the points whose distance to the cut
    ''' plane is not positive. Mass properties sum volume and first moments over all bodies of a
    ''' part by sampling cell centres on a fixed 40 by 40 by 40 grid, then divide the moments by the
    ''' volume to get the centre of mass. Entities are selected through the active document's
    ''' selection, or their own document's when there is none, and components through their
    ''' assembly.
    ''' </summary>
    Public Class IEntity
        ''' <summary>Host side: the document the entity lives in and the component it is picked in.</summary>
        Public Property Document As IModelDoc2
        Public Property Component As Component2

        Public Function Select4(Append As Boolean, Data As SelectData) As Boolean
            Dim doc = DirectCast(If(Document?.App?.ActiveDoc, Document), IModelDoc2)
            doc.Selection.Add(Me, If(Data Is Nothing, 0, Data.Mark), Append)
            Return True
        End Function

        ''' <summary>
        ''' Returns the same object; in the host a safe entity is a separate handle that stays valid
        ''' across rebuilds, which this stub does not model.
        ''' </summary>
        Public Function GetSafeEntity() As Object
            Return Me
        End Function

        Public Function GetComponent() As Object
            Return Component
        End Function
    End Class

    Public Class Entity
        Inherits IEntity
    End Class

    Public Class Face
        Inherits Entity
    End Class

    ''' <summary>A planar face: a normal and its boundary edges (host side: AddEdge, AddClosedEdge).</summary>
    Public Class Face2
        Inherits Face

        Public Sub New(body As Body2, normal As Double(), Optional point As Double() = Nothing)
            Me.Body = body
            Document = body?.Document
            Me.Normal = normal
            _point = point
        End Sub

        Private ReadOnly _point As Double()
        Public ReadOnly Property Body As Body2
        Public ReadOnly Property Normal As Object
        Public ReadOnly Property Edges As New List(Of Edge)

        Public Function AddEdge(startPoint As Double(), endPoint As Double()) As Edge
            Dim e As New Edge(startPoint, endPoint, True)
            Edges.Add(e)
            Return e
        End Function

        ''' <summary>A closed curved edge (a circle): no vertices, no line.</summary>
        Public Function AddClosedEdge() As Edge
            Dim e As New Edge(Nothing, Nothing, False)
            Edges.Add(e)
            Return e
        End Function

        Friend ReadOnly Property Plane As Plane
            Get
                Dim p = If(_point, Edges.Select(Function(e) e.StartPoint).FirstOrDefault(Function(x) x IsNot Nothing))
                If p Is Nothing Then Return Nothing
                Return New Plane(p, DirectCast(Normal, Double()))
            End Get
        End Property

        Public Function GetEdges() As Object
            Return Edges.Cast(Of Object)().ToArray()
        End Function
    End Class

    Public Class Edge
        Inherits Entity

        Public Sub New(startPoint As Double(), endPoint As Double(), isLine As Boolean)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
            _curve = New Curve(isLine)
        End Sub

        Private ReadOnly _curve As Curve
        Public ReadOnly Property StartPoint As Double()
        Public ReadOnly Property EndPoint As Double()

        Public Function GetCurve() As Object
            Return _curve
        End Function

        Public Function GetStartVertex() As Object
            Return If(StartPoint Is Nothing, Nothing, New Vertex(StartPoint))
        End Function

        Public Function GetEndVertex() As Object
            Return If(EndPoint Is Nothing, Nothing, New Vertex(EndPoint))
        End Function
    End Class

    Public Class Curve
        Private ReadOnly _isLine As Boolean
        Public Sub New(isLine As Boolean)
            _isLine = isLine
        End Sub
        Public Function IsLine() As Boolean
            Return _isLine
        End Function
    End Class

    Public Class Vertex
        Private ReadOnly _point As Double()
        Public Sub New(point As Double())
            _point = point
        End Sub
        Public Function GetPoint() As Object
            Return _point.Clone()
        End Function
    End Class

    ''' <summary>A box body from Min to Max, clipped by the cuts kept on it.</summary>
    Public Class Body2
        Public Sub New(doc As IModelDoc2, name As String, min As Double(), max As Double())
            Document = doc
            Me.Name = name
            Me.Min = min
            Me.Max = max
        End Sub

        Public ReadOnly Property Document As IModelDoc2
        Public Property Name As String
        Public ReadOnly Property Min As Double()
        Public ReadOnly Property Max As Double()
        Public ReadOnly Property Cuts As New List(Of BodyCut)
        Public ReadOnly Property Faces As New List(Of Face2)

        ''' <summary>Host side: the face of the box on the side of the given axis (0..2) and sign.</summary>
        Public Function BoxFace(axis As Integer, positive As Boolean) As Face2
            Dim n(2) As Double
            n(axis) = If(positive, 1, -1)
            Dim p = If(positive, CType(Max.Clone(), Double()), CType(Min.Clone(), Double()))
            Dim f As New Face2(Me, n, p)
            Dim a = (axis + 1) Mod 3, b = (axis + 2) Mod 3
            Dim corners As New List(Of Double())
            For q = 0 To 3
                Dim c = CType(p.Clone(), Double())
                c(a) = If(q = 1 OrElse q = 2, Max(a), Min(a))
                c(b) = If(q >= 2, Max(b), Min(b))
                corners.Add(c)
            Next
            For i = 0 To 3
                f.AddEdge(corners(i), corners((i + 1) Mod 4))
            Next
            Faces.Add(f)
            Return f
        End Function

        ''' <summary>Host side: whether a point lies in the box and on the kept side of every cut.</summary>
        Public Function Contains(p As Double()) As Boolean
            For i = 0 To 2
                If p(i) < Min(i) OrElse p(i) > Max(i) Then Return False
            Next
            Return Cuts.All(Function(c) c.Plane.Distance(p) <= 0)
        End Function

        ''' <summary>Volume and (volume-weighted) centre integrated on a grid over the clipped box.</summary>
        Friend Sub Integrate(ByRef volume As Double, ByRef moment As Double())
            Const n As Integer = 40
            Dim d = {(Max(0) - Min(0)) / n, (Max(1) - Min(1)) / n, (Max(2) - Min(2)) / n}
            Dim cell = d(0) * d(1) * d(2)
            Dim p(2) As Double
            For i = 0 To n - 1
                p(0) = Min(0) + (i + 0.5) * d(0)
                For j = 0 To n - 1
                    p(1) = Min(1) + (j + 0.5) * d(1)
                    For k = 0 To n - 1
                        p(2) = Min(2) + (k + 0.5) * d(2)
                        Dim inside = True
                        For Each c In Cuts
                            If c.Plane.Distance(p) > 0 Then inside = False : Exit For
                        Next
                        If inside Then
                            volume += cell
                            moment(0) += p(0) * cell : moment(1) += p(1) * cell : moment(2) += p(2) * cell
                        End If
                    Next
                Next
            Next
        End Sub
    End Class

    Public Class MassProperty
        Private ReadOnly _volume As Double
        Private ReadOnly _center(2) As Double

        ''' <summary>
        ''' Only part documents get values here: an assembly or drawing gives zero volume and a
        ''' centre at the origin, whereas the host also computes mass properties for assemblies.
        ''' Values are grid estimates, so a slanted cut is only approximated.
        ''' </summary>
        Public Sub New(doc As IModelDoc2)
            Dim part = TryCast(doc, PartDoc)
            If part Is Nothing Then Return
            Dim moment(2) As Double
            For Each b In part.Bodies
                b.Integrate(_volume, moment)
            Next
            If _volume > 0 Then
                For i = 0 To 2
                    _center(i) = moment(i) / _volume
                Next
            End If
        End Sub

        Public ReadOnly Property Volume As Double
            Get
                Return _volume
            End Get
        End Property

        Public ReadOnly Property CenterOfMass As Object
            Get
                Return _center.Clone()
            End Get
        End Property
    End Class

    Public Class IComponent2
        Public Sub New(assembly As AssemblyDoc, part As IModelDoc2, name As String)
            Me.Assembly = assembly
            Document = part
            Name2 = name
        End Sub

        ''' <summary>Host side: the assembly, the part document and whether it is lightweight.</summary>
        Public ReadOnly Property Assembly As AssemblyDoc
        Public ReadOnly Property Document As IModelDoc2
        Public Property IsLightweight As Boolean
        Public ReadOnly Property Name2 As String

        Public ReadOnly Property Name As String
            Get
                Return Name2
            End Get
        End Property

        ''' <summary>Nothing while the component is lightweight.</summary>
        Public Function GetModelDoc2() As Object
            If IsLightweight Then Return Nothing
            Return Document
        End Function

        Public Function [Select](Append As Boolean) As Boolean
            Return Select4(Append, Nothing, False)
        End Function

        Public Function Select4(Append As Boolean, Data As SelectData, ShowPopup As Boolean) As Boolean
            Assembly.Selection.Add(Me, If(Data Is Nothing, 0, Data.Mark), Append)
            Return True
        End Function

        Public Function GetSelectByIDString() As String
            Return $"{Name2}@{IO.Path.GetFileNameWithoutExtension(Assembly.GetTitle())}"
        End Function
    End Class

    Public Class Component2
        Inherits IComponent2
        Public Sub New(assembly As AssemblyDoc, part As IModelDoc2, name As String)
            MyBase.New(assembly, part, name)
        End Sub
    End Class

    ''' <summary>A reference plane: the entity of a RefPlane feature.</summary>
    Public Class RefPlane
        Inherits Entity

        Public Sub New(feature As Feature, plane As Plane)
            Me.Feature = feature
            Me.Plane = plane
            Document = feature.Document
        End Sub

        Public ReadOnly Property Feature As Feature
        Public ReadOnly Property Plane As Plane

        ''' <summary>The plane's frame: z along its normal, origin at its point.</summary>
        Public ReadOnly Property Transform As MathTransform
            Get
                Return Plane.ToTransform()
            End Get
        End Property
    End Class

#Region "Sketches"

    Public Class SketchOffset
        Public Property Face As Face2
        Public Property Offset As Double
    End Class

    Public Class SketchSegment
        Public Property Start As Double()
        Public Property [End] As Double()
    End Class

    Public Class SketchManager
        Private ReadOnly _doc As IModelDoc2

        Public Sub New(doc As IModelDoc2)
            _doc = doc
        End Sub

        ''' <summary>Host side: the sketch being edited.</summary>
        Public Property ActiveSketch As Feature

        ''' <summary>Closes the open sketch, or opens the selected one.</summary>
        Public Sub InsertSketch(UpdateEditRebuild As Boolean)
            If ActiveSketch IsNot Nothing Then
                ActiveSketch = Nothing
            Else
                ActiveSketch = _doc.Selection.SelectedObjects().OfType(Of Feature)().FirstOrDefault(Function(f) f.IsSketch)
            End If
        End Sub

        Friend Sub Toggle3DSketch()
            If ActiveSketch IsNot Nothing Then
                ActiveSketch = Nothing
                Return
            End If
            ActiveSketch = _doc.EditDocument.AddFeature(_doc.FeatureManager.NewName("3DSkizze"), "3DProfileFeature")
        End Sub
    End Class

#End Region

#Region "Drawings"

    Public Class View
        Private ReadOnly _drawing As DrawingDoc

        Public Sub New(drawing As DrawingDoc, name As String)
            _drawing = drawing
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property ModelToViewTransform As MathTransform
        Public ReadOnly Property FaceHatches As New List(Of FaceHatch)

        ''' <summary>Host side: a hatch of the given face, with its own pattern or the material's.</summary>
        Public Function AddFaceHatch(face As Face2, angle As Double, useMaterialHatch As Boolean) As FaceHatch
            Dim h As New FaceHatch With {.Face = face, .Angle = angle, .UseMaterialHatch = useMaterialHatch}
            FaceHatches.Add(h)
            Return h
        End Function

        Public Function GetNextView() As Object
            Dim i = _drawing.Views.IndexOf(Me)
            If i + 1 >= _drawing.Views.Count Then Return Nothing
            Return _drawing.Views(i + 1)
        End Function

        Public Function GetFaceHatchCount() As Integer
            Return FaceHatches.Count
        End Function

        Public Function GetFaceHatches() As Object
            If FaceHatches.Count = 0 Then Return Nothing
            Return FaceHatches.Cast(Of Object)().ToArray()
        End Function
    End Class

    Public Class FaceHatch
        Public Property Face As Object
        ''' <summary>Radians.</summary>
        Public Property Angle As Double
        Public Property UseMaterialHatch As Boolean
    End Class

#End Region

End Namespace
