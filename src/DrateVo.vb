Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.InteropFormTools
Imports System.IO

''' <summary>
''' Hosts bind to these three GUIDs through the COM registration, so changing any of them breaks
''' hosts that already registered the control.
''' </summary>
<ComClass(DrateVo.ClassId, DrateVo.InterfaceId, DrateVo.EventsId)> _
Public Class DrateVo

    Public Const ClassId As String = "03ea93fd-be0e-436f-8943-2c99e456458f"
    Public Const InterfaceId As String = "b9d4ea46-487d-49aa-90ea-c9e169f59fd8"
    Public Const EventsId As String = "56581571-631c-4296-9d78-f4f3b0e9bbb9"

    'These routines perform the additional COM registration needed by ActiveX controls
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ' Adds the extra registry entries an ActiveX control needs beyond the plain COM
        ' registration.
        ComRegistration.RegisterControl(t)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    Public Event Click()

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Public Event DblClick()

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#Region "Interop UserControl members"


#Region "Visible Property"

    ''' <summary>
    ''' The visible property needs to be explictly implemented as it is hidden
    ''' in the VB.NET UserControl
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

#End Region

#Region "Enabled Property"

    ''' <summary>
    ''' The Enabled property needs to be explictly implemented as it is hidden
    ''' in the VB.NET UserControl
    ''' </summary>
    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

#End Region

#Region "Colors"

    ''' <summary>
    ''' Gets and sets the foreground Color using OLE_COLOR types
    ''' </summary>
    Public Shadows Property ForegroundColor() As Integer
        Get
            ' Hosts pass colors as OLE_COLOR integers, so they are converted on each get and set.
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the background Color using OLE_COLOR types.
    ''' </summary>
    Public Shadows Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

#End Region

#Region "BackgroundImage"

    ''' <summary>
    ''' BackgroundImage is not supported on ActiveX controls. Use a child PictureBox.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            ' Always Nothing; setting a value shows a message and clears it.
            Return Nothing
        End Get
        ' Require applications to use a hosted control to set the background image.
        Set(ByVal value As System.Drawing.Image)
            If Not value Is Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

#End Region

#End Region

    Public Sub initializeControl(ByVal file_name_ As String)
        ' Errors inside this method are skipped, so the chain only stops on a False return. When
        ' any step fails the button is disabled and live view never starts.
        On Error Resume Next

        ' file_name is Shared, so every instance writes to the path given by the last call to this
        ' method.
        file_name = file_name_
        'checks the sdk has intialised
        If Not initializeSDK() Then cmdTakePicture.Enabled = False : Exit Sub
        ' look for connected cameras and connect to 1st one found
        If Not connectToCamera() Then cmdTakePicture.Enabled = False : Exit Sub
        ' set callbacks for events occuring within the camera
        If Not setEventHandlers() Then cmdTakePicture.Enabled = False : Exit Sub
        'opens the session for the camera
        If Not openSession() Then cmdTakePicture.Enabled = False : Exit Sub
        'set the property saving capacity so multiple images can be saved without a save to PC
        If Not setCameraProperty(EDS_PROPERTY_ID_SAVE_TO, EdsSaveTo.EDS_SAVE_TO_HOST) Then cmdTakePicture.Enabled = False : Exit Sub
        ' set the capacity of the camera card so multiple images can be saved
        If Not setCapacity() Then cmdTakePicture.Enabled = False : Exit Sub
        'start the live view
        startLiveView()
    End Sub

#Region " close down"
    Public Sub terminateControl()

        On Error Resume Next
        'close down live readout
        endLiveView()
        ' close down session with camera
        closeSession()
        'Terminates the SDK.
        terminateSDK()
    End Sub

    Public Overrides Sub Refresh()
        MyBase.Refresh()

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
        ' Called in the constructor so creation work runs even when the host does not trigger it.
        OnCreateControl()

    End Sub

#Region "Handle contained control tabbing"

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
   Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210

        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204

        ' Hosts do not raise Enter for an ActiveX control, so it is raised here on focus.
        If m.Msg = WM_SETFOCUS Then
            Me.OnEnter(New System.EventArgs)
        ElseIf m.Msg = WM_PARENTNOTIFY Then
            ' A mouse click on a child raises Enter only when focus is not already inside the
            ' control.
            If (m.WParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN) Then
                If Not Me.ContainsFocus Then
                    Me.OnEnter(New System.EventArgs)
                End If
            End If
        ElseIf m.Msg = 2 Then
            If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                Me.Dispose()
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Leave and validation are simulated only when focus has left the control entirely.
        If Me.ContainsFocus = True Then
            Return
        End If

        'Simulate the control being left
        Me.OnLeave(e)

        If Me.CausesValidation Then
            Dim args As New System.ComponentModel.CancelEventArgs

            'Simulate the control being validated
            Me.OnValidating(args)

            ' A cancelled validation puts focus back on the child that was losing it.
            If args.Cancel AndAlso Not Me.ActiveControl Is Nothing Then
                'The validation failed set focus to the control that is losing focus
                Me.ActiveControl.Focus()
            Else
                'Simulate the control being validated
                Me.OnValidated(e)
            End If
        End If
    End Sub

#End Region

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ' Without the following code, when the host control is not a form, the host will not
        ' receive a WM_KILLFOCUS message when this control leaves focus, possibly confusing the
        ' message filter. This sample illustrates one way you can workaround this issue.
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub


#Region " Function members"

    ''' <summary>
    ''' Shared, so all instances use one camera; terminateControl releases it for all of them.
    ''' </summary>
    Private Shared camera_handle As IntPtr
    Private Shared file_name As String
    Private is_sdk_loaded As Boolean
    Private session_opened As Boolean
    Private device_info As EdsDeviceInfo
    Private object_event_handler As EdsObjectEventHandler
    Private property_event_handler As EdsPropertyEventHandler
    Private state_event_handler As EdsStateEventHandler

