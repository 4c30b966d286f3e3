' Holds one cut-list folder feature with its bodies and target base name, and renames them in
' place. The final name is the base name followed by a zero-padded index built from Index and the
' shared settings. RenameToTmpName gives the feature and every body a unique GUID name, and Rename
' then writes the final names and the optional folder custom properties. Calling the first on all
' folders before the second frees any name a folder is about to take.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace CutListFolderRenamer
''' <summary>
''' Data Structure of the Features which must be renamed
''' </summary>
Public Class CutlistFolder
    Private _feat As Feature
    Private _oldFeatureName As String
    Private _newFeatureNameWithoutIndex As String
    Private _bodies As List(Of Body2)
    Private _settings As CutListFolderRenamerSettings
    Private _Index As Integer
    Public ReadOnly Property NewFeatureName As String
        Get
            Return _newFeatureNameWithoutIndex & FormatedIndex
        End Get
    End Property
    Public ReadOnly Property FormatedIndex As String
        Get
            Dim strDigits As String = String.Empty
            For i = 1 To _settings.Digits
                strDigits = strDigits & "0"
            Next
            ' Index is shifted by FirstIndex - 1, so Index 1 yields FirstIndex; with Digits 3,
            ' FirstIndex 10 and Index 1 the format "000" gives "010", while Digits 0 leaves an
            ' empty format that prints the plain number.
            Dim intIndex = Index + _settings.FirstIndex - 1
            Return intIndex.ToString(strDigits)
        End Get
    End Property

    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property


    Public Sub Rename()
        Dim strSeparator = "."
        ' Bodies are numbered from 1 after a dot, e.g. "Panel010.1" and "Panel010.2".
        For i = 1 To _bodies.Count
            _bodies(i - 1).Name = String.Format("{0}{1}{2}", NewFeatureName, strSeparator, i.ToString)
        Next

        _feat.Name = NewFeatureName

        Dim customPropertyManager As CustomPropertyManager = _feat.CustomPropertyManager

        ' Each custom property is written only when its name in the settings is not blank, and
        ' DeleteAndAdd replaces any value already stored under that name.
        If Not String.IsNullOrWhiteSpace(_settings.CutListFolderPropertyName) Then
            customPropertyManager.Add3(_settings.CutListFolderPropertyName, CInt(swCustomInfoType_e.swCustomInfoText), NewFeatureName, CInt(swCustomPropertyAddOption_e.swCustomPropertyDeleteAndAdd))
        End If
        If Not String.IsNullOrWhiteSpace(_settings.CutListFolderPropertyIndex) Then
            customPropertyManager.Add3(_settings.CutListFolderPropertyIndex, CInt(swCustomInfoType_e.swCustomInfoText), FormatedIndex, CInt(swCustomPropertyAddOption_e.swCustomPropertyDeleteAndAdd))
        End If
    End Sub
    Public Sub RenameToTmpName()
        _feat.Name = Guid.NewGuid.ToString
        For Each body As Body2 In _bodies
            body.Name = Guid.NewGuid.ToString
        Next
    End Sub
    Public Sub New(feature As Feature, bodies As List(Of Body2), newName As String, settings As CutListFolderRenamerSettings)
        _feat = feature
        _oldFeatureName = _feat.Name
        _bodies = bodies
        _newFeatureNameWithoutIndex = newName
        _settings = settings
    End Sub
End Class
End Namespace
