' Stand-in for the Kinect for Windows SDK 2.0 and the Kinect v2 sensor, used where the SDK is not
' installed. It plays one made-up scene at about 30 frames a second: a grey colour camera, and one
' body whose right hand goes round a circle 1.5 m in front of the sensor, closed for 3 seconds,
' then open for 3.

Public Enum JointType
    HandRight = 11
    HandTipRight = 23
End Enum

Public Enum TrackingState
    Tracked = 2
End Enum

Public Enum HandState
    Open = 2
    Closed = 3
End Enum

Public Enum TrackingConfidence
    High = 1
End Enum

Public Enum ColorImageFormat
    Bgra = 3
End Enum

Public Structure CameraSpacePoint
    Public X As Single
    Public Y As Single
    Public Z As Single
End Structure

Public Structure ColorSpacePoint
    Public X As Single
    Public Y As Single
End Structure

Public Structure DepthSpacePoint
    Public X As Single
    Public Y As Single
End Structure

Public Structure Joint
    Public JointType As JointType
    Public Position As CameraSpacePoint
    Public TrackingState As TrackingState
End Structure

Public Class FrameDescription
    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer

    Friend Sub New(width As Integer, height As Integer)
        Me.Width = width
        Me.Height = height
    End Sub
End Class

Public Class KinectSensor
    Private Shared myDefault As New KinectSensor
    Private myTimer As System.Threading.Timer
    Private myContext As System.Threading.SynchronizationContext
    Private myClock As Stopwatch
    Private myReaders As New List(Of Action(Of Double))

    Public ReadOnly Property DepthFrameSource As New DepthFrameSource
    Public ReadOnly Property BodyFrameSource As BodyFrameSource
    Public ReadOnly Property ColorFrameSource As ColorFrameSource
    Public ReadOnly Property CoordinateMapper As New CoordinateMapper

    Private Sub New()
        BodyFrameSource = New BodyFrameSource(Me)
        ColorFrameSource = New ColorFrameSource(Me)
    End Sub

    Public Shared Function GetDefault() As KinectSensor
        Return myDefault
    End Function

    Public Sub Open()
        myContext = System.Threading.SynchronizationContext.Current
        myClock = Stopwatch.StartNew()
        myTimer = New System.Threading.Timer(AddressOf Tick, Nothing, 33, 33)
    End Sub

    Public Sub Close()
        If myTimer IsNot Nothing Then
            myTimer.Dispose()
            myTimer = Nothing
        End If
    End Sub

    Friend Sub AddReader(raise As Action(Of Double))
        SyncLock myReaders
            myReaders.Add(raise)
        End SyncLock
    End Sub

    Private Sub Tick(state As Object)
        Dim mySeconds As Double = myClock.Elapsed.TotalSeconds
        If myContext Is Nothing Then
            RaiseFrames(mySeconds)
        Else
            myContext.Post(Sub(s) RaiseFrames(mySeconds), Nothing)
        End If
    End Sub

    Private Sub RaiseFrames(seconds As Double)
        Dim myRaises() As Action(Of Double)
        SyncLock myReaders
            myRaises = myReaders.ToArray()
        End SyncLock
        For Each myRaise In myRaises
            ' A frame posted before Close() is dropped.
            If myTimer Is Nothing Then Return
            myRaise(seconds)
        Next
    End Sub
End Class

Public Class DepthFrameSource
    Public ReadOnly Property FrameDescription As New FrameDescription(512, 424)
End Class

Public Class BodyFrameSource
    Private mySensor As KinectSensor

    Friend Sub New(sensor As KinectSensor)
        mySensor = sensor
    End Sub

    ''' <summary>
    ''' The SDK reports six bodies here; this stub reports one, so a list sized from BodyCount holds
    ''' a single Body.
    ''' </summary>
    Public ReadOnly Property BodyCount As Integer = 1

    Public Function OpenReader() As BodyFrameReader
        Dim myReader As New BodyFrameReader
        mySensor.AddReader(AddressOf myReader.Raise)
        Return myReader
    End Function
End Class

Public Class ColorFrameSource
    Private mySensor As KinectSensor

    Friend Sub New(sensor As KinectSensor)
        mySensor = sensor
    End Sub

    Public Function OpenReader() As ColorFrameReader
        Dim myReader As New ColorFrameReader
        mySensor.AddReader(AddressOf myReader.Raise)
        Return myReader
    End Function

    Public Function CreateFrameDescription(format As ColorImageFormat) As FrameDescription
        Return New FrameDescription(1920, 1080)
    End Function
End Class

' A pinhole camera: depth space is 512 by 424, colour space 1920 by 1080.
Public Class CoordinateMapper
    Public Function MapCameraPointToDepthSpace(p As CameraSpacePoint) As DepthSpacePoint
        Dim myPoint As New DepthSpacePoint With {.X = Single.NegativeInfinity, .Y = Single.NegativeInfinity}
        If p.Z > 0 Then
            myPoint.X = 256 + 365 * p.X / p.Z
            myPoint.Y = 212 - 365 * p.Y / p.Z
        End If
        Return myPoint
    End Function

    Public Function MapCameraPointToColorSpace(p As CameraSpacePoint) As ColorSpacePoint
        Dim myPoint As New ColorSpacePoint With {.X = Single.NegativeInfinity, .Y = Single.NegativeInfinity}
        If p.Z > 0 Then
            myPoint.X = 960 + 1060 * p.X / p.Z
            myPoint.Y = 540 - 1060 * p.Y / p.Z
        End If
        Return myPoint
    End Function
