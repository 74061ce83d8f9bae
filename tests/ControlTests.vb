''' <summary>
''' Checks DrateVo on a plain form: that its labels, Take Picture button and two picture boxes are
''' visible, and that Click and DoubleClick, raised through the protected On methods by reflection,
''' reach host handlers as Click and DblClick in that order.
''' </summary>
Public Class ControlTests

    <Fact>
    Sub ShowsLiveViewAndPhotoBoxesAndTakePictureButton()
        Dim control As New DrateVo()
        Using form As Form = ShowOnForm(control)
            Dim texts = control.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) c.Text).ToList()
            Assert.Contains("Live View:", texts)
            Assert.Contains("Photo:", texts)
            Assert.Contains("Take Picture", texts)
            Assert.Equal(2, control.Controls.OfType(Of PictureBox)().Count(Function(box) box.Visible))
        End Using
    End Sub

    <Fact>
    Sub RaisesClickAndDblClickToTheHost()
        Dim control As New DrateVo()
        Dim raised As New List(Of String)
        AddHandler control.Click, Sub() raised.Add("Click")
        AddHandler control.DblClick, Sub() raised.Add("DblClick")
        Using form As Form = ShowOnForm(control)
            Raise(control, "OnClick")
            Raise(control, "OnDoubleClick")
        End Using
        Assert.Equal({"Click", "DblClick"}, raised)
    End Sub
End Class
