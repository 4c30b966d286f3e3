' Renders SVG icons to PNG files in a company and product folder under the temp path and hands
' back their paths. The constructor creates that folder and writes the main icon at six sizes.
' GenerateList later joins a list of icons into one horizontal strip per size and records each
' icon Id's position in the strip, which GetIndex returns. Failures yield an empty path instead of
' an exception.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports SOLROTIA.FrameWork.MVVM.IOService

Namespace Icons
Public NotInheritable Class IconFactory

#Region "Constant"

Private Const Px20Folder As String = "20"
Private Const Px32Folder As String = "32"
Private Const Px40Folder As String = "40"
Private Const Px64Folder As String = "64"
Private Const Px96Folder As String = "96"
Private Const Px128Folder As String = "128"

#End Region 'Constant

#Region "Field"

Private _20PxList As String
Private _32PxList As String
Private _40PxList As String
Private _64PxList As String
Private _96PxList As String
Private _128PxList As String

Private _20PxMain As String
Private _32PxMain As String
Private _40PxMain As String
Private _64PxMain As String
Private _96PxMain As String
Private _128PxMain As String

Private ReadOnly _messageService As IMessageService
Private _ProgramDataDirectory As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), App.CompanyName, App.ProductName, "Icons")
''' <summary>
''' Every PNG is written here under a fixed name, so each new run overwrites the files of the
''' previous one.
''' </summary>
Private _TempDirectory As String = IO.Path.Combine(IO.Path.GetTempPath, App.CompanyName, App.ProductName)
Private _Assembly As Assembly
''' <summary>
''' Icon Id to zero-based position in the strips; cleared and refilled by GenerateList.
''' </summary>
Private _lstIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

#End Region 'Field

#Region "Properties"

Private ReadOnly Property ProgramDataDirectory As String
    Get
        Return _ProgramDataDirectory
    End Get
End Property

Private ReadOnly Property TempDirectory As String
    Get
        Return _TempDirectory
    End Get
End Property

Private ReadOnly Property Assembly As Assembly
    Get
        Return _Assembly
    End Get
End Property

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
''' Renders one SVG at the given size and saves it in TempDirectory under a name like
''' 20pxToolBox_Wood.png for size 20 and "ToolBox_Wood.svg". Any exception, including a failed save,
''' returns an empty string without a message.
''' </summary>
Private Function GetMainIcon(iconName As String, resolution As Integer) As String
    Try
        Dim icoPath As String = IO.Path.Combine(TempDirectory, $"{resolution.ToString}px{System.IO.Path.GetFileNameWithoutExtension(iconName)}.png")
        Dim icoSvg As IconSolrotia = Nothing

        ' A named icon is read from _Assembly, so _Assembly must be set before this runs; an empty
        ' or null name uses the constructor that takes only the tag.
        If Not String.IsNullOrEmpty(iconName) Then
            icoSvg = New IconSolrotia(_Assembly, iconName, "MainIcon")
        Else
            icoSvg = New IconSolrotia("MainIcon")
        End If

        Using bmp As Bitmap = icoSvg.GetBitmap(resolution)
            bmp.Save(icoPath, Imaging.ImageFormat.Png)
        End Using

        Return icoPath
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

#End Region 'Properties

#Region "Constructor"

Public Sub New(messageService As IMessageService)
    ' The folder is created only when no file sits at that path; a failure is reported through the
    ' parameter, since _messageService is not yet assigned.
    If Not File.Exists(TempDirectory) Then
        Try
            If Not Directory.Exists(TempDirectory) Then
                Directory.CreateDirectory(TempDirectory)
            End If
        Catch ex As Exception
            Call messageService?.SendMessage(ex.Message, My.Resources.Language.IconFactory_ErrorCreatingTempDirCaption, MessageReaction.Ok, MessageType.Errors)
        End Try
    End If
    _messageService = messageService
    ' Must come before the GetMainIcon calls, which pass this assembly to IconSolrotia.
    Me._Assembly = System.Reflection.Assembly.GetAssembly(GetType(IconFactory))
    _20PxMain = GetMainIcon("ToolBox_Wood.svg", 20)
    _32PxMain = GetMainIcon("ToolBox_Wood.svg", 32)
    _40PxMain = GetMainIcon("ToolBox_Wood.svg", 40)
    _64PxMain = GetMainIcon("ToolBox_Wood.svg", 64)
    _96PxMain = GetMainIcon("ToolBox_Wood.svg", 96)
    _128PxMain = GetMainIcon("ToolBox_Wood.svg", 128)
End Sub

#End Region 'Constructor

#Region "Construction Functions"

''' <summary>
''' Builds all six strips from the same list. The map is cleared first so Ids from an earlier list
''' do not linger; the 20 px pass fills it, and later passes find every Id already present.
''' </summary>
Public Sub GenerateList(iconList As List(Of IconSolrotia))
    Call _lstIndex.Clear()
    _20PxList = CreateBitmapFromList(iconList, 20)
    _32PxList = CreateBitmapFromList(iconList, 32)
    _40PxList = CreateBitmapFromList(iconList, 40)
    _64PxList = CreateBitmapFromList(iconList, 64)
    _96PxList = CreateBitmapFromList(iconList, 96)
    _128PxList = CreateBitmapFromList(iconList, 128)
End Sub

''' <summary>
''' Returns the Id's position in the strips, or -1 for a null or unknown Id or before GenerateList
''' has run.
''' </summary>
Public Function GetIndex(guid As String) As Integer
    If guid IsNot Nothing AndAlso _lstIndex.ContainsKey(guid) Then
        Return _lstIndex(guid)
    End If
    Return -1
End Function

''' <summary>
''' Saves the strip in TempDirectory as &lt;size&gt;pxIcons.png and returns that path, or an empty
''' string after reporting the exception.
''' </summary>
Private Function CreateBitmapFromList(iconList As List(Of IconSolrotia), resolution As Integer) As String
    Dim iconPath As String = IO.Path.Combine(TempDirectory, resolution.ToString & "pxIcons.png")
    Dim i As Integer = 0
    Dim lstBmp As List(Of Bitmap) = New List(Of Bitmap)
    Dim bmpRet As Bitmap = Nothing
    Try
        Dim width As Integer = 0
        Dim height As Integer = resolution
        ' Width sums the rendered widths and height stays at resolution: three icons each 32 px
        ' wide at size 32 give a 96 by 32 strip. An empty list leaves width 0, which the Bitmap
        ' constructor rejects, so the catch path runs.
        For Each icon As IconSolrotia In iconList
            Dim bmp As Bitmap = icon.GetBitmap(resolution)
            width += bmp.Width
            height = resolution
            lstBmp.Add(bmp)
            ' A repeated Id keeps its first position while i still advances, so positions stay
            ' aligned with tiles: Ids A, B, A give A=0 and B=1, and tile 2 shows A again.
            If Not _lstIndex.ContainsKey(icon.Id) Then
                Call _lstIndex.Add(icon.Id, i)
            End If
            i += 1
        Next

        bmpRet = New Bitmap(width, height)
        Using [g] = Graphics.FromImage(bmpRet)
            Dim x As Integer = 0
            For Each bmp In lstBmp
                [g].DrawImage(bmp, New Rectangle(x, 0, bmp.Width, bmp.Height))
                x += bmp.Width
            Next
        End Using

        bmpRet.Save(iconPath, Imaging.ImageFormat.Png)
        bmpRet.Dispose()

    Catch ex As Exception
        iconPath = ""
        Call _messageService?.SendMessage(ex.Message, My.Resources.Language.IconFactory_ErrorCreatingBitmapFromListCaption, MessageReaction.Ok, MessageType.Errors)
    Finally
        ' Runs on success and failure alike, releasing the strip and every rendered tile.
        If bmpRet IsNot Nothing Then Call bmpRet.Dispose()
        For Each bmp In lstBmp
            Call bmp.Dispose()
        Next
    End Try
    Return iconPath
End Function

#End Region 'Construction Functions

End Class
End Namespace
