' Shows the Kinect color camera feed and lets the tracked right hand pick up and carry an apple
' image. On load, the default sensor is opened with a body reader and a color reader. Each color
' frame is copied into a shared byte buffer and written to a bitmap shown in roomImage. Each body
' frame redraws the tracked joints on CanvasBody, and a confident open or closed right hand
' toggles myAppleGrabbed. The shared field point, written by DrawEllipse just before DrawHandState
' runs for the right hand, supplies the apple's position.
Imports Microsoft.Kinect
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow

    Dim myKinect As KinectSensor
    Dim myBodyFrameReader As BodyFrameReader
    Dim myBodies() As Body
    Dim myHandPositionX As Double
    Dim myHandPositionY As Double
    Dim myColorSpacePoint As ColorSpacePoint
    Dim myBytesPerPixel As Integer = 4
    Dim myColorFrameReader As ColorFrameReader = Nothing
    Dim colorBitmap As System.Windows.Media.Imaging.WriteableBitmap = Nothing
    Dim ColorImagePixelData As Byte()
    Dim BytesPerPixel As Integer = 4
    Dim commonJoint As Joint
    Dim point As DepthSpacePoint
    Dim myImage As Image

    ''' <summary>
    ''' True after a confident closed right hand and false after a confident open one; while true,
    ''' DrawEllipse moves the apple to the right hand on every body frame.
    ''' </summary>
    Dim myAppleGrabbed As Boolean = False

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        myKinect = KinectSensor.GetDefault()
        myImage = New Image
        With myImage
            .Width = 56
            .Height = 56
            .Source = New System.Windows.Media.Imaging.BitmapImage(
                New Uri("Images/apple.png", UriKind.Relative))
        End With

        If myKinect IsNot Nothing Then
            Dim depthFrameDescription As FrameDescription = myKinect.DepthFrameSource.FrameDescription
            myKinect.Open()
            myBodyFrameReader = myKinect.BodyFrameSource.OpenReader()
            AddHandler myBodyFrameReader.FrameArrived, AddressOf myBodyFrameReader_FrameArrived
            ' GetAndRefreshBodyData fills an existing array, so it must hold one slot per
            ' trackable body before any body frame arrives.
            ReDim myBodies(0 To myKinect.BodyFrameSource.BodyCount - 1)
            myColorFrameReader = myKinect.ColorFrameSource.OpenReader()
            Dim colorFrameDescription As FrameDescription =
            myKinect.ColorFrameSource.CreateFrameDescription(ColorImageFormat.Bgra)
            ' Holds four bytes per pixel, so a 1920 by 1080 frame needs 1920*1080*4 = 8,294,400
            ' bytes.
            ReDim ColorImagePixelData(0 To colorFrameDescription.Width * colorFrameDescription.Height *
                                        BytesPerPixel - 1)

            ' Bgr32 also uses four bytes per pixel, so the Bgra buffer can be written to this
            ' bitmap without reshaping.
            colorBitmap = New System.Windows.Media.Imaging.WriteableBitmap(
                                        colorFrameDescription.Width,
                                        colorFrameDescription.Height,
                                        96.0,
                                        96.0,
                                        System.Windows.Media.PixelFormats.Bgr32,
                                        Nothing)

            AddHandler myColorFrameReader.FrameArrived, AddressOf myColorFrameReader_FrameArrived

        End If
    End Sub

    Private Sub myBodyFrameReader_FrameArrived(sender As Object, e As BodyFrameArrivedEventArgs)
        Using myBodyFrame As BodyFrame = e.FrameReference.AcquireFrame()
            If myBodyFrame Is Nothing Then
                Return
            End If
            ' The body data is copied out while the frame is still open; myBodies keeps it after
            ' the Using block releases the frame.
            myBodyFrame.GetAndRefreshBodyData(myBodies)
        End Using
        ' Reached only when a frame was acquired, so the canvas shows just the current frame's
        ' joints.
        CanvasBody.Children.Clear()
        For Each myBody In myBodies
            For Each myJoint In myBody.Joints
                ' Slots for bodies that are not being tracked have no Tracked joints and draw
                ' nothing.
                If myJoint.Value.TrackingState = TrackingState.Tracked Then
                    DrawEllipse(myJoint.Value, 10, Brushes.Transparent)

                    If myJoint.Value.JointType = JointType.HandRight Then
                        Dim Hand As Joint = myBody.Joints(JointType.HandTipRight)
                        If Hand.TrackingState = TrackingState.Tracked Then
                            ' The hand tip's color-space position is used, not the HandRight joint
                            ' that triggered this branch.
                            myColorSpacePoint = myKinect.CoordinateMapper.MapCameraPointToColorSpace(myBody.Joints(JointType.HandTipRight).Position)
                            ' CInt rounds half to even, so a color X of 1001 gives 500.5 and is
                            ' stored as 500.
                            myHandPositionX = CInt(myColorSpacePoint.X * 0.5)
                            myHandPositionY = CInt(myColorSpacePoint.Y * 0.5)
                            DrawHandState(myBody.Joints(JointType.HandRight), myBody.HandRightState, myBody.HandRightConfidence)
                        End If
                    End If

                End If
            Next
        Next
    End Sub

    Private Sub myColorFrameReader_FrameArrived(sender As Object, e As ColorFrameArrivedEventArgs)
        Dim ColorFrameProcessed As Boolean = False
        Using ColorFrame As ColorFrame = e.FrameReference.AcquireFrame()
            If ColorFrame IsNot Nothing Then
                Dim ColorFrameDescription As FrameDescription = ColorFrame.FrameDescription

                ' A frame whose size differs from the bitmap is dropped, and nothing is written
                ' for it.
                If ColorFrameDescription.Width = colorBitmap.PixelWidth AndAlso
                    ColorFrameDescription.Height = colorBitmap.PixelHeight Then
                    ' Raw Bgra data is copied as is; any other format is converted to Bgra during
                    ' the copy.
                    If ColorFrame.RawColorImageFormat = ColorImageFormat.Bgra Then
                        ColorFrame.CopyRawFrameDataToArray(ColorImagePixelData)
                    Else
                        ColorFrame.CopyConvertedFrameDataToArray(ColorImagePixelData, ColorImageFormat.Bgra)
                    End If

                    ColorFrameProcessed = True
                End If

            End If
        End Using

        If ColorFrameProcessed Then
            ' Runs after the frame is released; the stride is PixelWidth*4 bytes per row.
            colorBitmap.WritePixels(New Int32Rect(0, 0, colorBitmap.PixelWidth, colorBitmap.PixelHeight),
                                    ColorImagePixelData, colorBitmap.PixelWidth * BytesPerPixel, 0)
            roomImage.Source = colorBitmap
        End If
    End Sub

    Private Sub DrawEllipse(myJoint As Joint, R As Integer, myBrush As Brush)
        Dim myEllipse As New Ellipse
        With myEllipse
            .Width = R
            .Height = R
            .Fill = myBrush
        End With

        point = myKinect.CoordinateMapper.MapCameraPointToDepthSpace(myJoint.Position)

        ' Joints that map to negative depth coordinates get no circle, and the apple is not moved
        ' for them.
        If point.X < 0 OrElse point.Y < 0 Then
            Return
        End If

        ' Offsets by half the size to centre the circle: with R = 10 and X = 200, the left edge is
        ' 195.
        Canvas.SetLeft(myEllipse, point.X - (R / 2))
        Canvas.SetTop(myEllipse, point.Y - (R / 2))

        If myJoint.JointType = JointType.HandRight Then
            commonJoint.JointType = JointType.HandRight


            If myAppleGrabbed Then
                With myImage
                    ' The apple is placed with a Margin inside appleCanvas, using the same
                    ' depth-space coordinates as the joint circles.
                    .Margin = New Thickness(point.X, point.Y, 0, 0)
                End With
            End If

        End If

        CanvasBody.Children.Add(myEllipse)
    End Sub

    Private Sub DrawHandState(joint As Microsoft.Kinect.Joint, state As Microsoft.Kinect.HandState, myTrackingConfidence As Microsoft.Kinect.TrackingConfidence)

        ' Low-confidence readings are ignored, so the grab state stays as it was.
        If myTrackingConfidence <> TrackingConfidence.High Then
            Return
        End If

        If state = HandState.Open Then
            myAppleGrabbed = False
        ElseIf state = HandState.Closed Then

            ' Repeats on every frame while the hand stays closed, re-adding the single myImage at
            ' the hand's latest depth position. Other hand states leave the grab state unchanged.
            appleCanvas.Children.Clear()
            Image1.Source = Nothing
            myImage.Margin = New Thickness(point.X, point.Y, 0, 0)
            appleCanvas.Children.Add(myImage)
            myAppleGrabbed = True

        End If


    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If myKinect IsNot Nothing Then
            ' The readers are released before the sensor is closed.
            If myBodyFrameReader IsNot Nothing Then
                myBodyFrameReader.Dispose()
                myBodyFrameReader = Nothing
            End If
            If myColorFrameReader IsNot Nothing Then
                myColorFrameReader.Dispose()
                myColorFrameReader = Nothing
            End If
            myKinect.Close()
            myKinect = Nothing
        End If
    End Sub
End Class
