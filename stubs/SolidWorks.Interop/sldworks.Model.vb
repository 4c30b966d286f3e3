' Stand-in for the CAD host's model interop (SolidWorks.Interop.sldworks): extension, selection,
' configurations, custom properties, features and their tree, geometry, components, sketches and
' drawing views. A CAD system is not rebuilt here; this plain in-memory model keeps real state.
' Members marked "host side" let the example and the tests build a model and act as the user.
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks

    ''' <summary>A plane by a point and a unit normal (host side helper).</summary>
    Public Class Plane
        Public Sub New(origin As Double(), normal As Double())
            Me.Origin = origin
            Dim len = Math.Sqrt(normal(0) ^ 2 + normal(1) ^ 2 + normal(2) ^ 2)
            Me.Normal = {normal(0) / len, normal(1) / len, normal(2) / len}
        End Sub
        Public ReadOnly Property Origin As Double()
        Public ReadOnly Property Normal As Double()

        ''' <summary>Signed distance of a point along the normal.</summary>
        Public Function Distance(p As Double()) As Double
            Return (p(0) - Origin(0)) * Normal(0) + (p(1) - Origin(1)) * Normal(1) + (p(2) - Origin(2)) * Normal(2)
        End Function

        Public Function Offset(distance As Double) As Plane
            Return New Plane({Origin(0) + Normal(0) * distance, Origin(1) + Normal(1) * distance, Origin(2) + Normal(2) * distance}, Normal)
        End Function

        Public Function Flipped() As Plane
            Return New Plane(Origin, {-Normal(0), -Normal(1), -Normal(2)})
        End Function

        ''' <summary>Plane frame: x and y axes in the plane, z the normal, origin as translation.</summary>
        Public Function ToTransform() As MathTransform
            Dim n = Normal
            Dim a = If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})
            Dim x = Cross(a, n)
            Dim lx = Math.Sqrt(x(0) ^ 2 + x(1) ^ 2 + x(2) ^ 2)
            x = {x(0) / lx, x(1) / lx, x(2) / lx}
            Dim y = Cross(n, x)
            Return New MathTransform({x(0), x(1), x(2), y(0), y(1), y(2), n(0), n(1), n(2), Origin(0), Origin(1), Origin(2), 1})
        End Function

        Private Shared Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function
    End Class

#Region "Extension, selection, configurations, properties"

    Public Class ModelDocExtension
        Private ReadOnly _doc As IModelDoc2

        Public Sub New(doc As IModelDoc2)
            _doc = doc
        End Sub

        ''' <summary>Host side: the commands run, in order.</summary>
        Public ReadOnly Property Commands As New List(Of Integer)

        ''' <summary>
        ''' Only records the command id and returns True without carrying out any command, apart
        ''' from one id that forces a rebuild; the SolidWorks RunCommand executes the host command.
        ''' </summary>
        Public Function RunCommand(CommandID As Integer, NewTitle As String) As Boolean
            Commands.Add(CommandID)
            If CommandID = 2555 Then _doc.ForceRebuild3(False)
            Return True
        End Function

        ''' <summary>"" gives the document's properties, a configuration name that configuration's.</summary>
        Public ReadOnly Property CustomPropertyManager(ConfigName As String) As CustomPropertyManager
            Get
                If String.IsNullOrEmpty(ConfigName) Then Return _doc.CustomProperties
                ' Any non-empty name yields the active configuration's manager in this stub,
                ' whereas the SolidWorks property returns the manager of the configuration so
                ' named.
                Return _doc.ConfigurationManager.ActiveConfiguration.CustomPropertyManager
            End Get
        End Property

        ''' <summary>
        ''' Selects a feature by "name", "name@component@assembly" or "name@document".
        ''' </summary>
        Public Function SelectByID2(Name As String, Type As String, X As Double, Y As Double, Z As Double, Append As Boolean, Mark As Integer, Callout As Object, SelectOption As Integer) As Boolean
            ' Only features are matched, by the part of the name before the first @; Type, the
            ' coordinates, Callout and SelectOption are ignored, unlike SolidWorks, which also
            ' selects edges, faces and other entities by type or by point.
            Dim parts = Name.Split("@"c)
            Dim docs As New List(Of IModelDoc2)
            Dim asm = TryCast(_doc, AssemblyDoc)
            If parts.Length > 1 AndAlso asm IsNot Nothing Then
                Dim comp = asm.FindComponent(parts(1))
                If comp IsNot Nothing Then docs.Add(comp.Document)
            End If
            docs.Add(_doc.EditDocument)
            docs.Add(_doc)
            For Each d In docs
                Dim feat = d.AllFeatures().FirstOrDefault(Function(f) f.Name = parts(0))
                If feat IsNot Nothing Then
                    _doc.Selection.Add(feat, Mark, Append)
                    Return True
                End If
            Next
            If Not Append Then _doc.ClearSelection2(True)
            Return False
        End Function

        Public Function MultiSelect2(Objects As Object, AppendFlag As Boolean, Data As SelectData) As Integer
            Dim count = 0
            If Not AppendFlag Then _doc.ClearSelection2(True)
            For Each obj In DirectCast(Objects, IEnumerable)
                _doc.Selection.Add(obj, If(Data Is Nothing, 0, Data.Mark), True)
                count += 1
            Next
            Return count
        End Function

        Public Function CreateMassProperty() As Object
            Return New MassProperty(_doc)
        End Function

        Public Function GetLastFeatureAdded() As Feature
            Return _doc.EditDocument.LastFeatureAdded
        End Function
    End Class

    Public Class SelectData
        Public Property Mark As Integer
    End Class

    Public Class SelectionMgr
        Private ReadOnly _doc As IModelDoc2
        Private ReadOnly _entries As New List(Of KeyValuePair(Of Object, Integer))

        Public Sub New(doc As IModelDoc2)
            _doc = doc
        End Sub

        ''' <summary>Host side: selects an object with a mark, as the user does.</summary>
        Public Sub Add(obj As Object, mark As Integer, append As Boolean)
            If Not append Then _entries.Clear()
            _entries.RemoveAll(Function(e) e.Key Is obj)
            _entries.Add(New KeyValuePair(Of Object, Integer)(obj, mark))
        End Sub

        Public Sub Clear()
            _entries.Clear()
        End Sub

        ''' <summary>Host side: the selected objects in order.</summary>
        Public Function SelectedObjects() As IEnumerable(Of Object)
            Return _entries.Select(Function(e) e.Key).ToList()
        End Function

        Private Function WithMark(mark As Integer) As List(Of KeyValuePair(Of Object, Integer))
            Return _entries.Where(Function(e) mark = -1 OrElse e.Value = mark).ToList()
        End Function

        Public Function GetSelectedObjectCount() As Integer
            Return _entries.Count
        End Function

        Public Function GetSelectedObjectCount2(Mark As Integer) As Integer
            Return WithMark(Mark).Count
        End Function

        ''' <summary>Index is 1-based among the selections with the mark (-1: any mark).</summary>
        Public Function GetSelectedObject6(Index As Integer, Mark As Integer) As Object
            Dim list = WithMark(Mark)
            If Index < 1 OrElse Index > list.Count Then Return Nothing
            Return list(Index - 1).Key
        End Function

        Public Function GetSelectedObjectType3(Index As Integer, Mark As Integer) As Integer
            Return SelectTypeOf(GetSelectedObject6(Index, Mark))
        End Function

        ''' <summary>Host side: the mark of the selection at a 1-based position.</summary>
        Public Function MarkAt(index As Integer) As Integer
            Return _entries(index - 1).Value
        End Function

        ''' <summary>
        ''' Action is ignored here and the mark is always replaced, while SolidWorks uses Action to
        ''' choose how the new mark is applied.
        ''' </summary>
        Public Function SetSelectedObjectMark(Index As Integer, Mark As Integer, Action As Integer) As Boolean
            If Index < 1 OrElse Index > _entries.Count Then Return False
            _entries(Index - 1) = New KeyValuePair(Of Object, Integer)(_entries(Index - 1).Key, Mark)
            Return True
        End Function

        Public Function CreateSelectData() As Object
            Return New SelectData()
        End Function

        ''' <summary>
        ''' Only a handful of object kinds are told apart and anything else reports nothing
        ''' selected, unlike SolidWorks, which reports the actual entity type.
        ''' </summary>
        Friend Shared Function SelectTypeOf(obj As Object) As Integer
            If obj Is Nothing Then Return swSelectType_e.swSelNOTHING
            If TypeOf obj Is Face2 Then Return swSelectType_e.swSelFACES
            If TypeOf obj Is RefPlane Then Return swSelectType_e.swSelDATUMPLANES
            If TypeOf obj Is Component2 Then Return swSelectType_e.swSelCOMPONENTS
            If TypeOf obj Is View Then Return swSelectType_e.swSelVIEWS
            If TypeOf obj Is Body2 Then Return swSelectType_e.swSelSOLIDBODIES
            Dim feat = TryCast(obj, Feature)
            If feat IsNot Nothing Then
                If feat.GetTypeName2() = "RefPlane" Then Return swSelectType_e.swSelDATUMPLANES
                If feat.IsSketch Then Return swSelectType_e.swSelSKETCHES
                Return swSelectType_e.swSelBODYFEATURES
            End If
            Return swSelectType_e.swSelNOTHING
        End Function
    End Class

    Public Class ConfigurationManager
        Public Sub New(doc As IModelDoc2)
            ' Every document gets a single fixed configuration in this stub, unlike SolidWorks,
            ' where the manager reflects the document's own configurations.
            ActiveConfiguration = New Configuration(doc, "Standard")
        End Sub
        Public ReadOnly Property ActiveConfiguration As Configuration
    End Class

    Public Class Configuration
        Private ReadOnly _doc As IModelDoc2

        Public Sub New(doc As IModelDoc2, name As String)
            _doc = doc
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property CustomPropertyManager As New CustomPropertyManager()

        ''' <summary>The root component stands for the assembly itself.</summary>
        Public Function GetRootComponent3(Resolve As Boolean) As Object
            Return New Component2(TryCast(_doc, AssemblyDoc), Nothing, IO.Path.GetFileNameWithoutExtension(_doc.GetTitle()))
        End Function
    End Class

    Public Class CustomPropertyManager
        Private ReadOnly _values As New Dictionary(Of String, String)

        ''' <summary>Host side: a property's value, Nothing when it is not set.</summary>
        Public ReadOnly Property Item(name As String) As String
            Get
                Dim value As String = Nothing
                _values.TryGetValue(name, value)
                Return value
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _values.Count
            End Get
        End Property

        ''' <summary>Returns 0 when added or changed, 1 when the property existed and was kept.</summary>
        Public Function Add3(FieldName As String, FieldType As Integer, FieldValue As String, OverwriteExisting As Integer) As Integer
            ' FieldType is ignored and every value is kept as plain text, whereas SolidWorks
            ' stores the property with the given type.
            If _values.ContainsKey(FieldName) AndAlso OverwriteExisting = CInt(swCustomPropertyAddOption_e.swCustomPropertyOnlyIfNew) Then Return 1
            _values(FieldName) = FieldValue
            Return 0
        End Function

        ''' <summary>The stand-in evaluates no expression: the resolved value is the stored text.</summary>
        Public Function Get5(FieldName As String, UseCached As Boolean, ByRef ValOut As String, ByRef ResolvedValOut As String, ByRef WasResolved As Boolean) As Integer
            Dim value As String = Nothing
            If _values.TryGetValue(FieldName, value) Then
                ValOut = value
                ResolvedValOut = value
                WasResolved = True
                Return 0
            End If
            ValOut = String.Empty
            ResolvedValOut = String.Empty
            WasResolved = False
            Return 1
        End Function
    End Class

#End Region

End Namespace
