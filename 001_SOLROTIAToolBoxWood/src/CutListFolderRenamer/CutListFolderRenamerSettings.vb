' Holds the renamer's options as a view-model that XmlSerializer can round-trip. It stores the
' custom property names that form the name prefix, their separator, and the cut-list property name
' and index. It also stores a first index and a digit count. Setters clamp numbers to at least 1
' and replace empty strings with defaults. The Boolean constructor seeds one default property
' entry, while the parameterless one, which the serializer needs, leaves the list empty.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Namespace CutListFolderRenamer
    <Serializable()> _
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class CutListFolderRenamerSettings
        Inherits FrameWork.MVVM.ViewModelBase.ViewModel
        Implements ISettings

        Private _firstIndex As Integer = 1
        Private _digits As Integer = 1
        Private _CutListFolderPropertyName As String = "Zuschnittselement"
        Private _CutListFolderPropertyIndex As String = "LfdNummer"
        ''' <summary>
        ''' Starts as an empty list, so PropertyNames is Nothing only if it is set that way.
        ''' </summary>
        Private _PropertyNames As New ObservableCollection(Of CustomProperty)
        Private _PropertySeperator As String = String.Empty

        Public Sub New(standard As Boolean)
            If standard Then
                ' Replaces the empty list with a single entry named PNummer.
                PropertyNames = New ObservableCollection(Of CustomProperty) From {New CustomProperty() With {.Name = "PNummer"}}
            End If
        End Sub

        Public Sub New()
        End Sub

        Public Property CutListFolderPropertyName As String
            Get
                Return _CutListFolderPropertyName
            End Get
            Set(value As String)
                ' Null or empty falls back to the default, but whitespace is kept as given.
                If String.IsNullOrEmpty(value) Then
                    value = "Zuschnittselement"
                End If
                _CutListFolderPropertyName = value
            End Set
        End Property
        Public Property CutListFolderPropertyIndex As String
            Get
                Return _CutListFolderPropertyIndex
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    value = "LfdNummer"
                End If
                _CutListFolderPropertyIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Accepts Nothing, which is why the renamer checks for Nothing before building its prefix.
        ''' </summary>
        Public Property PropertyNames As ObservableCollection(Of CustomProperty)
            Get
                Return _PropertyNames
            End Get
            Set(value As ObservableCollection(Of CustomProperty))
                _PropertyNames = value
            End Set
        End Property
        ''' <summary>
        ''' Empty is allowed and means prefix values are joined with nothing between them.
        ''' </summary>
        Public Property PropertySeperator As String
            Get
                Return _PropertySeperator
            End Get
            Set(value As String)
                _PropertySeperator = value
            End Set
        End Property

        Public Property FirstIndex As Integer
            Get
                Return _firstIndex
            End Get
            Set(value As Integer)
                ' Zero or negative input, such as -3, is stored as 1.
                If value < 1 Then
                    value = 1
                End If
                _firstIndex = value
            End Set
        End Property
        Public Property Digits As Integer
            Get
                Return _digits
            End Get
            Set(value As Integer)
                If value < 1 Then
                    value = 1
                End If
                _digits = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each entry carries only the property name that is read from the document.
    ''' </summary>
    Public Class CustomProperty
        Public Property Name As String
    End Class
End Namespace
