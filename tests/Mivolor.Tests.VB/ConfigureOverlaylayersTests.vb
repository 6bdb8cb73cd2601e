''' <summary>
''' The overlay layers dialog, which also chooses the orientation of the overlays.
''' </summary>
Public Class ConfigureOverlaylayersTests

    <Fact>
    Public Sub ConfigureOverlaylayersReturnsTheLayersTheYearsAndAFixedOrientation()
        Dim form As New ConfigureOverlaylayers()
        ' SetValues takes the orientation, the year range, the available layers and the layers
        ' already selected. Parcels starts selected, so Roads is the only layer left to add.
        form.SetValues(Global.Mivolor.Controls.OrientationType.NorthEast, "2005-2010", New List(Of String) From {"Roads", "Parcels"}, New List(Of String) From {"Parcels"})
        Assert.Equal(Global.Mivolor.Controls.OrientationType.NorthEast, form.GetOrientation())
        Using New ModalAnswerer(
            Sub(f)
                Find(Of ListBox)(f, "lstAvailable").SelectedItem = "Roads"
                Click(f, "btnAdd")
                ' bt_w is the West orientation button. Clicking it replaces the NorthEast given to
                ' SetValues, as the last assertion shows.
                Click(f, "bt_w")
                Click(f, "btnOK")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Dim valid As Boolean
        ' Added layers go after those already selected, so Roads follows Parcels.
        Assert.Equal("Parcels,Roads", form.GetSelectedLayerNames())
        Assert.Equal("2005-2010", form.GetDateFilter(valid))
        Assert.Equal(Global.Mivolor.Controls.OrientationType.West, form.GetOrientation())
    End Sub

    <Fact>
    Public Sub ConfigureOverlaylayersFollowsTheUserWhenAskedTo()
        Dim form As New ConfigureOverlaylayers()
        ' A Nothing selection and an empty year range are accepted: the filter comes back empty
        ' and valid.
        form.SetValues(Global.Mivolor.Controls.OrientationType.FollowUserOrientation, "", New List(Of String) From {"Roads"}, Nothing)
        Dim valid As Boolean
        Assert.Equal(String.Empty, form.GetDateFilter(valid))
        Assert.True(valid)
        Assert.Equal(Global.Mivolor.Controls.OrientationType.FollowUserOrientation, form.GetOrientation())
    End Sub

End Class
