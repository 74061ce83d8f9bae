Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does a host's part in the tests: a form (or another host window) with DrateVo on it, and a
''' message loop.
''' </summary>
Module Host

    Function ShowOnForm(ByVal control As DrateVo) As Form
        Dim form As New Form()
        form.Controls.Add(control)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>A host window that is not a form, as an ActiveX container is.</summary>
    Private Class NonFormHost
        Inherits Control

        Sub New()
            SetTopLevel(True)
        End Sub
    End Class

    Function ShowOnNonFormHost(ByVal ParamArray controls() As Control) As Control
        Dim host As New NonFormHost()
        host.Controls.AddRange(controls)
        host.Show()
        Application.DoEvents()
        Return host
    End Function

    ''' <summary>Runs the message loop until the condition holds, or fails after five seconds.</summary>
    Sub PumpUntil(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(5)
        Do Until condition()
            Assert.True(Now < deadline, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Sub Pump(ByVal milliseconds As Integer)
        Dim deadline As Date = Now.AddMilliseconds(milliseconds)
        PumpUntil(Function() Now >= deadline)
    End Sub

    ''' <summary>
    ''' Runs action, closing each message box it shows; returns their texts, which Mono's message
    ''' box form keeps in its field msgbox_text.
    ''' </summary>
    Function CloseMessageBoxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim closer As New Timer() With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                        texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return texts
    End Function

    Function Raise(ByVal control As Control, ByVal method As String) As Object
        Return GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Function
End Module