#Region "initialize/terminate the camera"

    Private Function initializeSDK() As Boolean
        ' initialize SDK
        '================
        ' call the function to initialise the library in EDSDK.dll
        Dim err As Integer

        On Error Resume Next

        err = EdsInitializeSDK()

        ' is_sdk_loaded becomes True only on success, so terminateSDK calls EdsTerminateSDK only
        ' after a successful init.
        If err = EDS_ERR_OK Then
            is_sdk_loaded = True
        End If

        Return is_sdk_loaded
    End Function

    Private Function terminateSDK() As Boolean
        On Error Resume Next

        ' release the camera
        If camera_handle Then
            ' The camera is released before the SDK is terminated.
            EdsRelease(camera_handle)
        End If

        ' terminate SDK
        If is_sdk_loaded Then
            EdsTerminateSDK()
        End If

    End Function

    Private Function connectToCamera() As Boolean

        On Error Resume Next

        Dim camera_list As IntPtr
        Dim err As Long
        Dim count As Integer
        connectToCamera = False

        err = EdsGetCameraList(camera_list)
        If err = EDS_ERR_OK Then
            err = EdsGetChildCount(camera_list, count)
            ' An empty list is reported as not found rather than as success.
            If count = 0 Then
                err = EDS_ERR_DEVICE_NOT_FOUND
            End If
        End If

        If err = EDS_ERR_OK Then
            ' Only the first camera in the list is used.
            err = EdsGetChildAtIndex(camera_list, 0, camera_handle)
        End If

        If err = EDS_ERR_OK Then
            err = EdsGetDeviceInfo(camera_handle, device_info)
            ' And evaluates both sides; a zero handle counts as not found even when the info call
            ' succeeded.
            If err = EDS_ERR_OK And camera_handle = 0 Then
                err = EDS_ERR_DEVICE_NOT_FOUND
            End If
        End If

        ' The list is released in every case; the camera handle taken from it is kept until
        ' terminateSDK.
        If Not camera_list = 0 Then EdsRelease(camera_list)

        If err <> EDS_ERR_OK Then
            MsgBox("No Camera Detected")
            Exit Function
        End If

        connectToCamera = True
    End Function

    Private Function setCameraProperty(ByVal property_id_ As Integer, ByVal property_value_ As Integer, _
    Optional ByRef result_ As Integer = 0) As Boolean
        On Error Resume Next
        Dim err As Long
        If err = EDS_ERR_OK Then
            setCameraProperty = True
            ' The value is sent as a 4-byte Integer, the size Marshal.SizeOf gives for it.
            err = EdsSetPropertyData(camera_handle, property_id_, 0, Marshal.SizeOf(property_value_), property_value_)
        End If
        ' The raw error code goes back to callers such as endLiveView for their message.
        result_ = err
        Return err = EDS_ERR_OK
    End Function

    Private Function setCapacity() As Boolean
        On Error Resume Next
        Dim cap As EdsCapacity
        Dim err As Long
        ' This reports a very large free space to the camera: 2,147,483,647 clusters × 4096 bytes
        ' is about 8.8 TB.
        cap.numberOfFreeClusters = Int32.MaxValue
        cap.bytesPerSector = &H1000
        cap.reset = 1
        err = EdsSetCapacity(camera_handle, cap)
        Return err = EDS_ERR_OK
    End Function
    Private Function startLiveView() As Boolean
        On Error Resume Next

        ' Evf mode is set before the output device. If either step fails, the timer is never
        ' started.
        If Not setCameraProperty(EDS_PROPERTY_ID_EVF_MODE, &H1) Then
            MsgBox("evf mode not set")
            Exit Function
        End If
        If Not setCameraProperty(EDS_PROPERTY_ID_EVF_OUTPUT_DEVICE, EdsEVFOutputDevice.EDS_EVFOD_PC) Then
            MsgBox("unable to start live mode")
            Exit Function
        End If
        tmrliveData.Start()

        Return True
    End Function
    Private Function endLiveView() As Boolean
        On Error Resume Next
        Dim err As Integer
        ' The timer is stopped first so that no tick fetches a frame after PC output is turned
        ' off.
        tmrliveData.Stop()
        ' An output device of 0 turns off live output to the PC.
        If Not setCameraProperty(EDS_PROPERTY_ID_EVF_OUTPUT_DEVICE, 0, err) Then
            MsgBox("error ending live view " & err)
        End If
        Return True
    End Function

    Private Function setEventHandlers() As Boolean
        On Error Resume Next

        Dim err As Long
        err = EdsSetObjectEventHandler(camera_handle, _
                                      EDS_OBJECT_EVENT_ALL, _
                                      inObjectEventHandler, _
                                      0)


        If err = EDS_ERR_OK Then
            err = EdsSetPropertyEventHandler(camera_handle, _
                                                EDS_PROPERTY_EVENT_ALL, _
                                                inPropertyEventHandler, _
                                                0)

        End If

        If err = EDS_ERR_OK Then
            err = EdsSetCameraStateEventHandler(camera_handle, _
                                                EDS_STATE_EVENT_ALL, _
                                                inStateEventHandler, _
                                                0)

        End If

        ' Registration stops at the first handler that fails; all three pass a context of 0.
        Return err = EDS_ERR_OK

    End Function
    Private Function openSession() As Boolean
        On Error Resume Next

        'Now that we have a camera, lets open a session
        Dim err As Integer
        err = EdsOpenSession(camera_handle)
        session_opened = err = EDS_ERR_OK

        Return session_opened
    End Function
    Private Sub closeSession()
        On Error Resume Next

        If session_opened Then
            EdsCloseSession(camera_handle)
        End If

    End Sub

