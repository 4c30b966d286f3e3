' Stand-in for the maker's framework SOLROTIA.FrameWork (MVVM part), which cannot be had here.
' It holds only the types and members that the add-in calls.
Imports System.ComponentModel

Namespace SOLROTIA.FrameWork.MVVM.IOService

    Public Enum MessageReaction
        None = 0
        Ok = 1
        OkOnly = 1
        OnlyOK = 1
        OkCancel = 2
        YesNo = 3
        YesNoCancel = 4
    End Enum

    Public Enum MessageType
        None = 0
        Information = 1
        Success = 2
        Warning = 3
        Exclamation = 3
        [Error] = 4
        Errors = 4
        Err = 4
        CriticalError = 4
        Question = 5
    End Enum

    Public Enum MessageResult
        None = 0
        Ok = 1
        Cancel = 2
        Yes = 3
        No = 4
        Undocumented = 5
    End Enum

    Public Enum MessageOption
        None = 0
    End Enum

    Public Interface IMessageService
        Function SendMessage(message As String) As MessageResult
        Function SendMessage(message As String, title As String) As MessageResult
        Function SendMessage(message As String, title As String, possibleReactions As MessageReaction) As MessageResult
        Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType) As MessageResult
        Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType, defaultResult As MessageResult) As MessageResult
        Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType, defaultResult As MessageResult, messageOption As MessageOption) As MessageResult
    End Interface

End Namespace

Namespace SOLROTIA.FrameWork.MVVM.ViewModelBase

    ''' <summary>
    ''' Base of the settings classes: raises PropertyChanged and stays XML-serialisable.
    ''' </summary>
    <Serializable>
    Public Class ViewModel
        Implements INotifyPropertyChanged

        <NonSerialized>
        Private _propertyChanged As PropertyChangedEventHandler

        Public Custom Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            AddHandler(value As PropertyChangedEventHandler)
                _propertyChanged = DirectCast([Delegate].Combine(_propertyChanged, value), PropertyChangedEventHandler)
            End AddHandler
            RemoveHandler(value As PropertyChangedEventHandler)
                _propertyChanged = DirectCast([Delegate].Remove(_propertyChanged, value), PropertyChangedEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As PropertyChangedEventArgs)
                If _propertyChanged IsNot Nothing Then _propertyChanged.Invoke(sender, e)
            End RaiseEvent
        End Event

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
