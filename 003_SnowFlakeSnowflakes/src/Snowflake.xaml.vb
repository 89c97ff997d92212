' A WPF control that moves one image vertically across the primary screen once per rendered frame,
' optionally spinning it, then tears itself down. The constructor loads the image from a file
' path, sizes the control to the image's pixel size, centres it horizontally just off one screen
' edge and hooks Animate to CompositionTarget.Rendering. Each frame, Animate shifts the top by the
' fall speed. TipReached fires once when the leading edge reaches the far screen edge.
' BottomReached fires once the image has fully left the screen, after which the handler is removed
' and the source file is deleted.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO


Partial Public Class Snowflake

    Public Event ErrorEncountered(ByVal Ex As Exception)
    Public Event BottomReached(ByVal sender As Object)
    Public Event TipReached(ByVal sender As Object)

    Dim cX As Double
    Dim cY As Double
    Public _f As String
    Dim speed As Double
    Shared ranNum As New Random
    Dim cAngle As Double
    ''' <summary>
    ''' Once True, Animate skips all work, so frames that arrive after the handler is removed still
    ''' do nothing.
    ''' </summary>
    Dim Ended As Boolean = False
    Dim _FallSpeed As Integer
    Dim _AngleSpeed As Double
    Dim _StartTime As String
    Dim _StopTime As String
    Dim _ReverseFloat As Boolean

    Dim _Rotate As Boolean
    Dim _Image() As Byte

    ''' <summary>
    ''' Keeps TipReached to a single raise per instance, even though the tip condition stays true on
    ''' every later frame.
    ''' </summary>
    Dim _TipFired As Boolean = False

    Public Sub Animate(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not Ended Then
                If _ReverseFloat Then
                    ' Reverse mode moves the control up by subtracting. Normal mode adds, so the
                    ' same speed value works in both directions.
                    cY = Canvas.GetTop(Me) - _FallSpeed
                Else
                    cY = Canvas.GetTop(Me) + _FallSpeed
                End If


                Canvas.SetTop(Me, cY)
                If _ReverseFloat Then
                    ' Ends only when the bottom edge is at or above the screen top. For example,
                    ' with Height 50 this happens once the top reaches -50.
                    If cY + Me.Height <= 0 Then
                        ' Set first so that later frames do nothing.
                        Ended = True
                        Me.MyImage = Nothing
                        _StopTime = Now.ToLongTimeString
                        RaiseEvent BottomReached(Me)
                        _Image = Nothing
                        Try
                            RemoveHandler CompositionTarget.Rendering, AddressOf Animate
                            ' The bitmap was loaded with OnLoad caching, so the file is not held
                            ' open and can be deleted while the control still exists.
                            File.Delete(_f)

                            GC.Collect()
                        Catch ex As Exception
                            RaiseEvent ErrorEncountered(ex)
                        End Try

                        Exit Sub
                    End If

                    ' In reverse mode the tip is the top edge touching the top of the screen.
                    If Canvas.GetTop(Me) <= 0 And Not _TipFired Then
                     _TipFired = True
                        RaiseEvent TipReached(Me)
                    End If

                Else

                    ' Ends only when the top edge is below the screen bottom, so the image has
                    ' fully left. For example, on a 1080-high screen at speed 5, the top goes from
                    ' 1080 to 1085.
                    If cY > SystemParameters.PrimaryScreenHeight Then
                        Ended = True
                        Me.MyImage = Nothing
                        _StopTime = Now.ToLongTimeString
                        RaiseEvent BottomReached(Me)
                        _Image = Nothing
                        Try
                            RemoveHandler CompositionTarget.Rendering, AddressOf Animate
                            File.Delete(_f)

                            GC.Collect()
                        Catch ex As Exception
                            RaiseEvent ErrorEncountered(ex)
                        End Try

                        Exit Sub
                    End If

                    ' In normal mode the tip is the bottom edge reaching the screen bottom. For
                    ' example, with Height 50 on a 1080-high screen it fires at top 1030.
                    If Canvas.GetTop(Me) + Me.Height >= SystemParameters.PrimaryScreenHeight And Not _TipFired Then
                        _TipFired = True
                        RaiseEvent TipReached(Me)
                    End If

                End If


                If _Rotate Then

                    ' cAngle is set to -1 in the constructor, so the angle drops by _AngleSpeed
                    ' each frame. For example, speed 2 gives -2, -4, -6.
                    MyRotate.Angle = MyRotate.Angle + _AngleSpeed * cAngle
                End If
            End If
        Catch ex As Exception
            RaiseEvent ErrorEncountered(ex)
        End Try


    End Sub

    Sub SetupImage(ByVal f As String)

        Try
            Dim i As New BitmapImage
            i.BeginInit()
            ' OnLoad reads the whole image into memory during EndInit and releases the file.
            i.CacheOption = BitmapCacheOption.OnLoad
            i.UriSource = New Uri(f)
            i.EndInit()
            ' A failed read only raises ErrorEncountered and leaves _Image as Nothing. It does not
            ' stop setup.
            _Image = ConvertImageFiletoBytes(f)
            MyImage.Source = i
            MyImage.Width = i.PixelWidth
            MyImage.Height = i.PixelHeight

            Canvas.SetLeft(MyImage, i.PixelWidth / 2 - 25)
            MyRotate.CenterX = MyImage.Height / 2
            MyRotate.CenterY = MyImage.Width / 2
        Catch ex As Exception
            RaiseEvent ErrorEncountered(ex)
            ' The constructor calls this before any handler can be attached, so the error goes on.
            Throw
        End Try


    End Sub


    Public Sub New(ByVal f As String, ByVal FallSpeed As Integer, ByVal AngleSpeed As Double, ByVal ReverseFloat As Boolean, Optional ByVal Rotate As Boolean = True)
        Try
            InitializeComponent()
            _ReverseFloat = ReverseFloat
            _Rotate = Rotate
            _StartTime = Now.ToLongTimeString
            _FallSpeed = FallSpeed
            _AngleSpeed = AngleSpeed
            _f = f
            SetupImage(f)
            ' The control takes the image's pixel size, so the Height-based edge checks in Animate
            ' match the visible image.
            Me.Width = MyImage.Width
            Me.Height = MyImage.Height
            MyRotate.CenterY = MyImage.Height / 2
            MyRotate.CenterX = MyImage.Width / 2

            ' Centres horizontally. For example, a 1920-wide screen and a 64-wide image give left
            ' 928.
            Canvas.SetLeft(Me, SystemParameters.PrimaryScreenWidth / 2 - MyImage.Width / 2)
            If _ReverseFloat Then
                ' Reverse starts with the top at the screen bottom, so the image begins fully
                ' below the screen.
                Canvas.SetTop(Me, SystemParameters.PrimaryScreenHeight)
            Else
                ' Normal mode starts with the top at minus the height, so the image begins just
                ' above the screen.
                Canvas.SetTop(Me, MyImage.Height * -1)
            End If

            MyRotate.Angle = 0
            cAngle = -1
            If Not IsInDesignMode Then
                AddHandler CompositionTarget.Rendering, AddressOf Animate
            End If
        Catch ex As Exception
            RaiseEvent ErrorEncountered(ex)
            ' No handler can be attached yet, so the error goes to the caller of New.
            Throw
        End Try

    End Sub

    Private Function IsInDesignMode()
        ' Reads the default of the designer property, which design tools override. The function
        ' has no declared type, so it returns Object, converted by the If Not.
        Return DependencyPropertyDescriptor.FromProperty(DesignerProperties.IsInDesignModeProperty, GetType(FrameworkElement)).Metadata.DefaultValue
    End Function

    Public ReadOnly Property StartTime As String
        Get
            Return _StartTime
        End Get
    End Property

    Public ReadOnly Property StopTime As String
        Get
            Return _StopTime
        End Get
    End Property

    ''' <summary>
    ''' Nothing after BottomReached, and also Nothing if the file could not be read.
    ''' </summary>
    Public ReadOnly Property ImageData As Byte()
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property Rotate As Boolean
        Get
            Return _Rotate
        End Get
    End Property

    Private Function ConvertImageFiletoBytes(ByVal ImageFilePath As String) As Byte()
        Dim _ImageBytes As Byte() = Nothing
        ' A null or empty path gives Nothing without raising ErrorEncountered.
        If String.IsNullOrEmpty(ImageFilePath) Then Return Nothing
        Try
            Dim _FileInfo As New System.IO.FileInfo(ImageFilePath)
            Dim _NumBytes As Long = _FileInfo.Length
            Dim _FStream As New System.IO.FileStream(ImageFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim _BinaryReader As New System.IO.BinaryReader(_FStream)
            ' Reads the whole file. A length over Int32 range makes the conversion throw, which is
            ' caught and returns Nothing.
            _ImageBytes = _BinaryReader.ReadBytes(Convert.ToInt32(_NumBytes))
            _FileInfo = Nothing
            _NumBytes = Nothing
            _FStream.Close()
            _FStream.Dispose()
            _BinaryReader.Close()
            Return _ImageBytes
        Catch _Exception As Exception
            RaiseEvent ErrorEncountered(_Exception)
            Return Nothing
        End Try
    End Function
End Class
