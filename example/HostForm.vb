''' <summary>
''' An example host: a form with one DrateVo on it. The photo path is the first argument on the
''' command line.
''' </summary>
Public Class HostForm
    Inherits Form

    Private ReadOnly camera As New DrateVo.DrateVo()

    Public Sub New()
        Text = "DrateVo host"
        ClientSize = camera.Size
        Controls.Add(camera)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        camera.initializeControl(Environment.GetCommandLineArgs()(1))
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        camera.terminateControl()
        MyBase.OnFormClosed(e)
    End Sub

    Public Shared Sub Main()
        Application.Run(New HostForm())
    End Sub
End Class
