Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' DrateVo on a host form with the stand-in camera, started and shut down as the example host does.
''' The camera and the photo path are shared by all instances, so these tests run one at a time.
''' </summary>
Public Class CameraTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random temp folder, which Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly photo As String = Path.Combine(folder, "photo.bmp")
    Private ReadOnly control As New DrateVo()
    ''' <summary>
    ''' Field initializers run per test, so each test starts with a fresh DrateVo already shown on a
    ''' form.
    ''' </summary>
    Private ReadOnly form As Form = ShowOnForm(control)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Running terminateControl through CloseMessageBoxes closes any message box it shows, so
        ' Dispose cannot block on one.
        CloseMessageBoxes(AddressOf control.terminateControl)
        form.Dispose()
        ' Clears the camera count that the no-camera test sets, so it does not carry into later
        ' tests.
        Environment.SetEnvironmentVariable("EDSDK_CAMERAS", Nothing)
        Directory.Delete(folder, True)
    End Sub

    Private Function Start(ByVal path As String) As List(Of String)
        ' The returned texts are the message boxes shown during startup; an empty list means
        ' startup reported nothing.
        Return CloseMessageBoxes(Sub() control.initializeControl(path))
    End Function

    Private Shared Function Bytes(ByVal image As Image) As Byte()
        Using stream As New MemoryStream()
            image.Save(stream, ImageFormat.Bmp)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Waits for the live view to show a frame unlike the one it shows now.</summary>
    Private Sub WaitForNewFrame()
        Dim shown As Image = control.picLiveView.Image
        ' With no frame shown yet, before stays Nothing and any first frame counts as new.
        Dim before As Byte() = If(shown Is Nothing, Nothing, Bytes(shown))
        ' A different Image object is required first, then different pixels, so reassigning the
        ' same picture does not count.
        PumpUntil(Function() control.picLiveView.Image IsNot Nothing AndAlso control.picLiveView.Image IsNot shown)
        Assert.NotEqual(before, Bytes(control.picLiveView.Image))
    End Sub

    <Fact>
    Sub ConnectsAndStartsLiveView()
        Assert.Empty(Start(photo))
        Assert.True(control.cmdTakePicture.Enabled)
        WaitForNewFrame()
    End Sub

    <Fact>
    Sub WithNoCameraSaysSoAndDisablesTakePicture()
        ' With the camera count set to "0", startup must show exactly this one message and leave
        ' the button disabled.
        Environment.SetEnvironmentVariable("EDSDK_CAMERAS", "0")
        Assert.Equal({"No Camera Detected"}, Start(photo))
        Assert.False(control.cmdTakePicture.Enabled)
        ' Half a second of pumping gives the live view time to run; the box must still be empty.
        Pump(500)
        Assert.Null(control.picLiveView.Image)
    End Sub

    <Fact>
    Sub LiveViewShowsANewFrameEachTick()
        Start(photo)
        WaitForNewFrame()
        For frame As Integer = 1 To 3
            Dim shown As Image = control.picLiveView.Image
            ' Each wait must produce a fresh frame, and the replaced Image must be disposed, which
            ' makes reading its Width throw.
            WaitForNewFrame()
            ' The frame that was replaced has been disposed.
            Assert.Throws(Of ArgumentException)(Function() shown.Width)
        Next
    End Sub

    <Fact>
    Sub NoFrameWhileTheOutputDeviceIsNotThePC()
        Start(photo)
        WaitForNewFrame()
        Dim list, camera As IntPtr
        EdsGetCameraList(list)
        EdsGetChildAtIndex(list, 0, camera)
        ' The output device is switched to the camera's own screen through the SDK directly,
        ' passing a 4-byte Integer; the call must return 0.
        Assert.Equal(0, EdsSetPropertyData(camera, EDS_PROPERTY_ID_EVF_OUTPUT_DEVICE, 0, 4, CInt(EdsEVFOutputDevice.EDS_EVFOD_TFT)))
        EdsRelease(camera)
        EdsRelease(list)
        ' The first pump lets a frame already under way arrive; after that the same Image must
        ' stay for 600 ms.
        Pump(250)
        Dim shown As Image = control.picLiveView.Image
        Pump(600)
        Assert.Same(shown, control.picLiveView.Image)
    End Sub

    <Fact>
    Sub TakePictureSavesAndShowsThePhotoThenRestartsLiveView()
        Start(photo)
        Assert.Empty(CloseMessageBoxes(AddressOf control.cmdTakePicture.PerformClick))
        Dim first As Byte() = File.ReadAllBytes(photo)
        ' The shown photo is 320 by 240 and matches, pixel for pixel, the file just saved.
        Assert.Equal(New Size(320, 240), control.picPhoto.Image.Size)
        Assert.Equal(Bytes(Image.FromStream(New MemoryStream(first))), Bytes(control.picPhoto.Image))
        WaitForNewFrame()

        ' A second click overwrites the same path, and the file's bytes must differ from the first
        ' photo.
        Assert.Empty(CloseMessageBoxes(AddressOf control.cmdTakePicture.PerformClick))
        Dim second As Byte() = File.ReadAllBytes(photo)
        Assert.NotEqual(first, second)
        Assert.Equal(Bytes(Image.FromStream(New MemoryStream(second))), Bytes(control.picPhoto.Image))
        WaitForNewFrame()
    End Sub

    <Fact>
    Sub APathInAMissingFolderSavesNothingAndLiveViewRestarts()
        ' The folder exists at first, so the first photo is saved there.
        Dim missing As String = Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "missing")).FullName, "photo.bmp")
        Start(missing)
        Assert.Empty(CloseMessageBoxes(AddressOf control.cmdTakePicture.PerformClick))
        ' The folder goes missing after a first photo, which the Photo box then no longer shows.
        Directory.Delete(Path.GetDirectoryName(missing), True)
        Assert.Empty(CloseMessageBoxes(AddressOf control.cmdTakePicture.PerformClick))
        ' Saving into the deleted folder shows no message box, writes no file and clears the Photo
        ' box, and the live view still restarts.
        Assert.False(File.Exists(missing))
        Assert.Null(control.picPhoto.Image)
        WaitForNewFrame()
    End Sub

    <Fact>
    Sub TerminateStopsLiveViewClosesTheSessionAndTerminatesTheSdk()
        Start(photo)
        WaitForNewFrame()
        control.terminateControl()
        ' camera_handle is a shared private field; a nonzero result from EdsRelease shows
        ' terminateControl already released the handle.
        Dim cameraHandle As IntPtr = GetType(DrateVo).GetField("camera_handle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Assert.NotEqual(0, EdsRelease(cameraHandle))
        Dim shown As Image = control.picLiveView.Image
        Pump(600)
        Assert.Same(shown, control.picLiveView.Image)

        Dim list, camera As IntPtr
        ' Listing cameras fails once the SDK is terminated; after reinitializing, opening a
        ' session returns 0, showing the earlier session was closed.
        Assert.NotEqual(0, EdsGetCameraList(list))
        EdsInitializeSDK()
        EdsGetCameraList(list)
        EdsGetChildAtIndex(list, 0, camera)
        Assert.Equal(0, EdsOpenSession(camera))
        EdsCloseSession(camera)
        EdsRelease(camera)
        EdsRelease(list)
        EdsTerminateSDK()
    End Sub
End Class
