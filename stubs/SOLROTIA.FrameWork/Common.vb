' Stand-in for the maker's framework SOLROTIA.FrameWork (Common part), which cannot be had here.
' The licence check always refuses; About and SplashScreen only write what they are given.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace SOLROTIA.FrameWork.Common

    Public Class License
        Public Sub New(product As String, computerKey As String, serial As String)
            Sn = serial
        End Sub

        ''' <summary>The serial this licence was given.</summary>
        Public Property Sn As String

        ''' <summary>No serial is accepted by this stand-in.</summary>
        Public ReadOnly Property CheckLicenseKey As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>A key of this machine: a hash of its name (and user, when asked), in hex.</summary>
        Public Shared Function GetKey1ForComputer(withUser As Boolean) As String
            Dim source = Environment.MachineName & If(withUser, "|" & Environment.UserName, String.Empty)
            Using sha = SHA256.Create()
                Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
                Return BitConverter.ToString(hash, 0, 10).Replace("-", String.Empty)
            End Using
        End Function
    End Class

    Public NotInheritable Class About
        Public Shared Sub Show(title As String, description As String, version As String, copyright As String, product As String, trademark As String, info As String, license As License, culture As Globalization.CultureInfo, owner As IntPtr)
            Console.WriteLine($"[About] {title} {version}: {description}; Seriennummer '{license?.Sn}'")
        End Sub
    End Class

    Public NotInheritable Class SplashScreen
        Public Shared Sub Show(title As String, description As String, version As String, copyright As String, culture As Globalization.CultureInfo, owner As IntPtr, licensed As Boolean)
            Console.WriteLine($"[SplashScreen] {title} {version}: {description}, lizenziert: {licensed}")
        End Sub
    End Class

    Public NotInheritable Class Settings
        Public Enum Destination
            COMMON_APPLICATION_DATA
        End Enum

        ''' <summary>
        ''' Moves "SOLROTIA Software\name" below the destination to "CaldarexPLM\name". True when it moved.
        ''' </summary>
        Public Shared Function MoveToCaldarexPlm(destination As Destination, name As String) As Boolean
            Dim root = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim oldDir = Path.Combine(root, "SOLROTIA Software", name)
            Dim newDir = Path.Combine(root, "CaldarexPLM", name)
            If Not Directory.Exists(oldDir) Then Return False
            If Not Directory.Exists(newDir) Then
                Directory.CreateDirectory(Path.GetDirectoryName(newDir))
                Directory.Move(oldDir, newDir)
                Return True
            End If
            ' The new folder exists already: files it lacks are moved into it.
            Dim moved = False
            For Each oldFile In Directory.GetFiles(oldDir)
                Dim newFile = Path.Combine(newDir, Path.GetFileName(oldFile))
                If Not File.Exists(newFile) Then
                    File.Move(oldFile, newFile)
                    moved = True
                End If
            Next
            Return moved
        End Function
    End Class

End Namespace
