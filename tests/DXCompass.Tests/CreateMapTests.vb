''' <summary>
''' Tests the create-map assistant's Use Grid Center action by setting its private origin-grid box
''' and running its private click handler by name. A valid six-character grid fills the latitude and
''' longitude boxes, fills the MapCreationRequest and enables Import. A four-character grid shows a
''' warning and leaves the boxes, the request and Import untouched. The WhenModal handler closes the
''' warning box so the handler call can return.
''' </summary>
Public Class CreateMapTests

    <Fact>
    Sub UseGridCenterFillsTheOriginAndTheRequest()
        ResetStartupFolder()
        Dim request As New MapCreationRequest()
        Using assistant As New frmCreateMap(request)
            assistant.Show()
            Member(Of TextBox)(assistant, "_txtOriginGrid").Text = "fn31pr"
            Run(assistant, "UseGridCenterClicked", Nothing, EventArgs.Empty)

            ' FN31PR's subsquare spans 41.708333 to 41.75 N and 72.75 to 72.666667 W, so its
            ' centre is +41.729167, -72.708333; the lower-case input comes back as FN31PR.
            Assert.Equal("+41.729167", Text(assistant, "_txtLatitude"))
            Assert.Equal("-72.708333", Text(assistant, "_txtLongitude"))
            Assert.Equal("FN31PR", request.Grid)
            Assert.Equal(String.Empty, request.Callsign)
            Assert.Equal(41.729167, request.Latitude, 6)
            Assert.True(Member(Of Button)(assistant, "_btnImport").Enabled)
        End Using
    End Sub

    <Fact>
    Sub GridOfTheWrongLengthIsRefused()
        ResetStartupFolder()
        Dim request As New MapCreationRequest()
        Using assistant As New frmCreateMap(request)
            assistant.Show()
            Member(Of TextBox)(assistant, "_txtOriginGrid").Text = "FN31"
            Dim warning As String = Nothing
            WhenModal(Sub(box)
                          warning = box.Text
                          box.Close()
                      End Sub)
            Run(assistant, "UseGridCenterClicked", Nothing, EventArgs.Empty)

            ' The captured text is the warning box's title.
            Assert.Equal("Create Map Origin", warning)
            Assert.Equal(String.Empty, Text(assistant, "_txtLatitude"))
            Assert.Equal(String.Empty, request.Grid)
            Assert.False(Member(Of Button)(assistant, "_btnImport").Enabled)
        End Using
    End Sub

End Class
