' Persists per-add-in settings as one XML file under the common application data folder and hands
' them back to the add-ins. LoadSettings deserializes the file, keeps the passed add-in list in a
' private field and feeds each stored XML block to the add-in with the same Guid. Save reverses
' this by collecting each add-in's current XML and user id into SettingsAddins and serializing the
' whole object. XmlSerializer writes only public members, so the private add-in list is never
' stored and must be supplied again at every load.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Serializable, ClassInterface(ClassInterfaceType.None)> Public Class Settings
    Private _listAddins As New List(Of AddinItem)
    Public Property SettingsAddins As New List(Of SettingsAddin)
    Public Property License As String = String.Empty
    <Serializable, ClassInterface(ClassInterfaceType.None)> Public Class SettingsAddin
        Public Property Guid As String
        Public Property Xml As String
        Public Property UserId As Integer = 0
    End Class

    Public Shared ReadOnly Property File As String
        Get
            Dim TargetDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CaldarexPLM", "ToolBox Wood")
            Dim TargetFile As String = Path.Combine(TargetDir, "Settings.xml")
            ' When the folder or file is missing, an existing older folder is moved first; an
            ' empty folder is created only if no move happens, so the returned file may still not
            ' exist.
            If Not Directory.Exists(TargetDir) OrElse Not System.IO.File.Exists(TargetFile) Then
                Dim oldDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SOLROTIA Software", "ToolBox Wood")
                If Directory.Exists(oldDir) AndAlso SOLROTIA.FrameWork.Common.Settings.MoveToCaldarexPlm(SOLROTIA.FrameWork.Common.Settings.Destination.COMMON_APPLICATION_DATA, "ToolBox Wood") Then
                    Return TargetFile
                End If
                System.IO.Directory.CreateDirectory(TargetDir)
            End If
            Return TargetFile
        End Get
    End Property

    Public Sub Save()
        Try
            For Each addin In _listAddins
                ' Entries are matched by Guid: an existing entry is overwritten, otherwise a new
                ' one is appended, so repeated saves do not add a second entry for the same
                ' add-in.
                Dim tmpAddin = SettingsAddins.FirstOrDefault(Function(item As SettingsAddin) item.Guid.Equals(addin.Guid))
                If tmpAddin IsNot Nothing Then
                    tmpAddin.Xml = addin.SaveXmlSettings
                    tmpAddin.UserId = addin.UserId
                Else
                    SettingsAddins.Add(New SettingsAddin With {.Guid = addin.Guid, .Xml = addin.SaveXmlSettings, .UserId = addin.UserId})
                End If
            Next
            Dim fs As New StreamWriter(File)
            Dim x As New XmlSerializer(Me.GetType)
            x.Serialize(fs, Me)
            fs.Close()
            LogHelper.Log(LogHelper.LogLevel.Debug, String.Format("Settings saved to {0}", File))
        Catch ex As Exception
            LogHelper.Log(LogHelper.LogLevel.Error, ex.Message, ex)
            MsgBox(ex.Message, vbCritical, App.ProductName)
        End Try
    End Sub
    Public Shared Function LoadSettings(addins As List(Of AddinItem)) As Settings
        Dim tmpSettings As New Settings
        If Not System.IO.File.Exists(File) Then
            tmpSettings._listAddins = addins
        Else
            Using fs As New StreamReader(File)
                Dim x As New XmlSerializer(tmpSettings.GetType)
                tmpSettings = CType(x.Deserialize(fs), Settings)
            End Using
            tmpSettings._listAddins = addins
            ' An empty entry list is read as a file holding only one add-in's settings at its
            ' root; the root tag is renamed so that add-in can parse the text as its own settings
            ' type.
            If tmpSettings.SettingsAddins.Count = 0 Then
                Dim tmpAddin = addins.FirstOrDefault(Function(a As AddinItem) a.Guid = "{3309C8EF-E16D-45DF-8E26-C81E8D7A29B0}")
                If tmpAddin IsNot Nothing Then
                    Dim tmpXML = System.IO.File.ReadAllText(File)
                    tmpXML = Replace(tmpXML, "<Settings ", "<CutListFolderRenamerSettings ")
                    tmpXML = Replace(tmpXML, "</Settings>", "</CutListFolderRenamerSettings>")
                    tmpAddin.LoadXmlSettings(tmpXML)
                End If
            Else
                For Each setting In tmpSettings.SettingsAddins
                    ' Stored entries with no loaded add-in of that Guid are skipped here but stay
                    ' in SettingsAddins, so the next Save writes them back unchanged.
                    Dim addin = addins.FirstOrDefault(Function(item As AddinItem) item.Guid.Equals(setting.Guid))
                    If addin IsNot Nothing Then
                        addin.LoadXmlSettings(setting.Xml)
                    End If
                Next
            End If
        End If
        ' Every add-in gets the settings, also without a stored entry (no file yet, or the
        ' single-add-in layout), so that a setting changed during its run can be saved.
        For Each addin In addins
            addin.SetSettings(tmpSettings)
        Next
        Return tmpSettings
    End Function
End Class
