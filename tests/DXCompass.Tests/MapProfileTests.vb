' Checks that MapProfileRepository imports a downloaded map into its own profile folder, reads
' profiles back from a maps folder and picks one by id. Each test works in new temp folders with
' blank 2400 px square PNGs, so no test sees another's files.
Imports System.Drawing.Imaging

Public Class MapProfileTests

    ''' <summary>
    ''' A GUID in the name keeps each call's folder distinct, even when tests run together.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dxcompass-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Only the size and the file name are used, so the image is left blank; its 2400 px height
    ''' comes back as ImageHeight in the load test.
    ''' </summary>
    Private Shared Function SavePng(filePath As String) As String
        Using image As New Bitmap(2400, 2400)
            image.Save(filePath, ImageFormat.Png)
        End Using
        Return filePath
    End Function

    <Fact>
    Sub ImportWritesTheMapAndSidecarThenRefusesAndReplacesADuplicate()
        Dim downloads As String = NewFolder()
        ' Maps itself is not created here, so the import is expected to create it along with the
        ' profile subfolder.
        Dim maps As String = Path.Combine(NewFolder(), "Maps")
        Dim source As String = SavePng(Path.Combine(downloads, "azimuthal-map-41.714775--72.727260.png"))
        Dim profile As MapProfile = Nothing
        Dim errorMessage As String = Nothing

        ' The fourth argument False forbids replacing a profile. The id joins the callsign,
        ' upper-cased from k1abc, with the grid of latitude 41.714775 and longitude -72.727260
        ' read from the file name, where the second hyphen is the minus sign.
        Assert.True(MapProfileRepository.ImportDownloadedMap(source, maps, False, profile, errorMessage, "k1abc"))
        Assert.Equal("K1ABC-FN31PR", profile.ProfileId)
        Assert.Equal("K1ABC - FN31PR", profile.DisplayName)
        Assert.Equal(41.714775, profile.CenterLatitude.Value, 6)
        Assert.True(File.Exists(Path.Combine(maps, "K1ABC-FN31PR", "K1ABC-FN31PR.png")))
        Assert.Equal(Path.Combine(maps, "K1ABC-FN31PR", "K1ABC-FN31PR.map.ini"), profile.ProfileFilePath)

        ' The same import again fails, and the out profile is set back to Nothing rather than
        ' keeping the earlier result.
        Assert.False(MapProfileRepository.ImportDownloadedMap(source, maps, False, profile, errorMessage, "K1ABC"))
        Assert.Contains("already exists", errorMessage)
        Assert.Null(profile)

        Assert.True(MapProfileRepository.ImportDownloadedMap(source, maps, True, profile, errorMessage, "K1ABC"))
        ' With replacing allowed the import succeeds, and the folder still holds a single profile,
        ' not two.
        Assert.Equal("K1ABC-FN31PR", MapProfileRepository.LoadProfiles(maps).Single().ProfileId)
    End Sub

    ''' <summary>
    ''' The draft sidecar goes through IniFile, also for a four-character grid; the sidecar of
    ''' another identity is skipped.
    ''' </summary>
    <Fact>
    Sub LoadProfilesReadsADraftBackAndSkipsAMismatchedSidecar()
        Dim maps As String = NewFolder()
        SavePng(Path.Combine(maps, "JN58td.png"))
        ' The sidecar is named for FN31PR but claims JN58TD, and the assertions below expect it to
        ' change neither profile.
        File.WriteAllLines(Path.Combine(maps, "FN31PR.map.ini"), {"[Profile]", "ProfileId=JN58TD"})

        SavePng(Path.Combine(maps, "FN31.png"))

        Dim profiles As List(Of MapProfile) = MapProfileRepository.LoadProfiles(maps)
        ' FN31 comes ahead of JN58TD, and the grid taken from the file name is upper-cased, so
        ' JN58td becomes JN58TD.
        Assert.Equal({"FN31", "JN58TD"}, profiles.Select(Function(loaded) loaded.ProfileId))
        Assert.Equal(41.5, profiles(0).CenterLatitude.Value, 6)
        Dim profile As MapProfile = profiles(1)

        Assert.Equal("JN58TD", profile.ProfileId)
        Assert.Equal("JN58TD", profile.CenterGrid)
        ' JN58TD centre latitude: N gives 13 × 10 − 90 = 40, 8 adds 8, D adds 3 × 2.5′ = 0.125,
        ' and half a subsquare adds 1.25′, giving 48.145833.
        Assert.Equal(48.145833, profile.CenterLatitude.Value, 6)
        Assert.Equal(1197.0F, profile.OriginX)
        Assert.Equal(1050.0F, profile.OuterRadius)
        Assert.Equal(0.6, profile.BearingCorrectionDegrees)
        ' 12437 is half the Earth's circumference, π × 3958.8 miles.
        Assert.Equal(12437.0, profile.MaximumGreatCircleMiles)
        Assert.Equal(2400, profile.ImageHeight)
    End Sub

    <Fact>
    Sub FindProfileTakesTheIdThenTheDefaultThenTheFirst()
        Dim first As New MapProfile With {.ProfileId = "FN31PR"}
        Dim marked As New MapProfile With {.ProfileId = "DM79HM", .IsDefault = True}
        Dim other As New MapProfile With {.ProfileId = "JN58TD"}

        ' An id matches ignoring case and surrounding spaces. An unknown id falls back to the
        ' profile marked IsDefault, and after that to the first profile. An empty list gives
        ' Nothing.
        Assert.Same(other, MapProfileRepository.FindProfile({first, marked, other}, " jn58td "))
        Assert.Same(marked, MapProfileRepository.FindProfile({first, marked, other}, "IO91WM"))
        Assert.Same(first, MapProfileRepository.FindProfile({first, other}, String.Empty))
        Assert.Null(MapProfileRepository.FindProfile(New MapProfile() {}, "FN31PR"))
    End Sub

End Class
