<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainFormTests

    <Fact>
    Public Sub MainWindowOpensWithItsImageAndVersion()
        Using form As New DbConverter.DbConverter()
            form.Show()
            ' Checked after Show: the picture is 179 by 48 and the label shows version 1.0.0.
            Assert.Equal(New Size(179, 48), form.PictureBox1.Image.Size)
            Assert.Equal("Ver. 1.0.0", form.lblVersion.Text)
        End Using
    End Sub

End Class
