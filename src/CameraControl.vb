Imports System.Runtime.InteropServices

''' <summary>
''' A Module with no access modifier is Friend, so these declarations are visible only inside this
''' assembly and need no qualification there.
''' </summary>
Module CameraControl
#Region "structures"
    ''' <summary>
    ''' Structures are laid out sequentially by default, so field order and types must match the
    ''' native structs exactly, or every later field is read at the wrong offset.
    ''' </summary>
    Structure EdsCapacity
        Dim numberOfFreeClusters As Integer
        Dim bytesPerSector As Integer
        ''' <summary>
        ''' Boolean fields marshal as 4-byte values by default, so each takes 4 bytes in the layout.
        ''' </summary>
        Dim reset As Boolean
    End Structure

    Structure EdsDeviceInfo
        ''' <summary>
        ''' Marshalled as an inline fixed buffer of 255 characters, not as a pointer, so longer text
        ''' is cut to fit.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=255)>
        Public szPortName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=255)>
        Public szDeviceDescription As String
        Public DeviceSubType As Integer
    End Structure

    Structure EdsDirectoryItemInfo
        Dim size As Integer
        Dim isFolder As Boolean
        Dim groupID As Integer
        Dim opt As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=255)>
        Public szFileName As String
    End Structure

    Structure EdsPropertyDesc
        Dim form As Integer
        Dim access As Integer
        Dim numElements As Integer
        ''' <summary>
        ''' Marshalled inline as 128 Integers (128 x 4 = 512 bytes), which gives the structure a
        ''' fixed size.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=128)>
        Public propDesc() As Integer
    End Structure

#End Region

#Region "enums"

    ''' <summary>
    ''' Values cross to native code as plain Integers, so each must equal the SDK's own number.
    ''' </summary>
    Public Enum EDSCameraCommand
        EDS_CC_TAKE_PICTURE = 0
        EDS_CC_EXTEND_SHUT_DOWN_TIMER = 1
        EDS_CC_BULB_START = 2
        EDS_CC_BULD_END = 3
        EDS_CC_DO_AF_EVF = &H102
        EDS_CC_DRIVE_LENS_EVF = &H103
        EDS_CC_DO_CLICK_WB_EVF = &H104
        EDS_CC_REFLECT_WFT_PROFILE = &H201
        EDS_CC_PASS_THROUGH = &H1000
    End Enum

    Public Enum EDSCameraStatusCommand
        'Lock the operation (shutter) button on the camera, and the button will not function .*
        EDS_CSC_UI_LOCK = 0
        'Unlock the operation button on camera and will restore to the state before UI Lock.*
        EDS_CSC_UI_UNLOCK = 1
        'This will lock UI and make camera ready for direct transfer of pictures to the host (PC).*
        EDS_CSC_ENTER_DIRECT_TRANSFER = 2
        'This will unlock UI and resume standard operations.*
        EDS_CSC_EXIT_DIRECT_TRANSFER = 3
    End Enum

    Public Enum EDSAccess
        EDS_ACCESS_READ = 0
        EDS_ACCESS_WRITE = 1
        EDS_ACCESS_READ_WRITE = 2
        EDS_ACCESS_ERROR = -1
    End Enum

    Public Enum EDSFileCreateDisposition
        'Always create a new file.If a file already exists with the name specified in an argument, its
        'preceding file will be removed.
        EDS_FCD_CREATE_NEW = 0
        'Always create a new file.If a file already exists with the name specified in an argument, its
        'preceding file will be overwritten.
        EDS_FCD_CREATE_ALWAYS = 1
        'The file with the name specified in an argument will be opened. In this case, access to data
        'prior to opening is not guaranteed.
        EDS_FCD_OPEN_EXISTING = 2
        'The file with the name specified in an argument will be opened. If the file with the name
        'specified does not exist at the time it is opened, a new file will be created. In either case,
        'the file will be opened with access to data prior to opening guaranteed.
        EDS_FCD_OPEN_ALWAYS = 3
        'The file to be opened with the name specified in an argument will be truncated and opened. In
        'this case, the file size will be 0 immediately after opening. Attribute information of the
        'existing file remains unchanged.
        EDS_FCD_TRUNCATE_EXISITING = 4

    End Enum

    Public Enum EdsEVFOutputDevice
        EDS_EVFOD_TFT = 1
        EDS_EVFOD_PC = 2
    End Enum

    ''' <summary>
    ''' EDS_SAVE_TO_BOTH combines the other two: 1 Or 2 = 3.
    ''' </summary>
    Public Enum EdsSaveTo
        EDS_SAVE_TO_CAMERA = 1
        EDS_SAVE_TO_HOST = 2
        EDS_SAVE_TO_BOTH = 3
    End Enum


#End Region

#Region "constants"

    ''' <summary>
    ''' Native results come back as Integer and widen to Long when compared with these, so the
    ''' comparison still holds.
    ''' </summary>
    Public Const EDS_ERR_OK As Long = &H0
    Public Const EDS_ERR_DEVICE_NOT_FOUND As Long = &H80
    Public Const EDS_ERR_DEVICE_BUSY As Long = &H81

    ''' <summary>
    ''' The high byte selects the event group: &amp;H1xx is property, &amp;H2xx is object and
    ''' &amp;H3xx is state.
    ''' </summary>
    Public Const EDS_PROPERTY_EVENT_ALL As Integer = &H100
    Public Const EDS_PROPERTY_EVENT_PROPERTY_CHANGE As Integer = &H101
    Public Const EDS_OBJECT_EVENT_ALL As Long = &H200
    Public Const EDS_OBJECT_EVENT_ITEM_REQUEST_TRANSFER As Long = &H208
    Public Const EDS_STATE_EVENT_ALL As Integer = &H300

    Public Const EDS_PROPERTY_ID_SAVE_TO As Long = &HB
    Public Const EDS_PROPERTY_ID_EVF_OUTPUT_DEVICE As Integer = &H500
    Public Const EDS_PROPERTY_ID_EVF_MODE As Integer = &H501

    Public Const EDS_MAX_STRING_ARRAY_SIZE As Long = 256

#End Region
#Region "imports"
    Public Declare Function EdsInitializeSDK Lib "EDSDK.dll" () As Integer

    Public Declare Function EdsTerminateSDK Lib "EDSDK.dll" () As Integer

    ''' <summary>
    ''' With ByRef IntPtr outputs, the native call writes a handle into the caller's variable.
    ''' </summary>
    Public Declare Function EdsGetCameraList Lib "EDSDK.dll" (ByRef outCameraListRef As IntPtr) As Integer

    Public Declare Function EdsGetChildCount Lib "EDSDK.dll" (ByVal inCameraListRef As IntPtr, ByRef outCount As Integer) As Integer

    Public Declare Function EdsGetChildAtIndex Lib "EDSDK.dll" (ByVal inRef As IntPtr, ByVal inIndex As Integer, ByRef outRef As IntPtr) As Integer

    Public Declare Function EdsGetDeviceInfo Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByRef outDeviceInfo As EdsDeviceInfo) As Integer

    Public Declare Function EdsRelease Lib "EDSDK.dll" (ByVal inRef As IntPtr) As Integer

    Public Declare Function EdsOpenSession Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr) As Integer

    Public Declare Function EdsCloseSession Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr) As Integer

    Public Declare Function EdsSendCommand Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inCommandID As Integer, ByVal inParam As Integer) As Integer

    Public Declare Function EdsSendStatusCommand Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inStatusCommand As Integer, ByVal inParam As Integer) As Integer

    Public Declare Function EdsGetDirectoryItemInfo Lib "EDSDK.dll" (ByVal inDirItemRefs As IntPtr, ByRef outDirItemInfo As EdsDirectoryItemInfo) As Integer

    ''' <summary>
    ''' Declare marshals this String as ANSI by default. The disposition and access arguments take
    ''' EDSFileCreateDisposition and EDSAccess values as Integers.
    ''' </summary>
    Public Declare Function EdsCreateFileStream Lib "EDSDK.dll" (ByVal inFileName As String, ByVal inCreateDisposition As Integer, ByVal inDesiredAccess As Integer, ByRef outStream As IntPtr) As Integer

    Public Declare Function EdsCreateMemoryStream Lib "EDSDK.dll" (ByVal inBufferSize As Integer, ByRef outStream As IntPtr) As Integer

    Public Declare Function EdsCreateEvfImageRef Lib "EDSDK.dll" (ByVal inStreamRef As IntPtr, ByRef outEvfImageRef As IntPtr) As Integer

    ''' <summary>
    ''' Sizes are signed 32-bit Integers here, so the largest size that can be expressed is
    ''' 2,147,483,647 bytes.
    ''' </summary>
    Public Declare Function EdsDownload Lib "EDSDK.dll" (ByVal inDirItemRef As IntPtr, ByVal inReadSize As Integer, ByVal outStream As IntPtr) As Integer

    Public Declare Function EdsDownloadComplete Lib "EDSDK.dll" (ByVal inDirItemRef As IntPtr) As Integer

    Public Declare Function EdsDownloadEvfImage Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inEvfImageRef As IntPtr) As Integer

    ''' <summary>
    ''' AsAny passes whatever value or array is given, and inPropertySize must give its byte count,
    ''' for example 4 for an Integer.
    ''' </summary>
    Public Declare Function EdsSetPropertyData Lib "EDSDK.dll" (ByVal inRef As IntPtr, ByVal inPropertyID As Integer, ByVal inParam As Integer, ByVal inPropertySize As Integer, <MarshalAs(UnmanagedType.AsAny)> ByVal inPropertyData As Object) As Integer

    ''' <summary>
    ''' outPropertyData must point to a caller-owned buffer of at least inPropertySize bytes.
    ''' </summary>
    Public Declare Function EdsGetPropertyData Lib "EDSDK.dll" (ByVal inRef As IntPtr, ByVal inPropertyID As Integer, ByVal inParam As Integer, ByVal inPropertySize As Integer, ByVal outPropertyData As IntPtr) As Integer

    ''' <summary>
    ''' The structure is passed by value.
    ''' </summary>
    Public Declare Function EdsSetCapacity Lib "EDSDK.dll" (ByVal inCameraRef As IntPtr, ByVal inCapacity As EdsCapacity) As Integer

    Public Declare Function EdsGetPointer Lib "EDSDK.dll" (ByVal inStream As IntPtr, ByRef outPointer As IntPtr) As Integer

    Public Declare Function EdsGetLength Lib "EDSDK.dll" (ByVal inStreamRef As IntPtr, ByRef outLength As Integer) As Integer
#End Region

End Module
