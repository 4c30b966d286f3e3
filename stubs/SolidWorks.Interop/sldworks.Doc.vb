' Stand-in for the CAD host's document interop (SolidWorks.Interop.sldworks): documents, their
' features, feature tree, bodies, faces, components, selection and custom properties. A CAD
' system is not rebuilt here; this plain in-memory model keeps real state and does the plain
' thing each call says. Members marked "host side" let the example and the tests build documents
' and act as the user.
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

#Region "Documents"

    Public Class IModelDoc2
        Private ReadOnly _title As String
        Private ReadOnly _typeCode As Integer

        Public Sub New(app As ISldWorks, title As String, typeCode As swDocumentTypes_e)
            Me.App = app
            _title = title
            _typeCode = typeCode
            _Extension = New ModelDocExtension(Me)
            _FeatureManager = New FeatureManager(Me)
            _SelectionManager = New SelectionMgr(Me)
            _ConfigurationManager = New ConfigurationManager(Me)
            _SketchManager = New SketchManager(Me)
        End Sub

        ''' <summary>Host side: the application and the document's own state.</summary>
        Public ReadOnly Property App As ISldWorks
        Public ReadOnly Property Features As New List(Of Feature)
        Public ReadOnly Property CustomProperties As New CustomPropertyManager()
        Public ReadOnly Property ModelViews As New List(Of ModelView) From {New ModelView()}
        Public ReadOnly Property Extension As ModelDocExtension
        Public ReadOnly Property FeatureManager As FeatureManager
        Public ReadOnly Property SelectionManager As Object

        ''' <summary>The selection manager, typed.</summary>
        Friend ReadOnly Property Selection As SelectionMgr
            Get
                Return DirectCast(SelectionManager, SelectionMgr)
            End Get
        End Property
        Public ReadOnly Property ConfigurationManager As ConfigurationManager
        Public ReadOnly Property SketchManager As SketchManager
        Public Property SaveFlag As Boolean
        Public Property RebuildCount As Integer
        Public Property NamedView As String
        Public Property LastFeatureAdded As Feature

        ''' <summary>The document type code (swDocumentTypes_e), as the host's API gives it.</summary>
        Public Shadows Function [GetType]() As Integer
            Return _typeCode
        End Function

        Public Function GetTitle() As String
            Return _title
        End Function

        ''' <summary>Host side: appends a top-level feature.</summary>
        Public Function AddFeature(name As String, typeName As String) As Feature
            Dim feat As New Feature(Me, name, typeName)
            Features.Add(feat)
            LastFeatureAdded = feat
            Return feat
        End Function

        ''' <summary>Host side: appends a reference plane through a point with a normal.</summary>
        Public Function AddPlane(name As String, origin As Double(), normal As Double()) As RefPlane
            Dim feat = AddFeature(name, "RefPlane")
            feat.RefPlane = New RefPlane(feat, New Plane(origin, normal))
            Return feat.RefPlane
        End Function

        ''' <summary>Host side: every feature, sub-features included, in tree order.</summary>
        Public Iterator Function AllFeatures() As IEnumerable(Of Feature)
            For Each f In Features
                Yield f
                For Each c In f.AllChildren()
                    Yield c
                Next
            Next
        End Function

        Public Function FirstFeature() As Object
            Return Features.FirstOrDefault()
        End Function

        Public Function GetActiveConfiguration() As Object
            Return ConfigurationManager.ActiveConfiguration
        End Function

        ''' <summary>
        ''' All is ignored and every selection is cleared, whereas in SolidWorks False keeps the
        ''' selections held in the lists of an active PropertyManager page.
        ''' </summary>
        Public Sub ClearSelection2(All As Boolean)
            Selection.Clear()
        End Sub

        Public Function SelectByID(Name As String, Type As String, X As Double, Y As Double, Z As Double) As Boolean
            Return Extension.SelectByID2(Name, Type, X, Y, Z, True, 0, Nothing, 0)
        End Function

        Private Sub SetSelectedVisible(visible As Boolean, sketches As Boolean)
            For Each obj In Selection.SelectedObjects()
                Dim feat = Feature.FeatureOf(obj)
                If feat Is Nothing Then Continue For
                Dim isSketch = feat.GetTypeName2() = "ProfileFeature" OrElse feat.GetTypeName2() = "3DProfileFeature"
                If isSketch = sketches Then feat.Visible = visible
            Next
        End Sub

        Public Sub BlankSketch()
            SetSelectedVisible(False, True)
        End Sub

        Public Sub UnblankSketch()
            SetSelectedVisible(True, True)
        End Sub

        Public Sub BlankRefGeom()
            SetSelectedVisible(False, False)
        End Sub

        Public Sub UnBlankRefGeom()
            SetSelectedVisible(True, False)
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, whereas in SolidWorks it redraws the graphics area.
        ''' </summary>
        Public Sub GraphicsRedraw2()
        End Sub

        Public Sub SetSaveFlag()
            SaveFlag = True
        End Sub

        ''' <summary>
        ''' Only counts the call and always returns True, whereas in SolidWorks it rebuilds the
        ''' model and can report a failed rebuild.
        ''' </summary>
        Public Function ForceRebuild3(TopOnly As Boolean) As Boolean
            RebuildCount += 1
            Return True
        End Function

        Public Function GetEntityName(Entity As Object) As String
            If TypeOf Entity Is RefPlane Then Return DirectCast(Entity, RefPlane).Feature.Name
            If TypeOf Entity Is Feature Then Return DirectCast(Entity, Feature).Name
            Return String.Empty
        End Function

        ''' <summary>A dimension by "D1@feature" or "D1@feature@component".</summary>
        Public Function Parameter(Name As String) As Object
            Dim parts = Name.Split("@"c)
            If parts.Length < 2 Then Return Nothing
            Dim doc As IModelDoc2 = Me
            If parts.Length > 2 AndAlso TypeOf Me Is AssemblyDoc Then
                Dim comp = DirectCast(Me, AssemblyDoc).FindComponent(parts(2))
                If comp IsNot Nothing Then doc = comp.Document
            End If
            Dim feat = doc.AllFeatures().FirstOrDefault(Function(f) f.Name = parts(1))
            Return feat?.Dimensions.FirstOrDefault(Function(d) d.Name = parts(0))
        End Function

        ''' <summary>The document that features and sketches go into (the edited part in an assembly).</summary>
        Friend Overridable ReadOnly Property EditDocument As IModelDoc2
            Get
                Return Me
            End Get
        End Property

        Public Sub EditSketch()
            Dim sketch = TryCast(Selection.SelectedObjects().FirstOrDefault(), Feature)
            SketchManager.ActiveSketch = sketch
        End Sub

        ''' <summary>Offsets the selected faces' edges into the open sketch.</summary>
        Public Function SketchOffsetEntities2(Offset As Double, BothDirections As Boolean, Chain As Boolean) As Boolean
            Dim sketch = SketchManager.ActiveSketch
            If sketch Is Nothing Then Return False
            Dim faces = Selection.SelectedObjects().OfType(Of Face2)().ToList()
            If faces.Count = 0 Then Return False
            For Each f In faces
                sketch.SketchOffsets.Add(New SketchOffset With {.Face = f, .Offset = Offset})
            Next
            Return True
        End Function

        ''' <summary>Deletes the selected features.</summary>
        Public Function EditDelete() As Boolean
            Dim deleted = False
            For Each obj In Selection.SelectedObjects().ToList()
                Dim feat = Feature.FeatureOf(obj)
                If feat IsNot Nothing Then deleted = feat.Delete() OrElse deleted
            Next
            ClearSelection2(True)
            Return deleted
        End Function

        ''' <summary>
        ''' ViewId is ignored and the name is only stored, whereas in SolidWorks an empty name makes
        ''' it show the standard view given by ViewId.
        ''' </summary>
        Public Sub ShowNamedView2(VName As String, ViewId As Integer)
            NamedView = VName
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, whereas in SolidWorks it zooms the view so the whole model
        ''' fits.
        ''' </summary>
        Public Sub ViewZoomtofit2()
        End Sub

        Public Function GetFirstModelView() As Object
            Return ModelViews.FirstOrDefault()
        End Function

        Public Sub Insert3DSketch2(UpdateEditRebuild As Boolean)
            SketchManager.Toggle3DSketch()
        End Sub

        Public Function CreateLine2(X1 As Double, Y1 As Double, Z1 As Double, X2 As Double, Y2 As Double, Z2 As Double) As Object
            Dim seg As New SketchSegment With {.Start = {X1, Y1, Z1}, .End = {X2, Y2, Z2}}
            SketchManager.ActiveSketch?.Segments.Add(seg)
            Return seg
        End Function

        ''' <summary>
        ''' Returns a SketchSegment whose End is Nothing, whereas in SolidWorks the result is a
        ''' sketch point object.
        ''' </summary>
        Public Function CreatePoint2(X As Double, Y As Double, Z As Double) As Object
            Dim seg As New SketchSegment With {.Start = {X, Y, Z}, .End = Nothing}
            SketchManager.ActiveSketch?.Segments.Add(seg)
            Return seg
        End Function
    End Class

    Public Class ModelDoc2
        Inherits IModelDoc2
        Public Sub New(app As ISldWorks, title As String, typeCode As swDocumentTypes_e)
            MyBase.New(app, title, typeCode)
        End Sub
    End Class

    Public Class PartDoc
        Inherits ModelDoc2

        Public Sub New(app As ISldWorks, title As String)
            MyBase.New(app, title, swDocumentTypes_e.swDocPART)
        End Sub

        ''' <summary>Host side: the part's bodies and display states.</summary>
        Public ReadOnly Property Bodies As New List(Of Body2)
        Public ReadOnly Property DisplayStates As New List(Of String)
        ''' <summary>Host side: when False, RemoveAllDisplayStates fails.</summary>
        Public Property DisplayStatesRemovable As Boolean = True

        ''' <summary>Host side: adds a box body from min to max corner (metres).</summary>
        Public Function AddBody(name As String, min As Double(), max As Double()) As Body2
            Dim body As New Body2(Me, name, min, max)
            Bodies.Add(body)
            Return body
        End Function

        ''' <summary>Nothing when the part has no body, as the host answers.</summary>
        Public Function GetBodies2(BodyType As Integer, BVisibleOnly As Boolean) As Object
            ' BodyType and BVisibleOnly are ignored, so every body is returned, whereas in
            ' SolidWorks they filter the bodies by type and by visibility.
            If Bodies.Count = 0 Then Return Nothing
            Return Bodies.Cast(Of Object)().ToArray()
        End Function

        ''' <summary>Host side: how often RemoveAllDisplayStates was called.</summary>
        Public Property DisplayStateRemovals As Integer

        Public Function RemoveAllDisplayStates() As Boolean
            DisplayStateRemovals += 1
            If Not DisplayStatesRemovable Then Return False
            DisplayStates.Clear()
            Return True
        End Function
    End Class

    Public Class AssemblyDoc
        Inherits ModelDoc2

        Private _editComponent As Component2
        Private _virtualCount As Integer

        Public Sub New(app As ISldWorks, title As String)
            MyBase.New(app, title, swDocumentTypes_e.swDocASSEMBLY)
        End Sub

        ''' <summary>Host side: the components placed in the assembly.</summary>
        Public ReadOnly Property Components As New List(Of Component2)

        ''' <summary>Host side: places a part as a new component, optionally lightweight.</summary>
        Public Function AddComponent(part As PartDoc, Optional lightweight As Boolean = False) As Component2
            Dim count = Components.Where(Function(c) c.Document Is part).Count() + 1
            Dim comp As New Component2(Me, part, $"{IO.Path.GetFileNameWithoutExtension(part.GetTitle())}-{count}") With {.IsLightweight = lightweight}
            Components.Add(comp)
            Return comp
        End Function

        Friend Function FindComponent(name As String) As Component2
            Return Components.FirstOrDefault(Function(c) c.Name2 = name)
        End Function

        Public Function GetComponents(ToplevelOnly As Boolean) As Object
            If Components.Count = 0 Then Return Nothing
            Return Components.Cast(Of Object)().ToArray()
        End Function

        Public Function GetLightWeightComponentCount() As Integer
            Return Components.Where(Function(c) c.IsLightweight).Count()
        End Function

        Public Function ResolveAllLightWeightComponents(WarnUser As Boolean) As Integer
            For Each c In Components
                c.IsLightweight = False
            Next
            Return 0
        End Function

        ''' <summary>A new virtual part with the three default planes and a sketch, placed as a component.</summary>
        Public Function InsertNewVirtualPart(Face As Object, ByRef Component As Component2) As Integer
            _virtualCount += 1
            Dim part As New PartDoc(App, $"Teil{_virtualCount}^{GetTitle()}")
            part.AddPlane("Ebene vorne", {0, 0, 0}, {0, 0, 1})
            part.AddPlane("Ebene oben", {0, 0, 0}, {0, 1, 0})
            part.AddPlane("Ebene rechts", {0, 0, 0}, {1, 0, 0})
            part.AddFeature("Skizze1", "ProfileFeature")
            Component = New Component2(Me, part, $"Teil{_virtualCount}^{IO.Path.GetFileNameWithoutExtension(GetTitle())}-1")
            Components.Add(Component)
            Return 1
        End Function

        ''' <summary>Edits the selected component's part in context.</summary>
        Public Function EditPart2(Silent As Boolean, AllowReadOnly As Boolean, ByRef Information As Integer) As Integer
            Dim sel = Selection.SelectedObjects().ToList()
            Dim comp = sel.OfType(Of Component2)().LastOrDefault()
            If comp Is Nothing Then
                Dim ent = sel.OfType(Of IEntity)().LastOrDefault()
                comp = TryCast(ent?.GetComponent(), Component2)
            End If
            Information = If(comp Is Nothing, 1, 0)
            If comp IsNot Nothing Then
                _editComponent = comp
                ClearSelection2(True)
            End If
            Return Information
        End Function

        Public Function EditPart() As Integer
            Dim info As Integer
            Return EditPart2(True, True, info)
        End Function

        Public Sub EditAssembly()
            _editComponent = Nothing
        End Sub

        ''' <summary>Host side: the component being edited, if any.</summary>
        Public ReadOnly Property EditComponent As Component2
            Get
                Return _editComponent
            End Get
        End Property

        Public Function GetEditTarget() As Object
            If _editComponent IsNot Nothing Then Return _editComponent.Document
            Return Me
        End Function

        Friend Overrides ReadOnly Property EditDocument As IModelDoc2
            Get
                Return DirectCast(GetEditTarget(), IModelDoc2)
            End Get
        End Property
    End Class

    Public Class DrawingDoc
        Inherits ModelDoc2

        Public Sub New(app As ISldWorks, title As String)
            MyBase.New(app, title, swDocumentTypes_e.swDocDRAWING)
            Views.Add(New View(Me, "Blatt1"))
        End Sub

        ''' <summary>Host side: the sheet first, then its drawing views.</summary>
        Public ReadOnly Property Views As New List(Of View)
        ''' <summary>Host side: every value AutomaticViewUpdate was set to, in turn.</summary>
        Public ReadOnly Property ViewUpdateHistory As New List(Of Boolean)
        Private _automaticViewUpdate As Boolean = True

        Public Property AutomaticViewUpdate As Boolean
            Get
                Return _automaticViewUpdate
            End Get
            Set(value As Boolean)
                _automaticViewUpdate = value
                ViewUpdateHistory.Add(value)
            End Set
        End Property

        ''' <summary>Host side: adds a drawing view with the given model-to-view transform.</summary>
        Public Function AddView(name As String, modelToView As MathTransform) As View
            Dim v As New View(Me, name) With {.ModelToViewTransform = modelToView}
            Views.Add(v)
            Return v
        End Function

        Public Function GetFirstView() As Object
            Return Views.FirstOrDefault()
        End Function
    End Class

    Public Class ModelView
        ''' <summary>Host side: every value EnableGraphicsUpdate was set to, in turn.</summary>
        Public ReadOnly Property GraphicsUpdateHistory As New List(Of Boolean)
        Private _enableGraphicsUpdate As Boolean = True

        Public Property EnableGraphicsUpdate As Boolean
            Get
                Return _enableGraphicsUpdate
            End Get
            Set(value As Boolean)
                _enableGraphicsUpdate = value
                GraphicsUpdateHistory.Add(value)
            End Set
        End Property
        Public Property NextView As ModelView
        Public Function GetNext() As Object
            Return NextView
        End Function
    End Class

#End Region

End Namespace
