''' <summary>
''' Implemented by each tool's settings class; IToolBoxWood.Settings and AddinItem.Settings return it.
''' </summary>
Public Interface ISettings
End Interface
