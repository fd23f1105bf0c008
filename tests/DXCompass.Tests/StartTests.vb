Public Class StartTests

    <Fact>
    Sub MainWindowLoadsHomeEntitiesAndStartupHeading()
        ResetStartupFolder()
        Using form As frmMain = ShowMain()
            Assert.Equal("10 DXCC entities loaded from cty.csv", Text(form, "lblEntityCount"))
            Assert.Equal("DM79HM", Text(form, "txtHomeGrid"))
            Assert.Equal("39.52° N", Text(form, "txtHomeLatitude"))
            Assert.Equal("105.38° W", Text(form, "txtHomeLongitude"))
            Assert.Equal("Argentina", Text(form, "cboEntity"))
            Assert.Matches("^\d+° T$", Text(form, "lblShortHeading"))
            Assert.Equal("Heading calculated for Argentina.", Text(form, "lblStatus"))
        End Using
    End Sub

End Class
