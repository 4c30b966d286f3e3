' Renders icons into PNG files under a per-product folder in the temp directory and hands out
' their paths. The constructor writes the main icon at six sizes: 20, 32, 40, 64, 96 and 128 px.
' GenerateList then writes one horizontal strip per size from a list of icons and records each
' icon id's cell position, which GetIndex returns. A path is an empty string when writing it
' failed. The list paths stay Nothing until GenerateList has run.
Imports System.Drawing
Imports System.IO
Imports System.Reflection

Namespace Icons
    Public NotInheritable Class IconFactory
        Private Const Px20Folder = "20"
        Private Const Px32Folder = "32"
        Private Const Px40Folder = "40"
        Private Const Px64Folder = "64"
        Private Const Px96Folder = "96"
        Private Const Px128Folder = "128"

        ''' <summary>
        ''' Paths of the strip images written by GenerateList, one per size; each call overwrites
        ''' the same files.
        ''' </summary>
        Private _20PxList, _32PxList, _40PxList, _64PxList, _96PxList, _128PxList As String
        ''' <summary>
        ''' Main icon paths, set once in the constructor and never refreshed.
        ''' </summary>
        Private _20PxMain, _32PxMain, _40PxMain, _64PxMain, _96PxMain, _128PxMain As String

        Private ReadOnly _messageService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService

        Private ReadOnly Property ProgramDataDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), App.CompanyName, App.ProductName, "Icons")
        ''' <summary>
        ''' Every PNG of this class is saved here, named by size, so files from an earlier run are
        ''' overwritten rather than accumulated.
        ''' </summary>
        Private ReadOnly Property TempDirectory As String = Path.Combine(Path.GetTempPath(), App.CompanyName, App.ProductName)
        Private ReadOnly Property Assembly As Assembly

        Public ReadOnly Property MainIcon20Px As String
            Get
                Return _20PxMain
            End Get
        End Property

        Public ReadOnly Property MainIcon32Px As String
            Get
                Return _32PxMain
            End Get
        End Property

        Public ReadOnly Property MainIcon40Px As String
            Get
                Return _40PxMain
            End Get
        End Property

        Public ReadOnly Property MainIcon64Px As String
            Get
                Return _64PxMain
            End Get
        End Property

        Public ReadOnly Property MainIcon96Px As String
            Get
                Return _96PxMain
            End Get
        End Property

        Public ReadOnly Property MainIcon128Px As String
            Get
                Return _128PxMain
            End Get
        End Property

        ''' <summary>
        ''' Renders one icon at the given size and saves it as PNG, returning the path. Any
        ''' exception, including a failed save, yields an empty string and shows no message. With an
        ''' empty or Nothing name the icon comes from the name-only IconSolrotia constructor instead
        ''' of the assembly resource.
        ''' </summary>
        Private Function GetMainIcon(ByVal iconName As String, ByVal resolution As Integer) As String
            Try
                ' For 20 and "SOLROTIA_ToolBox_Wood.svg" the file is "20pxSOLROTIA_ToolBox_Wood.png".
                Dim fName As String = Path.Combine(TempDirectory, $"{resolution.ToString()}px{Path.GetFileNameWithoutExtension(iconName)}.png")
                Dim icon As IconSolrotia = Nothing
                If Not String.IsNullOrEmpty(iconName) Then
                    icon = New IconSolrotia(Assembly, iconName, "MainIcon")
                Else
                    icon = New IconSolrotia("MainIcon")
                End If
                Using icon20 As Bitmap = icon.GetBitmap(resolution)
                    icon20.Save(fName, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                Return fName
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public ReadOnly Property Px20IconList As String
            Get
                Return _20PxList
            End Get
        End Property

        Public ReadOnly Property Px32IconList As String
            Get
                Return _32PxList
            End Get
        End Property

        Public ReadOnly Property Px40IconList As String
            Get
                Return _40PxList
            End Get
        End Property


        Public ReadOnly Property Px64IconList As String
            Get
                Return _64PxList
            End Get
        End Property

        Public ReadOnly Property Px96IconList As String
            Get
                Return _96PxList
            End Get
        End Property

        Public ReadOnly Property Px128IconList As String
            Get
                Return _128PxList
            End Get
        End Property

        ''' <summary>
        ''' Folder errors are reported through the parameter, because the field is assigned only
        ''' afterwards, and they do not stop construction.
        ''' </summary>
        Public Sub New(ByVal messageService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService)
            If Not File.Exists(TempDirectory) Then
                Try
                    If Not Directory.Exists(TempDirectory) Then
                        Directory.CreateDirectory(TempDirectory)
                    End If
                Catch ex As Exception
                    messageService?.SendMessage(ex.Message, My.Resources.Language.IconFactory_ErrorCreatingTempDirCaption, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.None, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
                End Try
            End If
            _messageService = messageService
            ' Must be set before the GetMainIcon calls below, which pass this assembly to
            ' IconSolrotia to load the embedded icon.
            _Assembly = Assembly.GetAssembly(GetType(IconFactory))
            _20PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 20)
            _32PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 32)
            _40PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 40)
            _64PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 64)
            _96PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 96)
            _128PxMain = GetMainIcon("SOLROTIA_ToolBox_Wood.svg", 128)
        End Sub

        ''' <summary>
        ''' Maps an icon id to its zero-based cell in the strips of the most recent GenerateList
        ''' call.
        ''' </summary>
        Private _lstIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        ''' <summary>
        ''' Clears the map first, so ids from an earlier list no longer resolve. The map is filled
        ''' during the 20 px pass; the later passes find every id already present and leave it
        ''' unchanged.
        ''' </summary>
        Public Sub GenerateList(ByVal iconList As List(Of IconSolrotia))
            _lstIndex.Clear()
            _20PxList = CreateBitmapFromList(iconList, 20)
            _32PxList = CreateBitmapFromList(iconList, 32)
            _40PxList = CreateBitmapFromList(iconList, 40)
            _64PxList = CreateBitmapFromList(iconList, 64)
            _96PxList = CreateBitmapFromList(iconList, 96)
            _128PxList = CreateBitmapFromList(iconList, 128)
        End Sub

        ''' <summary>
        ''' Returns -1 for Nothing or an unknown id, so callers can tell a missing icon from cell 0.
        ''' </summary>
        Public Function GetIndex(ByVal guid As String) As Integer
            If guid IsNot Nothing AndAlso _lstIndex.ContainsKey(guid) Then
                Return _lstIndex(guid)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Lays the icons side by side, left to right, at the given height. For example, three
        ''' icons at 32 px, each 32 wide, give a 96x32 image with cells at x = 0, 32 and 64.
        ''' </summary>
        Private Function CreateBitmapFromList(ByVal iconList As List(Of IconSolrotia), ByVal resolution As Integer) As String
            Dim fName As String = Path.Combine(TempDirectory, resolution.ToString() & "pxIcons.png")
            Dim index As Integer = 0
            Dim biMapList As List(Of Bitmap) = New List(Of Bitmap)()
            Dim biMap As Bitmap = Nothing
            Try
                Dim width As Integer = 0 'Bitmap width
                Dim height As Integer = resolution 'Bitmap height
                For Each icon As IconSolrotia In iconList
                    Dim biMapTemp As Bitmap = icon.GetBitmap(resolution)
                    width += biMapTemp.Width
                    height = resolution
                    biMapList.Add(biMapTemp)
                    ' A repeated id keeps its first position, but index still advances. So ids A,
                    ' B, A map A to 0 and B to 1, while the strip holds three cells.
                    If Not _lstIndex.ContainsKey(icon.Id) Then _lstIndex.Add(icon.Id, index)
                    index += 1
                Next

                ' An empty list leaves width 0, which the Bitmap constructor rejects with an
                ' ArgumentException; the catch then returns an empty path.
                biMap = New Bitmap(width, height)
                Using graphic As Graphics = Graphics.FromImage(biMap)
                    Dim xLoc As Integer = 0
                    For Each item As Bitmap In biMapList
                        ' Each icon is drawn at its own width. An icon narrower than the
                        ' resolution shifts every later cell left of index times resolution, and
                        ' anything taller than the resolution is cut off.
                        graphic.DrawImage(item, New Rectangle(xLoc, 0, item.Width, item.Height))
                        xLoc += item.Width
                    Next
                End Using

                biMap.Save(fName, System.Drawing.Imaging.ImageFormat.Png)
                biMap.Dispose()
            Catch ex As Exception
                ' The caller gets an empty path, and the message goes through the stored service,
                ' which may be Nothing.
                fName = ""
                _messageService?.SendMessage(ex.Message, My.Resources.Language.IconFactory_ErrorCreatingBitmapFromListCaption, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.None, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
            Finally
                biMap?.Dispose()
                ' The per-icon bitmaps are freed on both the success and the failure path, once
                ' they have been drawn into the strip.
                For Each item As Bitmap In biMapList
                    item.Dispose()
                Next
            End Try
            Return fName
        End Function
    End Class
End Namespace
