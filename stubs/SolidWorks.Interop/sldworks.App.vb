' Stand-in for the CAD host's application interop (SolidWorks.Interop.sldworks): the host
' application, its frame, its command manager and its math utility. A CAD system is not rebuilt
' here; this plain in-memory host keeps real state for each call and does the plain thing it says.
' Members marked "host side" are not part of the add-in's API: the example and the tests use them
' to build documents and to act as the user.
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

Namespace SolidWorks.Interop.sldworks

    ''' <summary>One message box the host showed (host side).</summary>
    Public Class MessageRecord
        Public Property Text As String
        Public Property Icon As Integer
        Public Property Buttons As Integer
    End Class

    Public Class ISldWorks
        Private _activeDoc As ModelDoc2
        Private ReadOnly _frame As New Frame()
        Private _commandManager As CommandManager

        ''' <summary>Host side: the revision string RevisionNumber answers.</summary>
        Public Property Revision As String = "30.1.0"
        ''' <summary>Host side: the object given to SetAddinCallbackInfo.</summary>
        Public ReadOnly Property CallbackTarget As Object
        ''' <summary>Host side: open documents, message boxes shown, pages created.</summary>
        Public ReadOnly Property Documents As New List(Of ModelDoc2)
        Public ReadOnly Property Messages As New List(Of MessageRecord)
        Public ReadOnly Property Pages As New List(Of PropertyManagerPage2)
        ''' <summary>Host side: the answers the user gives to the next message boxes, in turn.</summary>
        Public ReadOnly Property MessageAnswers As New Queue(Of swMessageBoxResult_e)

        Public Function RevisionNumber() As String
            Return Revision
        End Function

        Public Function SetAddinCallbackInfo(ModuleHandle As Long, AddinCallbacks As Object, Cookie As Integer) As Boolean
            _CallbackTarget = AddinCallbacks
            Return True
        End Function

        Public Function GetCommandManager(Cookie As Integer) As CommandManager
            If _commandManager Is Nothing Then _commandManager = New CommandManager()
            Return _commandManager
        End Function

        ''' <summary>Host side: the command manager handed out, if any.</summary>
        Public ReadOnly Property CommandManager As CommandManager
            Get
                Return _commandManager
            End Get
        End Property

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return _activeDoc
            End Get
        End Property

        Public Function Frame() As Object
            Return _frame
        End Function

        Public Function GetMathUtility() As Object
            Return New MathUtility()
        End Function

        ''' <summary>
        ''' Without a queued answer the user takes the first button: OK, or Yes.
        ''' </summary>
        Public Function SendMsgToUser2(Message As String, Icon As Integer, Buttons As Integer) As Integer
            Messages.Add(New MessageRecord With {.Text = Message, .Icon = Icon, .Buttons = Buttons})
            If MessageAnswers.Count > 0 Then Return MessageAnswers.Dequeue()
            Select Case CType(Buttons, swMessageBoxBtn_e)
                Case swMessageBoxBtn_e.swMbYesNo, swMessageBoxBtn_e.swMbYesNoCancel
                    Return swMessageBoxResult_e.swMbHitYes
                Case Else
                    Return swMessageBoxResult_e.swMbHitOk
            End Select
        End Function

        Public Function CreatePropertyManagerPage(Title As String, Options As Integer, Handler As Object, ByRef Errors As Integer) As Object
            Dim page As New PropertyManagerPage2(Me, Title, Options, TryCast(Handler, PropertyManagerPage2Handler9))
            Pages.Add(page)
            Errors = CInt(swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay)
            Return page
        End Function

        ''' <summary>Host side: opens a new document of the given type and makes it active.</summary>
        Public Function NewDocument(type As swDocumentTypes_e, title As String) As ModelDoc2
            Dim doc As ModelDoc2
            Select Case type
                Case swDocumentTypes_e.swDocPART : doc = New PartDoc(Me, title)
                Case swDocumentTypes_e.swDocASSEMBLY : doc = New AssemblyDoc(Me, title)
                Case swDocumentTypes_e.swDocDRAWING : doc = New DrawingDoc(Me, title)
                Case Else : Throw New ArgumentException("type")
            End Select
            Documents.Add(doc)
            _activeDoc = doc
            Return doc
        End Function

        ''' <summary>
        ''' Activates a document by its title: an open one, or a part loaded by an open assembly,
        ''' which then opens in its own window. Nothing when there is no such document.
        ''' </summary>
        Public Function ActivateDoc3(Name As String, UseUserPreferences As Boolean, Option_ As Integer, ByRef Errors As Integer) As Object
            Dim doc = Documents.FirstOrDefault(Function(d) d.GetTitle() = Name)
            If doc Is Nothing Then
                doc = Documents.OfType(Of AssemblyDoc)().SelectMany(Function(a) a.Components).Select(Function(c) TryCast(c.Document, ModelDoc2)).FirstOrDefault(Function(d) d IsNot Nothing AndAlso d.GetTitle() = Name)
                If doc IsNot Nothing Then Documents.Add(doc)
            End If
            Errors = If(doc Is Nothing, 1, 0)
            If doc IsNot Nothing Then _activeDoc = doc
            Return doc
        End Function

        Public Sub CloseDoc(Name As String)
            Dim doc = Documents.FirstOrDefault(Function(d) d.GetTitle() = Name)
            If doc Is Nothing Then Return
            Documents.Remove(doc)
            If _activeDoc Is doc Then _activeDoc = Documents.LastOrDefault()
        End Sub
    End Class

    Public Class SldWorks
        Inherits ISldWorks
    End Class

    ''' <summary>The host's main frame. The stand-in has no window: its handle is 0 unless set.</summary>
    Public Class Frame
        Public Property Handle As Long
        Public Function GetHWndx64() As Long
            Return Handle
        End Function
    End Class

#Region "Command manager"

    ''' <summary>One command item of a group (host side record).</summary>
    Public Class CommandItem
        Public Property Name As String
        Public Property Hint As String
        Public Property ToolTip As String
        Public Property ImageListIndex As Integer
        Public Property CallbackFunction As String
        Public Property EnableMethod As String
        Public Property UserID As Integer
        Public Property MenuTBOption As Integer
    End Class

    Public Class ICommandManager
        Private _nextCommandId As Integer = 40000

        ''' <summary>Host side: the groups and tabs that exist.</summary>
        Public ReadOnly Property Groups As New List(Of CommandGroup)
        Public ReadOnly Property Tabs As New List(Of CommandTab)

        Public Function CreateCommandGroup2(UserID As Integer, Title As String, ToolTip As String, Hint As String, Position As Integer, IgnorePreviousVersion As Boolean, ByRef Errors As Integer) As CommandGroup
            Dim group = Groups.FirstOrDefault(Function(g) g.UserID = UserID)
            If group Is Nothing Then
                group = New CommandGroup(UserID, Title, _nextCommandId)
                _nextCommandId += 1000
                Groups.Add(group)
                Errors = 0
            Else
                Errors = 1
            End If
            Return group
        End Function

        Public Function RemoveCommandGroup(UserID As Integer) As Boolean
            Return Groups.RemoveAll(Function(g) g.UserID = UserID) > 0
        End Function

        Public Function GetCommandTab(DocumentType As Integer, Name As String) As CommandTab
            Return Tabs.FirstOrDefault(Function(t) t.DocumentType = DocumentType AndAlso t.Name = Name)
        End Function

        Public Function AddCommandTab(DocumentType As Integer, Name As String) As CommandTab
            Dim tab As New CommandTab(DocumentType, Name)
            Tabs.Add(tab)
            Return tab
        End Function

        Public Function RemoveCommandTab(Tab As CommandTab) As Boolean
            Return Tabs.Remove(Tab)
        End Function
    End Class

    Public Class CommandManager
        Inherits ICommandManager
    End Class

    Public Class ICommandGroup
        Private ReadOnly _firstCommandId As Integer

        Public Sub New(userId As Integer, title As String, firstCommandId As Integer)
            Me.UserID = userId
            Me.Title = title
            _firstCommandId = firstCommandId
        End Sub

        Public ReadOnly Property UserID As Integer
        Public ReadOnly Property Title As String
        Public Property IconList As Object
        Public Property MainIconList As Object
        Public Property HasToolbar As Boolean
        Public Property HasMenu As Boolean
        ''' <summary>Host side: the items and whether the group was activated.</summary>
        Public ReadOnly Property Items As New List(Of CommandItem)
        Public ReadOnly Property IsActive As Boolean

        ''' <summary>Returns the item's index within the group.</summary>
        Public Function AddCommandItem2(Name As String, Position As Integer, HintString As String, ToolTip As String, ImageListIndex As Integer, CallbackFunction As String, EnableMethod As String, UserID As Integer, MenuTBOption As Integer) As Integer
            Items.Add(New CommandItem With {.Name = Name, .Hint = HintString, .ToolTip = ToolTip, .ImageListIndex = ImageListIndex, .CallbackFunction = CallbackFunction, .EnableMethod = EnableMethod, .UserID = UserID, .MenuTBOption = MenuTBOption})
            Return Items.Count - 1
        End Function

        Public Function AddSpacer2(Position As Integer, MenuTBOption As Integer) As Boolean
            Return True
        End Function

        Public Function Activate() As Boolean
            _IsActive = True
            Return True
        End Function

        ''' <summary>The command id, unique in the host, of the item at the given index.</summary>
        Public Function CommandID(Index As Integer) As Integer
            If Index < 0 OrElse Index >= Items.Count Then Return -1
            Return _firstCommandId + Index
        End Function
    End Class

    Public Class CommandGroup
        Inherits ICommandGroup
        Public Sub New(userId As Integer, title As String, firstCommandId As Integer)
            MyBase.New(userId, title, firstCommandId)
        End Sub
    End Class

    Public Class CommandTab
        Public Sub New(documentType As Integer, name As String)
            Me.DocumentType = documentType
            Me.Name = name
        End Sub

        Public ReadOnly Property DocumentType As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Boxes As New List(Of CommandTabBox)

        Public Function AddCommandTabBox() As CommandTabBox
            Dim box As New CommandTabBox()
            Boxes.Add(box)
            Return box
        End Function
    End Class

    Public Class CommandTabBox
        Public ReadOnly Property CommandIDs As New List(Of Integer)
        Public ReadOnly Property TextTypes As New List(Of Integer)

        Public Function AddCommands(CommandIDs As Object, TextTypes As Object) As Boolean
            Dim ids = DirectCast(CommandIDs, Integer())
            Dim types = DirectCast(TextTypes, Integer())
            If ids.Length <> types.Length Then Return False
            Me.CommandIDs.AddRange(ids)
            Me.TextTypes.AddRange(types)
            Return True
        End Function
    End Class

