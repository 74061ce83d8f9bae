Imports System.Reflection
Imports Microsoft.Win32

Public Class ActiveXTests

    <Fact>
    Sub ColoursRoundTripAsOleColor()
        Dim control As New DrateVo()
        ' OLE colours store red in the low byte, so &HFF must read back as Red and &HFF0000 as
        ' Blue, and both integers must round trip unchanged.
        control.BackgroundColor = &HFF
        control.ForegroundColor = &HFF0000
        Assert.Equal(Color.Red.ToArgb(), control.BackColor.ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), control.ForeColor.ToArgb())
        Assert.Equal(&HFF, control.BackgroundColor)
        Assert.Equal(&HFF0000, control.ForegroundColor)
    End Sub

    <Fact>
    Sub SettingABackgroundImageShowsAMessageAndKeepsNothing()
        Dim control As New DrateVo()
        Using form As Form = ShowOnForm(control)
            ' The setter must show exactly one message box; CloseMessageBoxes dismisses it so the
            ' call returns.
            Dim messages = CloseMessageBoxes(Sub() control.BackgroundImage = New Bitmap(4, 4))
            Assert.Single(messages)
            Assert.Null(control.BackgroundImage)
        End Using
    End Sub

    ' On a form, Windows Forms raises these events itself; DrateVo raises them for any other host.
    <Fact>
    Sub LeavingTheControlValidatesIt()
        ' The host is not a form, so these three events reach the handlers only if DrateVo raises
        ' them itself, and they must come in the order Leave, Validating, Validated.
        Dim control As New DrateVo()
        Dim other As New TextBox()
        Dim raised As New List(Of String)
        AddHandler control.Leave, Sub() raised.Add("Leave")
        AddHandler control.Validating, Sub() raised.Add("Validating")
        AddHandler control.Validated, Sub() raised.Add("Validated")
        Using host As Control = ShowOnNonFormHost(control, other)
            control.Focus()
            ' Focusing the control puts focus on its Take Picture button, so the focus loss that
            ' follows is the button's.
            Assert.True(control.cmdTakePicture.Focused)
            other.Focus()
            Assert.Equal({"Leave", "Validating", "Validated"}, raised)
        End Using
    End Sub

    <Fact>
    Sub ACancelledValidationPutsFocusBack()
        Dim control As New DrateVo()
        Dim other As New TextBox()
        ' Every validation is cancelled, so leaving the control must fail.
        AddHandler control.Validating, Sub(sender, e) e.Cancel = True
        Using host As Control = ShowOnNonFormHost(control, other)
            control.cmdTakePicture.Focus()
            other.Focus()
            ' Focus returns to the button that was left, not merely to the control.
            Assert.True(control.cmdTakePicture.Focused)
        End Using
    End Sub

    <Fact>
    Sub RegistersAndUnregistersTheActiveXKeys()
        Dim key As String = "CLSID\{03ea93fd-be0e-436f-8943-2c99e456458f}"
        ' Braces are added because RegisterControl writes the type library ID with format "B".
        Dim typeLib As String = "{" & GetType(DrateVo).Assembly.GetCustomAttribute(Of Runtime.InteropServices.GuidAttribute)().Value & "}"
        ' Shared methods take Nothing as the target; the attribute, not a name, picks the method.
        ComFunction(Of Runtime.InteropServices.ComRegisterFunctionAttribute).Invoke(Nothing, {GetType(DrateVo)})
        Using clsid As RegistryKey = Registry.ClassesRoot.OpenSubKey(key)
            Assert.NotNull(clsid.OpenSubKey("Control"))
            ' 131457 is MiscStatusFlags in decimal.
            Assert.Equal("131457", clsid.OpenSubKey("MiscStatus").GetValue(""))
            Assert.Equal(typeLib, clsid.OpenSubKey("TypeLib").GetValue(""))
            Assert.Equal("1.0", clsid.OpenSubKey("Version").GetValue(""))
        End Using
        ComFunction(Of Runtime.InteropServices.ComUnregisterFunctionAttribute).Invoke(Nothing, {GetType(DrateVo)})
        Using clsid As RegistryKey = Registry.ClassesRoot.OpenSubKey(key)
            ' Unregistering leaves the class key itself, but none of the four subkeys written
            ' above.
            Assert.Empty(clsid.GetSubKeyNames())
        End Using
    End Sub

    <Fact>
    Sub ARegistrationFailureIsAComRegistrationException()
        ' A Nothing type makes registration fail; reflection wraps what it throws, so the
        ' ComRegistrationException is one level in and the NullReferenceException two.
        Dim thrown = Assert.Throws(Of TargetInvocationException)(Sub() ComFunction(Of Runtime.InteropServices.ComRegisterFunctionAttribute).Invoke(Nothing, {Nothing}))
        Assert.IsType(Of ComRegistrationException)(thrown.InnerException)
        Assert.IsType(Of NullReferenceException)(thrown.InnerException.InnerException)
        ' It crosses an application domain boundary serialized, cause and all.
        Using stream As New IO.MemoryStream()
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ' BinaryFormatter serializes only serializable types, and the cause must still be the
            ' inner exception after the round trip.
            formatter.Serialize(stream, thrown.InnerException)
            stream.Position = 0
            Assert.IsType(Of NullReferenceException)(CType(formatter.Deserialize(stream), Exception).InnerException)
        End Using
    End Sub

    ''' <summary>DrateVo's method with the given attribute, as regasm finds it.</summary>
    Private Function ComFunction(Of T As Attribute)() As MethodInfo
        ' Single fails the test when no method or more than one carries the attribute.
        Return GetType(DrateVo).GetMethods(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Single(Function(m) m.IsDefined(GetType(T)))
    End Function
End Class
