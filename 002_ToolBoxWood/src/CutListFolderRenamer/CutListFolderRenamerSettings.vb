' Holds the options of the cut-list folder renamer as an XML-serializable view model. The Boolean
' constructor gives the standard set with the single property name PNummer. The parameterless one,
' which XmlSerializer uses, starts with an empty list. The name and number setters replace empty
' names or values below 1 with defaults, so those options are never empty or below 1.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports SOLROTIA.FrameWork.MVVM.ViewModelBase

Namespace CutListFolderRenamer
    <Serializable>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class CutListFolderRenamerSettings
        Inherits ViewModel
        Implements ISettings

        Private _firstIndex As Integer = 1
        Private _digits As Integer = 1
        Private _CutListFolderPropertyName As String = "Zuschnittselement"
        Private _CutListFolderPropertyIndex As String = "LfdNummer"
        ''' <summary>
        ''' Ordered property names whose values Process joins into the folder name prefix. The
        ''' property can be set to Nothing, which Process treats like an empty list.
        ''' </summary>
        Private _PropertyNames As ObservableCollection(Of CustomProperty)
        ''' <summary>
        ''' Placed after every property value, including the last. It is not normalized, so an empty
        ''' separator joins the values directly.
        ''' </summary>
        Private _PropertySeperator As String


        Public Sub New()
            PropertyNames = New ObservableCollection(Of CustomProperty)
            PropertySeperator = String.Empty
        End Sub

        Public Sub New(standard As Boolean)
            PropertyNames = New ObservableCollection(Of CustomProperty)
            PropertySeperator = String.Empty

            ' With standard False the result equals the parameterless constructor.
            If standard Then
                PropertyNames = New ObservableCollection(Of CustomProperty) From {
                    New CustomProperty() With {.Name = "PNummer"}
                }
            End If
        End Sub


        Public Property CutListFolderPropertyName As String
            Get
                Return _CutListFolderPropertyName
            End Get
            Set(value As String)
                ' Null or empty input restores the default name instead of storing an empty one.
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

        Public Property PropertyNames As ObservableCollection(Of CustomProperty)
            Get
                Return _PropertyNames
            End Get
            Set(value As ObservableCollection(Of CustomProperty))
                _PropertyNames = value
            End Set
        End Property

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
                ' Values below 1 become 1; for example, 0 or -3 store 1.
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
                ' Same clamp as FirstIndex: a digit count of 0 is stored as 1.
                If value < 1 Then
                    value = 1
                End If
                _digits = value
            End Set
        End Property

    End Class

    Public Class CustomProperty
        Public Property Name As String
    End Class
End Namespace