#End Region

    Private Function takePicture(ByVal hWnd As Long) As Boolean
        On Error Resume Next
        Dim err As Long

        'Now, lets take a picture
        If err = EDS_ERR_OK Then
            'set return result
            takePicture = True
            'now take the picture
            err = EdsSendCommand(camera_handle, EDSCameraCommand.EDS_CC_TAKE_PICTURE, 0)
        End If

        ' check for errors
        If err <> EDS_ERR_OK Then
            ' Only the busy error gets a message; every other failure returns False without one.
            Select Case err

                Case EDS_ERR_DEVICE_BUSY
                    MsgBox("The device is busy")

            End Select
            Return False
        End If

        Return True

    End Function
    Private Function saveImageFromCamera(ByVal directory_item_ref_ As IntPtr) As Boolean
        On Error Resume Next
        Dim err As Long

        ' Get image information from the camera so that we can set the name correctly
        Dim info As EdsDirectoryItemInfo
        ' The item info supplies the size to download; its file name is then replaced by the
        ' host's path.
        err = EdsGetDirectoryItemInfo(directory_item_ref_, info)

        ' Set file name
        info.szFileName = file_name

        ' Create file stream for reception
        Dim stream_ As IntPtr

        If err = EDS_ERR_OK Then
            err = EdsCreateFileStream(info.szFileName, EDSFileCreateDisposition.EDS_FCD_CREATE_ALWAYS, EDSAccess.EDS_ACCESS_READ_WRITE, stream_)
        End If

        ' Download image
        If err = EDS_ERR_OK Then
            ' info.size bytes are read into the file stream.
            err = EdsDownload(directory_item_ref_, info.size, stream_)
        End If

        ' Complete the download
        If err = EDS_ERR_OK Then
            ' Runs only after a successful download.
            err = EdsDownloadComplete(directory_item_ref_)
        End If
        ' Release item
        If directory_item_ref_ Then EdsRelease(directory_item_ref_)
        ' Release stream
        If stream_ Then EdsRelease(stream_)

        ' On any error the function ends with the default result, False.
        If err = EDS_ERR_OK Then
            Return True
        Else
        End If
    End Function

    Private Function getLiveViewData() As Boolean
        On Error Resume Next
        Dim err As Integer
        Dim evf_image_ref As IntPtr
        Dim evf_data_pointer As IntPtr
        Dim evf_data_length As Integer
        Dim stream_ As IntPtr

        'set up stream
        err = EdsCreateMemoryStream(0, stream_)

        If err = EDS_ERR_OK Then
            err = EdsCreateEvfImageRef(stream_, evf_image_ref)
        End If

        ' get the live image
        If err = EDS_ERR_OK Then
            err = EdsDownloadEvfImage(camera_handle, evf_image_ref)
        End If

        'lock stream to get pointer to data stream
        If err = EDS_ERR_OK Then
            err = EdsGetPointer(stream_, evf_data_pointer)
        End If

        'get the length of the data    
        If err = EDS_ERR_OK Then
            err = EdsGetLength(stream_, evf_data_length)
        End If

        'display the live image
        If err = EDS_ERR_OK Then
            ' A frame is shown only when every step before it succeeded.
            displayLiveView(evf_data_pointer, evf_data_length)
        End If

        ' release items    
        If Not stream_ = 0 Then EdsRelease(stream_)
        If Not evf_image_ref = 0 Then EdsRelease(evf_image_ref)

        Return err = EDS_ERR_OK

    End Function

    Private Sub displayCapturedImage()
        On Error Resume Next
        ' Image.FromFile keeps the file locked while the image is shown, which is why the click
        ' handler disposes the old image before the next capture writes to the same path.
        picPhoto.Image = Image.FromFile(file_name)
    End Sub

    Private Sub displayLiveView(ByVal Image_stream_pointer As IntPtr, ByVal length_ As Integer)
        On Error Resume Next
        ' VB arrays take an upper bound, so this holds length_ + 1 bytes; the last byte stays
        ' zero.
        Dim imageBytes(length_) As Byte
        ' The stream wraps the same array, so the copy below fills what the stream reads.
        Dim memstream As New MemoryStream(imageBytes)
        ' A null pointer means no frame data arrived.
        If Image_stream_pointer = 0 Then Exit Sub

        Marshal.Copy(Image_stream_pointer, imageBytes, 0, length_)

        ' The image reads from memstream for as long as it is shown; the frame it replaces is
        ' disposed.
        Dim previous_image As Image = picLiveView.Image
        picLiveView.Image = Image.FromStream(memstream)
        If previous_image IsNot Nothing Then previous_image.Dispose()
    End Sub