End Class

Public Class BodyFrameReader
    Implements IDisposable
    Private myDisposed As Boolean
    Public Event FrameArrived As EventHandler(Of BodyFrameArrivedEventArgs)

    Friend Sub Raise(seconds As Double)
        ' A disposed reader raises no more frames.
        If myDisposed Then Return
        RaiseEvent FrameArrived(Me, New BodyFrameArrivedEventArgs(New BodyFrameReference(seconds)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDisposed = True
    End Sub
End Class

Public Class ColorFrameReader
    Implements IDisposable
    Private myDisposed As Boolean
    Public Event FrameArrived As EventHandler(Of ColorFrameArrivedEventArgs)

    Friend Sub Raise(seconds As Double)
        ' A disposed reader raises no more frames.
        If myDisposed Then Return
        RaiseEvent FrameArrived(Me, New ColorFrameArrivedEventArgs(New ColorFrameReference))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDisposed = True
    End Sub
End Class

Public Class BodyFrameArrivedEventArgs
    Inherits EventArgs
    Public ReadOnly Property FrameReference As BodyFrameReference

    Friend Sub New(reference As BodyFrameReference)
        FrameReference = reference
    End Sub
End Class

Public Class ColorFrameArrivedEventArgs
    Inherits EventArgs
    Public ReadOnly Property FrameReference As ColorFrameReference

    Friend Sub New(reference As ColorFrameReference)
        FrameReference = reference
    End Sub
End Class

Public Class BodyFrameReference
    Private mySeconds As Double

    Friend Sub New(seconds As Double)
        mySeconds = seconds
    End Sub

    ''' <summary>
    ''' AcquireFrame here always returns a new frame, while the SDK can return Nothing when the
    ''' frame is no longer available, so callers still need that check.
    ''' </summary>
    Public Function AcquireFrame() As BodyFrame
        Return New BodyFrame(mySeconds)
    End Function
End Class

Public Class ColorFrameReference
    ''' <summary>
    ''' Never Nothing here, unlike the SDK.
    ''' </summary>
    Public Function AcquireFrame() As ColorFrame
        Return New ColorFrame
    End Function
End Class

Public Class BodyFrame
    Implements IDisposable
    Private mySeconds As Double

    Friend Sub New(seconds As Double)
        mySeconds = seconds
    End Sub

    Public Sub GetAndRefreshBodyData(bodies As IList(Of Body))
        For i = 0 To bodies.Count - 1
            If bodies(i) Is Nothing Then bodies(i) = New Body
            bodies(i).Refresh(mySeconds)
        Next
    End Sub

    ''' <summary>
    ''' Disposing releases nothing here; in the SDK a frame that is not disposed holds back later
    ''' frames.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class Body
    ''' <summary>
    ''' Only the right hand and its tip are ever stored, so looking up any other joint throws
    ''' KeyNotFoundException, whereas the SDK's Body holds all 25 joints.
    ''' </summary>
    Private myJoints As New Dictionary(Of JointType, Joint)

    Public ReadOnly Property Joints As IReadOnlyDictionary(Of JointType, Joint) = myJoints
    Public ReadOnly Property HandRightState As HandState
    Public ReadOnly Property HandRightConfidence As TrackingConfidence = TrackingConfidence.High

    Friend Sub New()
    End Sub

    ' The hand goes round once every 4 seconds; the tip is 8 cm above it.
    Friend Sub Refresh(seconds As Double)
        Dim myAngle As Double = 2 * Math.PI * seconds / 4
        Dim myHand As New CameraSpacePoint With {
            .X = CSng(0.3 * Math.Cos(myAngle)), .Y = CSng(0.2 * Math.Sin(myAngle)), .Z = 1.5F}
        Dim myTip As CameraSpacePoint = myHand
        myTip.Y += 0.08F
        myJoints(JointType.HandRight) = New Joint With {
            .JointType = JointType.HandRight, .Position = myHand, .TrackingState = TrackingState.Tracked}
        myJoints(JointType.HandTipRight) = New Joint With {
            .JointType = JointType.HandTipRight, .Position = myTip, .TrackingState = TrackingState.Tracked}
        _HandRightState = If(seconds Mod 6 < 3, HandState.Closed, HandState.Open)
    End Sub
End Class

Public Class ColorFrame
    Implements IDisposable

    Public ReadOnly Property FrameDescription As New FrameDescription(1920, 1080)
    ''' <summary>
    ''' The SDK gives Yuy2 as the Kinect v2 camera's raw format; this stub gives Bgra, so raw copies
    ''' are already BGRA.
    ''' </summary>
    Public ReadOnly Property RawColorImageFormat As ColorImageFormat = ColorImageFormat.Bgra

    Public Sub CopyRawFrameDataToArray(bytes() As Byte)
        ' Every pixel is the same opaque grey: blue, green, red, alpha.
        For i = 0 To bytes.Length - 4 Step 4
            bytes(i) = 128
            bytes(i + 1) = 128
            bytes(i + 2) = 128
            bytes(i + 3) = 255
        Next
    End Sub

    ''' <summary>
    ''' The format argument is ignored and the bytes are always BGRA grey, while the SDK converts to
    ''' the requested format.
    ''' </summary>
    Public Sub CopyConvertedFrameDataToArray(bytes() As Byte, format As ColorImageFormat)
        CopyRawFrameDataToArray(bytes)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