#End Region

#Region "Math"

    Public Class MathUtility
        Public Function CreatePoint(ArrayDataIn As Object) As Object
            Return New MathPoint(ToDoubles(ArrayDataIn, 3))
        End Function

        Public Function CreateVector(ArrayDataIn As Object) As Object
            Return New MathVector(ToDoubles(ArrayDataIn, 3))
        End Function

        ''' <summary>13 values: rotation 0-8 (row i is the image of axis i), translation 9-11, scale 12.</summary>
        Public Function CreateTransform(ArrayDataIn As Object) As Object
            Return New MathTransform(ToDoubles(ArrayDataIn, 13))
        End Function

        Friend Shared Function ToDoubles(data As Object, count As Integer) As Double()
            Dim values(count - 1) As Double
            Dim i = 0
            For Each v In DirectCast(data, IEnumerable)
                If i >= count Then Exit For
                values(i) = CDbl(v)
                i += 1
            Next
            Return values
        End Function
    End Class

    ''' <summary>The coordinates of a point, a vector or a transform.</summary>
    Public MustInherit Class MathData
        Protected ReadOnly Data As Double()

        Protected Sub New(data As Double())
            Me.Data = data
        End Sub

        Public ReadOnly Property ArrayData As Object
            Get
                Return Data.Clone()
            End Get
        End Property
    End Class

    Public Class MathPoint
        Inherits MathData
        Public Sub New(data As Double())
            MyBase.New(data)
        End Sub

        Public Function MultiplyTransform(Transform As MathTransform) As Object
            Return New MathPoint(Transform.Apply(Data, True))
        End Function
    End Class

    Public Class MathVector
        Inherits MathData
        Public Sub New(data As Double())
            MyBase.New(data)
        End Sub

        ''' <summary>A vector turns and scales with the transform but does not move.</summary>
        Public Function MultiplyTransform(Transform As MathTransform) As Object
            Return New MathVector(Transform.Apply(Data, False))
        End Function
    End Class

    Public Class MathTransform
        Inherits MathData
        Public Sub New(data As Double())
            MyBase.New(data)
        End Sub

        ''' <summary>p' = p · R · scale + T (T only for points).</summary>
        Friend Function Apply(p As Double(), withTranslation As Boolean) As Double()
            Dim s = If(Data(12) = 0, 1.0, Data(12))
            Dim r(2) As Double
            For j = 0 To 2
                r(j) = (p(0) * Data(j) + p(1) * Data(3 + j) + p(2) * Data(6 + j)) * s
                If withTranslation Then r(j) += Data(9 + j)
            Next
            Return r
        End Function

        Public Function Inverse() As Object
            Dim s = If(Data(12) = 0, 1.0, Data(12))
            Dim m(8) As Double
            For i = 0 To 8
                m(i) = Data(i) * s
            Next
            Dim det = m(0) * (m(4) * m(8) - m(5) * m(7)) - m(1) * (m(3) * m(8) - m(5) * m(6)) + m(2) * (m(3) * m(7) - m(4) * m(6))
            Dim inv(12) As Double
            inv(0) = (m(4) * m(8) - m(5) * m(7)) / det
            inv(1) = (m(2) * m(7) - m(1) * m(8)) / det
            inv(2) = (m(1) * m(5) - m(2) * m(4)) / det
            inv(3) = (m(5) * m(6) - m(3) * m(8)) / det
            inv(4) = (m(0) * m(8) - m(2) * m(6)) / det
            inv(5) = (m(2) * m(3) - m(0) * m(5)) / det
            inv(6) = (m(3) * m(7) - m(4) * m(6)) / det
            inv(7) = (m(1) * m(6) - m(0) * m(7)) / det
            inv(8) = (m(0) * m(4) - m(1) * m(3)) / det
            For j = 0 To 2
                inv(9 + j) = -(Data(9) * inv(j) + Data(10) * inv(3 + j) + Data(11) * inv(6 + j))
            Next
            inv(12) = 1
            Return New MathTransform(inv)
        End Function
    End Class

#End Region

End Namespace