#Region " Event handlers "

    ''' <summary>
    ''' The empty callbacks return 0, the function's default value.
    ''' </summary>
    Private Function CameraCallBack_EDSStateEventHandler(ByVal inEvent As Long, _
                                                 ByVal inParam As Long, _
                                                 ByVal inContext As Long) As Long
        On Error Resume Next

    End Function

    Private Function CameraCallBack_EDSObjectEventHandler(ByVal inEvent As Long, _
                                                  ByVal inRef As IntPtr, _
                                                  ByVal inContext As Long) As Long
        On Error Resume Next


        Select Case inEvent

            Case EDS_OBJECT_EVENT_ITEM_REQUEST_TRANSFER
                If saveImageFromCamera(inRef) Then

                    displayCapturedImage()

                End If

                ' Live view was stopped by the button, so it is restarted after every transfer,
                ' even one whose save failed.
                startLiveView()
            Case Else

                ' The handler owns inRef. Every event other than a transfer request is released
                ' here; the transfer path releases it inside saveImageFromCamera, so it must not
                ' be released again.
                If Not inRef = 0 Then EdsRelease(inRef)

        End Select

    End Function

    Public Delegate Function EdsPropertyEventHandler(inEvent As Integer, inPropertyID As Integer, inParam As Integer, inContext As IntPtr) As Integer

    Private Function CameraCallBack_EDSPropertyEventHandler(inEvent As Long, inPropertyID As Long, inParam As Long, inContext As Long) As Long
        On Error Resume Next

    End Function

#End Region

#End Region

#Region " Control events"

    ''' <summary>
    ''' The delegates are kept in instance fields so they stay reachable for as long as EDSDK.dll
    ''' holds the callback pointers; a delegate created inline could be collected while the camera
    ''' still calls it.
    ''' </summary>
    Public inPropertyEventHandler As EdsPropertyEventHandler = AddressOf CameraCallBack_EDSPropertyEventHandler

    Public Delegate Function EdsObjectEventHandler(inEvent As Integer, inRef As IntPtr, inContext As IntPtr) As Integer

    Public inObjectEventHandler As EdsObjectEventHandler = AddressOf CameraCallBack_EDSObjectEventHandler

    Public Delegate Function EdsStateEventHandler(inEvent As Integer, inEventData As Integer, inContext As IntPtr) As Integer

    Public inStateEventHandler As EdsStateEventHandler = AddressOf CameraCallBack_EDSStateEventHandler

    Public Declare Function EdsSetObjectEventHandler Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inEvent As Integer, ByVal inObjectEventHandler As EdsObjectEventHandler, ByVal inContext As Integer) As Integer

    Public Declare Function EdsSetPropertyEventHandler Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inEvent As Integer, ByVal inPropertyEventHandler As EdsPropertyEventHandler, ByVal inContext As Integer) As Integer

    Public Declare Function EdsSetCameraStateEventHandler Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inEvent As Integer, ByVal inStateEventHandler As EdsStateEventHandler, ByVal inContext As Integer) As Integer

    Private Sub cmdTakePicture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTakePicture.Click
        On Error Resume Next
        ' Live view is stopped before the shot is taken.
        endLiveView()
        ' On the first click there is no image yet, so Dispose throws, and On Error Resume Next
        ' goes on to the next line.
        picPhoto.Image.Dispose()
        picPhoto.Image = Nothing
        takePicture(0)
    End Sub

    Private Sub tmrliveData_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrliveData.Tick
        On Error Resume Next

        ' The timer is stopped while a frame downloads so ticks cannot pile up behind a slow
        ' fetch. At 200 ms that allows at most 5 frames a second, fewer by the time each fetch
        ' takes.
        tmrliveData.Stop()
        getLiveViewData()
        tmrliveData.Start()
    End Sub

    Private Sub InteropUserControl_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus 'control recieves focus
        On Error Resume Next
        ' Focus given to the control is passed on to the button.
        cmdTakePicture.Focus()

    End Sub

#End Region
End Class
