' Holds the two options of the CreatePlates tool, which are read by Process and saved by
' XmlSerializer through the public properties and the parameterless constructor. The setters raise
' PropertyChanged only when the value actually changes.
Imports SOLROTIA.FrameWork.MVVM
Imports System.Runtime.InteropServices

Namespace CreatePlates
    ''' <summary>
    ''' Settnigs Klasse des CreatePlates Add-In.
    ''' Diese Klasse implementiert das <see cref="ISettings">ISettings</see> Interface.
    ''' </summary>
    ''' <remarks>Implementiert das <see cref="ISettings">ISettings</see> Interface</remarks>

    <Serializable>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class CreatePlatesSettings
        Inherits ViewModelBase.ViewModel
        Implements ISettings

#Region "Constructors"

        Public Sub New()

            ' Lengths are in metres, as the SOLIDWORKS API expects; 30 / 1000 gives an offset of
            ' 0.03, which is 30 mm.
            _offset = 30 / 1000
            _flipDirectionOfDischarge = True
        End Sub

#End Region

#Region "Properties"
        Private _offset As Double

        Property Offset As Double
            Get
                Return _offset
            End Get
            Set(value As Double)
                ' Setting the same value again, for example 0.03 twice, raises no notification.
                If Not value.Equals(_offset) Then
                    _offset = value
                    MyBase.OnPropertyChanged("Offset")
                End If
            End Set
        End Property

        Private _flipDirectionOfDischarge As Boolean
        Property FlipDirectionOfDischarge As Boolean
            Get
                Return _flipDirectionOfDischarge
            End Get
            Set(value As Boolean)
                ' Passed as the direction argument of the extrusion in Process.
                If Not value.Equals(_flipDirectionOfDischarge) Then
                    _flipDirectionOfDischarge = value
                    MyBase.OnPropertyChanged("FlipDirectionOfDischarge")
                End If
            End Set
        End Property
#End Region


    End Class

End Namespace
