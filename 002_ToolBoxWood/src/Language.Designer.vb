Namespace My.Resources

    ''' <summary>
    ''' Stark typisierte Ressourcen aus Language.resx. Beide Teile binden diese Dateien ein.
    ''' </summary>
    Friend Class Language

        Private Shared _resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _resourceMan Is Nothing Then
                    _resourceMan = New Global.System.Resources.ResourceManager("Language", GetType(Language).Assembly)
                End If
                Return _resourceMan
            End Get
        End Property

        Friend Shared Property Culture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property IconFactory_ErrorCreatingTempDirCaption As String
            Get
                Return ResourceManager.GetString("IconFactory_ErrorCreatingTempDirCaption", Culture)
            End Get
        End Property

        Friend Shared ReadOnly Property IconFactory_ErrorCreatingBitmapFromListCaption As String
            Get
                Return ResourceManager.GetString("IconFactory_ErrorCreatingBitmapFromListCaption", Culture)
            End Get
        End Property

    End Class

End Namespace
