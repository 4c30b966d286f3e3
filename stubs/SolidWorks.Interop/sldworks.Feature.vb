' Stand-in for the CAD host's feature interop (SolidWorks.Interop.sldworks): feature manager,
' features, feature tree, reference planes, cuts, folders, dimensions and feature definitions.
' A CAD system is not rebuilt here; this plain in-memory model keeps real state.
' Members marked "host side" let the example and the tests build a model and read it back.
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    ''' <summary>
    ''' Keeps the feature tree of an in-memory model. The manager names each new feature with the
    ''' first free number after a prefix and adds it through the edited document. It builds
    ''' reference planes, offset surfaces, surface cuts, folders and extrusions from the current
    ''' selection. A surface cut stores a kept plane on every body of the part, and deleting that
    ''' feature removes those cuts again. Features hold parent and child lists, so detaching,
    ''' folding into folders and tree walks all move entries between these lists, and each request
    ''' for the root tree item builds fresh items from them.
    ''' </summary>
    Public Class IFeatureManager
        Private ReadOnly _doc As IModelDoc2

        Public Sub New(doc As IModelDoc2)
            _doc = doc
        End Sub

        Private ReadOnly Property Target As IModelDoc2
            Get
                Return _doc.EditDocument
            End Get
        End Property

        Private ReadOnly Property Selection As SelectionMgr
            Get
                Return _doc.Selection
            End Get
        End Property

        ''' <summary>The first unused name of the form prefix1, prefix2, ...</summary>
        Friend Function NewName(prefix As String) As String
            Dim i = 1
            While IsNameUsed(swNameType_e.swFeatureName, prefix & i)
                i += 1
            End While
            Return prefix & i
        End Function

        Private Function AddToTarget(prefix As String, typeName As String) As Feature
            Return Target.AddFeature(NewName(prefix), typeName)
        End Function

        ''' <summary>
        ''' Type is ignored here, so a name counts as used if any feature has it; the host method
        ''' checks the name only against names of the given kind.
        ''' </summary>
        Public Function IsNameUsed(Type As Integer, Name As String) As Boolean
            Return Target.AllFeatures().Any(Function(f) f.Name = Name)
        End Function

        Public Function GetFeatureTreeRootItem2(Type As Integer) As Object
            Return New TreeControlItem(Nothing, String.Empty, _doc.Features.Select(Function(f) New TreeControlItem(f, f.Name, f.TreeChildren())).ToList())
        End Function

        ''' <summary>The plane of a selected plane, planar face or offset surface.</summary>
        Friend Shared Function PlaneOf(obj As Object) As Plane
            If TypeOf obj Is RefPlane Then Return DirectCast(obj, RefPlane).Plane
            If TypeOf obj Is Face2 Then Return DirectCast(obj, Face2).Plane
            Dim feat = TryCast(obj, Feature)
            If feat IsNot Nothing Then
                If feat.RefPlane IsNot Nothing Then Return feat.RefPlane.Plane
                Return feat.SurfacePlane
            End If
            Return Nothing
        End Function

        ''' <summary>The plane of the first selected plane, face or surface with the mark (-1: any).</summary>
        Private Function SelectedPlane(mark As Integer) As Plane
            For i = 1 To Selection.GetSelectedObjectCount2(mark)
                Dim p = PlaneOf(Selection.GetSelectedObject6(i, mark))
                If p IsNot Nothing Then Return p
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Distance (8): parallel to the first reference at the given distance, 256 flips the side.
        ''' Mid plane: half way between the first and the second reference.
        ''' </summary>
        Public Function InsertRefPlane(FirstConstraint As Integer, FirstConstraintValue As Double, SecondConstraint As Integer, SecondConstraintValue As Double, ThirdConstraint As Integer, ThirdConstraintValue As Double) As Object
            ' Only FirstConstraint and its value shape the plane here; the second and third
            ' constraints and their values are ignored, whereas the host method combines all three
            ' references.
            Dim first = If(SelectedPlane(0), SelectedPlane(-1))
            If first Is Nothing Then Return Nothing
            Dim result As Plane
            If (FirstConstraint And swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_MidPlane) <> 0 Then
                Dim second = SelectedPlane(1)
                If second Is Nothing Then Return Nothing
                result = first.Offset(first.Distance(second.Origin) / 2)
            ElseIf (FirstConstraint And swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_Distance) <> 0 Then
                Dim sign = If((FirstConstraint And swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_OptionFlip) <> 0, -1.0, 1.0)
                result = first.Offset(sign * FirstConstraintValue)
            Else
                result = New Plane(first.Origin, first.Normal)
            End If
            Dim feat = AddToTarget("Ebene", "RefPlane")
            feat.RefPlane = New RefPlane(feat, result)
            feat.Dimensions.Add(New Dimension(feat, "D1", FirstConstraintValue))
            Return feat.RefPlane
        End Function

        ''' <summary>An offset surface of the selected face or plane; Reverse puts it on the other side.</summary>
        Public Function InsertOffsetSurface(Thickness As Double, Reverse As Boolean) As Feature
            Dim basePlane = SelectedPlane(-1)
            If basePlane Is Nothing Then Return Nothing
            Dim feat = AddToTarget("Fläche-Versatz", "SurfaceOffset")
            feat.BasePlane = basePlane
            feat.Definition = New SurfaceOffsetFeatureData With {.Distance = Thickness, .Flip = Reverse}
            Return feat
        End Function

        ''' <summary>
        ''' Cuts every body of the edited part at the selected plane or surface. The side the
        ''' normal points to is kept, the other one with Flip.
        ''' </summary>
        Public Function InsertCutSurface(Flip As Boolean, KeepPieceIndex As Integer, FeatureScope As Boolean, AutoSelect As Boolean, BodiesToMark As Object, ByRef NumberOfFeatures As Integer) As Feature
            ' KeepPieceIndex, FeatureScope, AutoSelect and BodiesToMark are ignored, so every body
            ' of the edited part is cut; the host method can limit the cut to the marked bodies.
            Dim cutPlane = SelectedPlane(-1)
            Dim part = TryCast(Target, PartDoc)
            If cutPlane Is Nothing OrElse part Is Nothing OrElse part.Bodies.Count = 0 Then
                NumberOfFeatures = 0
                Return Nothing
            End If
            Dim feat = AddToTarget("Schnitt mit Fläche", "SurfaceCut")
            Dim keep = If(Flip, cutPlane, cutPlane.Flipped())
            For Each b In part.Bodies
                b.Cuts.Add(New BodyCut With {.Feature = feat, .Plane = keep})
            Next
            NumberOfFeatures = 1
            Return feat
        End Function

        ''' <summary>A containing folder takes the selected features of the edited part.</summary>
        Public Function InsertFeatureTreeFolder2(Type As Integer) As Feature
            Dim folder As New Feature(Target, NewName("Ordner"), "FtrFolder")
            Dim members = Selection.SelectedObjects().Select(AddressOf Feature.FeatureOf).Where(Function(f) f IsNot Nothing AndAlso f.Document Is Target).ToList()
            Dim index = If(members.Count = 0, Target.Features.Count, members.Select(Function(f) Target.Features.IndexOf(f)).Where(Function(i) i >= 0).DefaultIfEmpty(Target.Features.Count).Min())
            For Each f In members
                f.Detach()
                folder.Children.Add(f)
                f.Parent = folder
            Next
            Target.Features.Insert(Math.Min(index, Target.Features.Count), folder)
            Target.LastFeatureAdded = folder
            Return folder
        End Function

        ''' <summary>Extrudes the selected sketch into a new body of the edited part.</summary>
        Public Function FeatureExtrusion3(Sd As Boolean, Flip As Boolean, Dir As Boolean, T1 As Integer, T2 As Integer, D1 As Double, D2 As Double, Dchk1 As Boolean, Dchk2 As Boolean, Ddir1 As Boolean, Ddir2 As Boolean, Dang1 As Double, Dang2 As Double, OffsetReverse1 As Boolean, OffsetReverse2 As Boolean, TranslateSurface1 As Boolean, TranslateSurface2 As Boolean, Merge As Boolean, UseFeatScope As Boolean, UseAutoSelect As Boolean, T0 As Integer, StartOffset As Double, FlipStartOffset As Boolean) As Feature
            ' Of all the arguments only Dir and D1 are used; end conditions, the second direction,
            ' draft, merge and start offset, which the host method applies, have no effect here.
            Dim sketch = Selection.SelectedObjects().OfType(Of Feature)().FirstOrDefault(Function(f) f.IsSketch)
            If sketch Is Nothing OrElse sketch.SketchOffsets.Count = 0 Then Return Nothing
            Dim feat = AddToTarget("Extrusion", "Extrusion")
            feat.Definition = New ExtrudeFeatureData2 With {.ReverseDirection = Dir, .Depth = D1}
            feat.Children.Add(sketch.Detach())
            sketch.Parent = feat
            Return feat
        End Function
    End Class

    Public Class FeatureManager
        Inherits IFeatureManager
        Public Sub New(doc As IModelDoc2)
            MyBase.New(doc)
        End Sub
    End Class

    ''' <summary>A cut kept on a body: the body keeps the side of the plane its normal points away from.</summary>
    Public Class BodyCut
        Public Property Feature As Feature
        Public Property Plane As Plane
    End Class

    Public Class IFeature
        Private _name As String

        Public Sub New(doc As IModelDoc2, name As String, typeName As String)
            Document = doc
            _name = name
            Me.TypeName = typeName
        End Sub

        ''' <summary>Host side: the feature's state.</summary>
        Public ReadOnly Property Document As IModelDoc2
        Public ReadOnly Property TypeName As String
        Public Property Visible As Boolean = True
        Public Property Parent As Feature
        Public ReadOnly Property Children As New List(Of Feature)
        Public ReadOnly Property Bodies As New List(Of Body2)
        Public ReadOnly Property Dimensions As New List(Of Dimension)
        Public ReadOnly Property CustomPropertyManager As New CustomPropertyManager()
        Public ReadOnly Property SketchOffsets As New List(Of SketchOffset)
        Public ReadOnly Property Segments As New List(Of SketchSegment)
        Public Property ExcludeFromCutList As Boolean
        Public Property Definition As Object
        Public Property RefPlane As RefPlane
        Public Property BasePlane As Plane
        Public Property IsDeleted As Boolean

        ''' <summary>A name already used in the document is refused: the feature keeps its name.</summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If value = _name Then Return
                If Document.AllFeatures().Any(Function(f) f.Name = value) Then Return
                _name = value
            End Set
        End Property

        Public ReadOnly Property IsSketch As Boolean
            Get
                Return TypeName = "ProfileFeature" OrElse TypeName = "3DProfileFeature"
            End Get
        End Property

        ''' <summary>The plane of an offset surface: its base plane moved by the distance, to the flipped side with Flip.</summary>
        Public ReadOnly Property SurfacePlane As Plane
            Get
                Dim data = TryCast(Definition, SurfaceOffsetFeatureData)
                If BasePlane Is Nothing OrElse data Is Nothing Then Return Nothing
                Return BasePlane.Offset(If(data.Flip, -data.Distance, data.Distance))
            End Get
        End Property

        ''' <summary>The feature a selected object stands for: a feature, or the feature of a reference plane.</summary>
        Friend Shared Function FeatureOf(obj As Object) As Feature
            If TypeOf obj Is RefPlane Then Return DirectCast(obj, RefPlane).Feature
            Return TryCast(obj, Feature)
        End Function

        Public Function GetTypeName2() As String
            Return TypeName
        End Function

        Private ReadOnly Property Siblings As List(Of Feature)
            Get
                Return If(Parent Is Nothing, Document.Features, Parent.Children)
            End Get
        End Property

        Public Function GetNextFeature() As Object
            Dim list = Siblings
            Dim i = list.IndexOf(DirectCast(Me, Feature))
            If i < 0 OrElse i + 1 >= list.Count Then Return Nothing
            Return list(i + 1)
        End Function

        Friend Function Detach() As Feature
            Siblings.Remove(DirectCast(Me, Feature))
            Parent = Nothing
            Return DirectCast(Me, Feature)
        End Function

        ''' <summary>Removes the feature and what it did to bodies; a folder leaves its members in place.</summary>
        Friend Function Delete() As Boolean
            Dim list = Siblings
            Dim i = list.IndexOf(DirectCast(Me, Feature))
            If i < 0 Then Return False
            list.RemoveAt(i)
            If TypeName = "FtrFolder" Then
                For Each c In Children
                    c.Parent = Parent
                Next
                list.InsertRange(i, Children)
                Children.Clear()
            End If
            IsDeleted = True
            Dim part = TryCast(Document, PartDoc)
            If part IsNot Nothing Then
                For Each b In part.Bodies
                    b.Cuts.RemoveAll(Function(c) c.Feature Is Me)
                Next
            End If
            Return True
        End Function

        Public Iterator Function AllChildren() As IEnumerable(Of Feature)
            For Each c In Children
                Yield c
                For Each cc In c.AllChildren()
                    Yield cc
                Next
            Next
        End Function

        Friend Function TreeChildren() As List(Of TreeControlItem)
            Dim items = Children.Select(Function(c) New TreeControlItem(c, c.Name, c.TreeChildren())).ToList()
            items.AddRange(Bodies.Select(Function(b) New TreeControlItem(b, b.Name, New List(Of TreeControlItem))))
            Return items
        End Function

        Public Function GetNameForSelection(SelType As Integer) As String
            Return Name
        End Function

        Public Function GetDefinition() As Object
            Return Definition
        End Function

        Public Function ModifyDefinition(Definition As Object, TopDoc As Object, Component As Object) As Boolean
            ' TopDoc and Component are ignored and True is always returned; the host method
            ' rebuilds the feature from the definition and returns False when that fails.
            Me.Definition = Definition
            Return True
        End Function

        Public Function GetFirstDisplayDimension() As Object
            Return Dimensions.FirstOrDefault()?.Display
        End Function

        Public Function GetNextDisplayDimension(DisplayDimension As Object) As Object
            Dim i = Dimensions.FindIndex(Function(d) d.Display Is DisplayDimension)
            If i < 0 OrElse i + 1 >= Dimensions.Count Then Return Nothing
            Return Dimensions(i + 1).Display
        End Function

        Public Function Select2(Append As Boolean, Mark As Integer) As Boolean
            DirectCast(Document.App.ActiveDoc, IModelDoc2).Extension.MultiSelect2({Me}, Append, New SelectData With {.Mark = Mark})
            Return True
        End Function
    End Class

    Public Class Feature
        Inherits IFeature
        Public Sub New(doc As IModelDoc2, name As String, typeName As String)
            MyBase.New(doc, name, typeName)
        End Sub
    End Class

    Public Class ITreeControlItem
        Private ReadOnly _children As List(Of TreeControlItem)

        Public Sub New(obj As Object, text As String, children As List(Of TreeControlItem))
            [Object] = obj
            Me.Text = text
            _children = children
            For Each c In children
                c._siblings = children
            Next
        End Sub

        Private _siblings As List(Of TreeControlItem)

        Public ReadOnly Property [Object] As Object
        Public ReadOnly Property Text As String

        Public Function GetFirstChild() As TreeControlItem
            Return _children.FirstOrDefault()
        End Function

        Public Function GetNext() As TreeControlItem
            If _siblings Is Nothing Then Return Nothing
            Dim i = _siblings.IndexOf(DirectCast(Me, TreeControlItem))
            If i + 1 >= _siblings.Count Then Return Nothing
            Return _siblings(i + 1)
        End Function
    End Class

    Public Class TreeControlItem
        Inherits ITreeControlItem
        Public Sub New(obj As Object, text As String, children As List(Of TreeControlItem))
            MyBase.New(obj, text, children)
        End Sub
    End Class

    Public Class Dimension
        Public Sub New(owner As Feature, name As String, value As Double)
            Me.Owner = owner
            Me.Name = name
            SystemValue = value
            Display = New DisplayDimension(Me)
        End Sub

        Public ReadOnly Property Owner As Feature
        Public ReadOnly Property Name As String
        Public Property SystemValue As Double
        Public ReadOnly Property Display As DisplayDimension

        Public Function GetFeatureOwner() As Object
            Return Owner
        End Function
    End Class

    Public Class DisplayDimension
        Private ReadOnly _dimension As Dimension

        Public Sub New(dimension As Dimension)
            _dimension = dimension
        End Sub

        Public Property LinkedText As String

        Public Function GetDimension() As Object
            Return _dimension
        End Function

        Public Function SetLinkedText(Text As String) As Boolean
            LinkedText = Text
            Return True
        End Function
    End Class

    Public Class ExtrudeFeatureData2
        Public Property ReverseDirection As Boolean
        Public Property Depth As Double
        Public Property LinkToThickness As Boolean
        Public Property SelectionsAccessed As Boolean

        Public Function AccessSelections(TopDoc As Object, Component As Object) As Boolean
            SelectionsAccessed = True
            Return True
        End Function

        Public Sub ReleaseSelectionAccess()
            SelectionsAccessed = False
        End Sub
    End Class

    Public Class SurfaceOffsetFeatureData
        Public Property Distance As Double
        Public Property Flip As Boolean
    End Class

End Namespace
