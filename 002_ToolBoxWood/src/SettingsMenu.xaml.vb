' Code-behind for a settings window that shows a general page and each add-in's settings control
' in a tree, with the selected control on the right. The constructor builds a root TvItem with an
' Umgebung group and a Funktionen group, binds it to MenuTree and shows the general page first.
' Selecting a node swaps MenuContent to that node's control. OK saves the Settings object passed
' in and closes with a true dialog result, while Cancel closes without saving.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Contexts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Friend Class SettingsMenu
    Private Property OkButton As Boolean = False
    Private Property OldJobCount As Integer = 0
    Private Property NewJobCount As Integer = 0
    Private _settings As Settings

    Public Sub New(settings As Settings, addins As List(Of AddinItem))
        MyBase.New
        
        ' Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()
        _settings = settings
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Dim generalMenu As New GeneralMenu()
        Dim tvRoot As New TvItem()
        Dim tvItemUmgebung As New TvItem() With {.Name = "Umgebung"}
        tvRoot.Items.Add(tvItemUmgebung)
        tvItemUmgebung.Items.Add(New TvItem() With {.Name = generalMenu.SettingName, .Control = generalMenu})
        
        
        Dim tvToolBox As New TvItem() With {.Name = "Funktionen"}
        tvRoot.Items.Add(tvToolBox)
        For Each addinItem As AddinItem In addins
            Dim settingsControl = addinItem.SettingsControl
            ' Add-ins without a settings control get no entry in the Funktionen group.
            If settingsControl Is Nothing = False Then
                tvToolBox.Items.Add(New TvItem() With {.Control = settingsControl, .Name = settingsControl.SettingName, .ToolTip = addinItem.ToolTip})
            End If
        Next


        
        MenuTree.DataContext = tvRoot
        MenuContent.Content = generalMenu
    End Sub
    
    Private Sub MenuTree_OnSelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If (sender.SelectedItem Is Nothing = False) AndAlso TypeOf e.NewValue Is TvItem Then
            Dim tvItem As TvItem = e.NewValue
            ' Nodes without a control, such as the two group headings, keep the current page
            ' displayed.
            If tvItem.Control Is Nothing = False Then
                MenuContent.Content = tvItem.Control
            End If

        End If
    End Sub


    Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Walks up the visual parents from source until it reaches a TreeViewItem, and returns Nothing
    ''' if it reaches the top without finding one.
    ''' </summary>
    Private Function VisualUpwardSearch(source As DependencyObject) As TreeViewItem
        Do While (source IsNot Nothing) AndAlso (TypeOf source Is TreeViewItem = False)
            source = VisualTreeHelper.GetParent(source)
        Loop

        Return TryCast(source, TreeViewItem)
    End Function

    Private Sub Settings_OnClosing(sender As Object, e As CancelEventArgs)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Save runs before the window closes; the Cancel path never calls it.
        _settings.Save()
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
