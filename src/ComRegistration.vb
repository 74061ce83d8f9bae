''' <summary>
''' The registry entries that an ActiveX container needs beyond the plain COM registration.
''' </summary>
Module ComRegistration

    ' OLEMISC_RECOMPOSEONRESIZE Or OLEMISC_INSIDEOUT Or OLEMISC_ACTIVATEWHENVISIBLE Or
    ' OLEMISC_SETCLIENTSITEFIRST
    Private Const MiscStatusFlags As Integer = &H1 Or &H80 Or &H100 Or &H20000

    ''' <summary>
    ''' Subkeys that RegisterControl creates under the class key and that UnregisterControl deletes;
    ''' a key added there but not listed here would survive unregistering.
    ''' </summary>
    Private ReadOnly ControlKeys() As String = {"Control", "MiscStatus", "TypeLib", "Version"}

    Public Sub RegisterControl(ByVal t As Type)
        Try
            ' If the assembly has no Guid attribute, typeLibId is Nothing and reading its Value
            ' throws, which the Catch wraps like any other failure.
            Dim typeLibId As Runtime.InteropServices.GuidAttribute = Attribute.GetCustomAttribute(t.Assembly, GetType(Runtime.InteropServices.GuidAttribute))
            Dim version As Version = t.Assembly.GetName().Version
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ClassKey(t))
                key.CreateSubKey("Control").Close()
                ' The flags are written as decimal text: 1 Or &H80 Or &H100 Or &H20000 gives
                ' 131457.
                SetDefaultValue(key, "MiscStatus", MiscStatusFlags.ToString())
                SetDefaultValue(key, "TypeLib", New Guid(typeLibId.Value).ToString("B"))
                ' Only major and minor are kept, so an assembly version 1.0.x.y is registered as
                ' "1.0".
                SetDefaultValue(key, "Version", version.Major & "." & version.Minor)
            End Using
        Catch ex As Exception
            ' The original exception stays as the inner exception, so callers still see the cause.
            Throw New ComRegistrationException("Registering the ActiveX control failed: " & ex.Message, ex)
        End Try
    End Sub

    Public Sub UnregisterControl(ByVal t As Type)
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ClassKey(t), True)
                ' A missing class key means there is nothing to remove, so this returns without
                ' error.
                If key Is Nothing Then Return
                For Each name As String In ControlKeys
                    ' The False argument makes a missing subkey no error, so unregistering twice
                    ' or after a partial registration still succeeds.
                    key.DeleteSubKeyTree(name, False)
                Next
            End Using
        Catch ex As Exception
            Throw New ComRegistrationException("Unregistering the ActiveX control failed: " & ex.Message, ex)
        End Try
    End Sub

    Private Sub SetDefaultValue(ByVal key As Microsoft.Win32.RegistryKey, ByVal name As String, ByVal value As String)
        ' CreateSubKey opens an existing subkey, so registering again overwrites the default
        ' value.
        Using subKey As Microsoft.Win32.RegistryKey = key.CreateSubKey(name)
            subKey.SetValue("", value)
        End Using
    End Sub

    Private Function ClassKey(ByVal t As Type) As String
        ' Format "B" gives the braced GUID form used for keys under CLSID.
        Return "CLSID\" & t.GUID.ToString("B")
    End Function
End Module
