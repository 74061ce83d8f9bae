''' <summary>
''' Helpers that let DrateVo behave as an ActiveX control: OLE_COLOR conversion, and the focus and
''' validation events that a host which is not a form does not raise.
''' </summary>
Module ActiveXControlHelpers

    Private Const WM_KILLFOCUS As Integer = &H8

    Private Declare Function GetParent Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    Private Declare Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Hooks the handler to the loss of focus of the control and of each control inside it.
    ''' </summary>
    Public Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' A host that is a form, or any other Windows Forms control, follows focus itself. A native
    ''' host window, where the control has no managed parent (the ActiveX case, on Windows only),
    ''' is sent the WM_KILLFOCUS that it would not otherwise receive.
    ''' </summary>
    Public Sub HandleFocus(ByVal ctl As UserControl)
        If ctl.Parent IsNot Nothing Then Return
        SendMessage(GetParent(ctl.Handle), WM_KILLFOCUS, ctl.Handle, IntPtr.Zero)
    End Sub
End Module
