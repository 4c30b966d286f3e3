Imports System.IO
Imports Svg
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Resources

Namespace Icons
''' <summary>
''' Holds one image source, an SVG document or a bitmap, plus an Id. GetBitmap renders whichever is
''' set as a square bitmap with a transparent background.
''' </summary>
Public Class IconSolrotia

    Public ReadOnly Bmp As Bitmap = Nothing
    Public ReadOnly SvgDoc As SvgDocument = Nothing
    Public ReadOnly Id As String = String.Empty

    Public Sub New(ByVal id As String)
        Me.Id = id
    End Sub

    Public Sub New(bmp As Bitmap, ByVal id As String)
        Me.Bmp = bmp
        Me.Id = id
    End Sub

    Public Sub New(svgDoc As SvgDocument, ByVal id As String)
        Me.SvgDoc = svgDoc
        Me.Id = id
    End Sub

    ''' <summary>
    ''' Files ending in ".svg" are parsed as SVG and anything else as a bitmap. The manifest name is
    ''' the assembly's simple name, a dot, then resourceName. Load errors are swallowed, so both
    ''' fields can stay Nothing.
    ''' </summary>
    Public Sub New(assy As Assembly, ByVal resourceName As String, ByVal id As String)

        If resourceName.EndsWith(".svg", StringComparison.OrdinalIgnoreCase) Then
            Try
                Using stream As Stream = assy.GetManifestResourceStream($"{assy.GetName.Name}.{resourceName}")
                    SvgDoc = SvgDocument.Open(Of SvgDocument)(stream)
                End Using
            Catch ex As Exception
            End Try

        Else
            Try
                Using stream As Stream = assy.GetManifestResourceStream($"{assy.GetName.Name}.{resourceName}")
                    Bmp = New Bitmap(stream)
                End Using

            Catch ex As Exception
            End Try
        End If

        Me.Id = id
    End Sub

    'https://github.com/vvvv/SVG
    Public Function GetBitmap(resolution As Integer) As Bitmap
        ' When neither source loaded, this empty bitmap of the requested size is returned as it
        ' is.
        Dim bmpResult As Bitmap = New Bitmap(resolution, resolution)

        ' An SVG takes precedence over a bitmap when both are set.
        If Not SvgDoc Is Nothing Then
            bmpResult.Dispose()
            bmpResult = CreateBitmapInResolution(SvgDoc, resolution)
        ElseIf Not Me.Bmp Is Nothing Then
            bmpResult.Dispose()
            bmpResult = CreateBitmapInResolution(Me.Bmp, resolution)
        End If

        Return bmpResult
    End Function

    Private Function CreateBitmapInResolution(bmp As Bitmap, resolution As Integer) As Bitmap

        Dim sideMax As Integer
        If bmp.Width >= bmp.Height Then
            sideMax = bmp.Width
        Else
            sideMax = bmp.Height
        End If

        'Quadratisches Bitmap mit SideMax*SideMax erstellen
        'Transparente Initialisierung die nicht quadratischen Bilder quadratisch machen
        Dim bmpReturn As Bitmap

        ' The longer side sets the square, so the image is letterboxed, not stretched. For
        ' example, 32x48 becomes a 48x48 square with 8 pixels of padding on the left and right.
        Using bmpSquare As New Bitmap(sideMax, sideMax)
            bmpSquare.MakeTransparent()
            Using gSquare As Graphics = Graphics.FromImage(bmpSquare)
                ' Converting "/" to Integer rounds half to even, so an odd gap of 5 gives posX 2.
                Dim posX As Integer = (sideMax - bmp.Width) / 2
                Dim posY As Integer = (sideMax - bmp.Height) / 2
                gSquare.DrawImage(bmp, New Rectangle(posX, posY, bmp.Width, bmp.Height))
            End Using

            'Resizing
            If bmpSquare.Width <> resolution Or bmpSquare.Height <> resolution Then
                ' Reached only when the square's side differs from resolution. The square is then
                ' scaled to fill resolution x resolution.
                bmpReturn = New Bitmap(resolution, resolution)
                bmpReturn.MakeTransparent()
                Using gResize As Graphics = Graphics.FromImage(bmpReturn)
                    gResize.DrawImage(bmpSquare, New Rectangle(0, 0, bmpReturn.Width, bmpReturn.Height))
                End Using
            Else
                ' The copy keeps the result alive after bmpSquare is disposed at End Using.
                bmpReturn = New Bitmap(bmpSquare)
            End If
        End Using

        Return bmpReturn
    End Function

    Private Function CreateBitmapInResolution(svgDoc As SvgDocument, resolution As Integer) As Bitmap

        'Kompletter Transparenter Hintergrund
        'Nur wenn eine Höhe und Breite angegeben wurde und nicht 0 ist, wird ein Bitmap erstellt
        Dim bmpInit As Bitmap = New Bitmap(resolution, resolution)
        bmpInit.MakeTransparent()
        ' Missing or zero Width or Height skips drawing, and the transparent blank is returned.
        If svgDoc.Height.IsEmpty = False AndAlso svgDoc.Height.Value.Equals(0) = False _
                AndAlso svgDoc.Width.IsEmpty = False AndAlso svgDoc.Width.Value.Equals(0) = False Then

            'Innerhalb des ViewBox ist der Inhalt der svg-Datei dargestellt. Über den ScaleFaktor wird den ViewBox auf die Resolution
            'vergrößert oder verkleinert(erstmal nur vergrößert) Die Folge ist, ggf. eine Verzerrung des Bildes
            Dim _svgDocHeight, _svgDocWidth As Integer
            Dim _scaleFactor As Double
            ' The larger side is scaled to resolution. For example, a 24x16 viewBox at resolution
            ' 32 gives a factor of 1.333, so width 32 and height 21.33 stored as 21.
            If (svgDoc.ViewBox.Width <= 0) Or (svgDoc.ViewBox.Height <= 0) Then
                _scaleFactor = If(svgDoc.Height.Value >= svgDoc.Width.Value, (resolution / svgDoc.Height.Value), resolution / svgDoc.Width.Value)
                _svgDocHeight = svgDoc.Height.Value * _scaleFactor
                _svgDocWidth = svgDoc.Width.Value * _scaleFactor
            Else
                _scaleFactor = If(svgDoc.ViewBox.Height >= svgDoc.ViewBox.Width, (resolution / svgDoc.ViewBox.Height), resolution / svgDoc.ViewBox.Width)
                _svgDocHeight = svgDoc.ViewBox.Height * _scaleFactor
                _svgDocWidth = svgDoc.ViewBox.Width * _scaleFactor
            End If

            'Beim Erzeugen des Bitmaps aus dem SvgDocument tritt manchmal der Fehler auf, dass das Bitmap nicht erzeugt werden konnte. 
            'Als Grund wurde die ?fehlerhafte? Initialisierung in der svg-Datei vermutet. Eine Abhilfe könnte die Breite und Höhe des
            'Strings etwas anders zu setzen (+/-0,1 ?). Scheint zu funktionieren, da der Fehler dann nicht reproduziert werden konnte.
            Dim bmpDrawn As Bitmap = Nothing
            Dim error_occurred As Boolean = False
            Try
                ' Some documents throw ArgumentException when drawn at an explicit size.
                bmpDrawn = svgDoc.Draw(_svgDocWidth, _svgDocHeight)
            Catch ex As ArgumentException
                error_occurred = True
            End Try

            'Falls das Bitmap aus irgendeinem Grund nicht erzeugt werden konnte, dann wird es über die Generation der Svg-Datei versucht und über das spätere
            'Resizing/Vergrößern bekommt man dann die gewünschte Zielaufösung
            If error_occurred Then
                Try
                    ' The fallback draws at the document's own size, then resizes to the computed
                    ' dimensions.
                    Using bmpSvg As Bitmap = svgDoc.Draw()
                        bmpDrawn = New Bitmap(bmpSvg, _svgDocWidth, _svgDocHeight)
                    End Using

                    ' Cleared only when the fallback succeeds. If it throws, the flag stays True.
                    error_occurred = False
                Catch ex As ArgumentException
                End Try
            End If

            ' The drawn image's larger side was scaled to resolution, so centering it in sideMax
            ' centers it in bmpInit.
            If error_occurred = False AndAlso bmpDrawn IsNot Nothing Then
                Dim sideMax As Integer
                If bmpDrawn.Height >= bmpDrawn.Width Then
                    sideMax = bmpDrawn.Height
                Else
                    sideMax = bmpDrawn.Width
                End If
                'bmpReturn muss mit einem transparenten Bitmap initialisiert
                Using gSquare As Graphics = Graphics.FromImage(bmpInit)
                    Dim posX As Integer = (sideMax - bmpDrawn.Width) / 2
                    Dim posY As Integer = (sideMax - bmpDrawn.Height) / 2
                    gSquare.DrawImage(bmpDrawn, New Rectangle(posX, posY, bmpDrawn.Width, bmpDrawn.Height))
                End Using
                bmpDrawn.Dispose()
            Else
                If bmpDrawn IsNot Nothing Then
                    bmpInit = New Bitmap(bmpDrawn)
                    bmpDrawn.Dispose()
                End If
            End If
        End If

        Return bmpInit
    End Function


End Class
End Namespace
