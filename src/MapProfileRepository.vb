' Discovers, generates, validates and imports map profile sidecars (.map.ini), each pairing a PNG
' map with its center location and calibration values. LoadProfiles first writes draft sidecars
' for 2400 x 2400 PNGs named after a grid. It then parses every sidecar through TryLoadProfile,
' which checks that the sidecar name, ProfileId and ImageFile agree, validates the center and
' calibration, and rewrites files that relied on fallback values through SaveProfile.
' ImportDownloadedMap turns a downloaded PNG into a canonical image and sidecar pair: it stages
' both in a temporary folder, validates them with the same TryLoadProfile before moving them into
' place, and restores backups if the move fails. TryLoadProfile and ImportDownloadedMap report
' failures through a Boolean result and an error message, and the class keeps no mutable state
' between calls.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

' Loads and validates DXCompass .map.ini profile sidecars stored beside PNG maps.
'
' The sidecar filename, Profile.ProfileId and Profile.ImageFile must share the
' same profile identity (the image file is <identity>.png).
'
' Legacy files ending in .map are not loaded. A mismatch is reported as a
' profile error and the profile is skipped.
Public NotInheritable Class MapProfileRepository

    Private Const CoordinateTolerance As Double = 0.00001

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members and is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns each sidecar under mapsFolder, at any folder depth, that passes TryLoadProfile,
    ''' ordered by display name. A blank or missing folder yields an empty list rather than an
    ''' error. Sidecars that fail to load are skipped and their messages are dropped, so callers see
    ''' only the profiles that loaded.
    ''' </summary>
    Public Shared Function LoadProfiles(ByVal mapsFolder As String) As List(Of MapProfile)
        Dim profiles As New List(Of MapProfile)()

        If String.IsNullOrEmpty(mapsFolder) OrElse Not Directory.Exists(mapsFolder) Then
            Return profiles
        End If

        ' Drafts are written before the sidecar search below, so a newly generated sidecar is
        ' found and loaded in this same call.
        CreateMissingProfilesForMapImages(mapsFolder)

        Dim profileFiles() As String = Directory.GetFiles(mapsFolder, "*.map.ini", SearchOption.AllDirectories)

        ' Sorting the paths makes the load order the same on each run, whatever order the file
        ' system returns them in. That order includes the in-place rewrites of legacy sidecars.
        Array.Sort(profileFiles, StringComparer.OrdinalIgnoreCase)

        For Each profileFile As String In profileFiles

            Dim profile As MapProfile = Nothing
            Dim errorMessage As String = String.Empty

            ' TryLoadProfile may rewrite a legacy sidecar in place while loading it. errorMessage
            ' is filled on failure but is not used here.
            If TryLoadProfile(profileFile, profile, errorMessage) Then
                profiles.Add(profile)
            End If

        Next

        ' The final order is by DisplayName, ignoring case. A Nothing name sorts as an empty
        ' string, which puts it first. FindProfile falls back to the first entry, so this order
        ' decides that fallback.
        profiles.Sort(Function(left, right) _
            StringComparer.OrdinalIgnoreCase.Compare(If(left.DisplayName, String.Empty), If(right.DisplayName, String.Empty)))

        Return profiles

    End Function

    ' If a user copies a new map PNG into Maps but does not copy the carefully measured
    ' .map.ini sidecar, DXCompass creates a draft profile automatically. The calibration
    ' defaults suit the common 2400 x 2400 pixel source maps, while the grid value
    ' supplies a working latitude/longitude center.
    Private Shared Sub CreateMissingProfilesForMapImages(ByVal mapsFolder As String)

        ' Each PNG under the Maps tree is considered, including images that already have a
        ' sidecar. The cheap checks below run before the image is opened.
        Dim imageFiles() As String = Directory.GetFiles(mapsFolder, "*.png", SearchOption.AllDirectories)

        Array.Sort(imageFiles, StringComparer.OrdinalIgnoreCase)

        For Each imageFile As String In imageFiles

            ' The identity is the upper-cased file stem, so fn42.png and FN42.png both give FN42.
            ' Stems that TryGetGridCenter rejects get no draft.
            Dim profileId As String = Path.GetFileNameWithoutExtension(imageFile).Trim().ToUpperInvariant()
            Dim centerCoordinate As GeoCoordinate = Nothing
            Dim coordinateError As String = String.Empty

            If Not MaidenheadCalculator.TryGetGridCenter(profileId, centerCoordinate, coordinateError) Then
                Continue For
            End If

            ' The sidecar is placed beside the image under the upper-case identity. On a
            ' case-insensitive file system, File.Exists below also finds an existing lower-case
            ' sidecar.
            Dim profileFile As String = Path.Combine(
                Path.GetDirectoryName(imageFile),
                profileId & ".map.ini")

            If File.Exists(profileFile) Then
                Continue For
            End If

            Dim imageWidth As Integer
            Dim imageHeight As Integer

            ' The image is opened read-only with FileShare.Read and disposed right away, so the
            ' PNG is not held locked after its size is read.
            Using imageStream As New FileStream(imageFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using imageInstance As Image = Image.FromStream(imageStream)
                    imageWidth = imageInstance.Width
                    imageHeight = imageInstance.Height
                End Using
            End Using

            ' Only 2400 x 2400 images get a draft, because the fixed calibration values below are
            ' written verbatim for that size. Images of other sizes are left without a sidecar.
            If imageWidth <> 2400 OrElse imageHeight <> 2400 Then
                Continue For
            End If

            Dim profile As New StringBuilder()

            profile.AppendLine("[Profile]")
            profile.AppendLine("ProfileId=" & profileId)
            profile.AppendLine("DisplayName=" & profileId)
            ' ImageFile keeps the file's real name and case, while ProfileId is upper case.
            ' TryLoadProfile compares the two ignoring case, so fn42.png inside FN42.map.ini is
            ' accepted.
            profile.AppendLine("ImageFile=" & Path.GetFileName(imageFile))
            profile.AppendLine("Generator=azimuthalmap.com")
            profile.AppendLine("IsDefault=False")
            profile.AppendLine()
            profile.AppendLine("[Center]")
            ' The draft is centered on the grid. The grid center is written to six decimals in the
            ' invariant culture, so the file reads back the same in any locale.
            profile.AppendLine("Source=Grid")
            profile.AppendLine("Grid=" & profileId)
            profile.AppendLine("Latitude=" & centerCoordinate.Latitude.ToString("F6", CultureInfo.InvariantCulture))
            profile.AppendLine("Longitude=" & centerCoordinate.Longitude.ToString("F6", CultureInfo.InvariantCulture))
            ' No Label key is written. TryLoadProfile reads a missing Label as empty and does not
            ' count it as a legacy gap, so a draft does not trigger a rewrite on its first load.
            profile.AppendLine("Callsign=")
            profile.AppendLine()
            profile.AppendLine("[Calibration]")
            ' These calibration numbers match those that WriteImportedProfile writes, so drafts
            ' and imports start from the same settings.
            profile.AppendLine("OriginX=1197.0")
            profile.AppendLine("OriginY=1242.0")
            profile.AppendLine("OuterRadius=1050.0")
            profile.AppendLine("BearingCorrectionDegrees=0.6")
            profile.AppendLine("DistanceScaleCorrection=1.0")
            profile.AppendLine("DistanceExponent=1.0")
            profile.AppendLine("MaximumGreatCircleMiles=12437.0")
            profile.AppendLine()
            profile.AppendLine("[Image]")
            profile.AppendLine("Width=2400")
            profile.AppendLine("Height=2400")

            ' WriteAllText would overwrite an existing file, but the File.Exists check above means
            ' only missing sidecars reach this line.
            File.WriteAllText(profileFile, profile.ToString())

        Next

    End Sub

    ' Imports a PNG downloaded by the user, derives its map identity from the required
    ' azimuthalmap.com filename (azimuthal-map-lat-lon.png), creates the canonical
    ' <GRID>.png or <CALLSIGN-GRID>.png and matching .map.ini files, and validates the profile.
    Public Shared Function ImportDownloadedMap(ByVal sourceFilePath As String,
                                               ByVal mapsFolder As String,
                                               ByVal replaceExisting As Boolean,
                                               ByRef importedProfile As MapProfile,
                                               ByRef errorMessage As String,
                                               Optional ByVal profileCallsign As String = "",
                                               Optional ByVal originLabel As String = "") As Boolean

        ' Outputs are cleared first, so stale values supplied by the caller do not leak into an
        ' early failure.
        importedProfile = Nothing
        errorMessage = String.Empty

        ' Each failure inside, including the throws used for validation, ends in the outer Catch.
        ' That Catch copies the exception message to errorMessage and returns False.
        Try

            If String.IsNullOrEmpty(sourceFilePath) OrElse Not File.Exists(sourceFilePath) Then
                Throw New FileNotFoundException("The selected map file was not found.", sourceFilePath)
            End If

            If String.IsNullOrEmpty(mapsFolder) Then
                Throw New ApplicationException("The Maps folder path is missing.")
            End If

            If Not Directory.Exists(mapsFolder) Then
                Directory.CreateDirectory(mapsFolder)
            End If

            Dim latitude As Double
            Dim longitude As Double

            ' A filename in the wrong pattern returns False directly with the parser's message. No
            ' staging has started yet, so there is nothing to clean up.
            If Not TryParseAzimuthalMapFileName(sourceFilePath, latitude, longitude, errorMessage) Then
                Return False
            End If

            ' The filename pattern accepts any magnitude, so the range is checked here: a latitude
            ' of 91.0 parses but is rejected at this point.
            If latitude < -90.0 OrElse latitude > 90.0 Then
                Throw New ApplicationException("Latitude must be between -90 and +90 degrees.")
            End If

            If longitude < -180.0 OrElse longitude > 180.0 Then
                Throw New ApplicationException("Longitude must be between -180 and +180 degrees.")
            End If

            Dim imageWidth As Integer
            Dim imageHeight As Integer

            Using imageStream As New FileStream(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using imageInstance As Image = Image.FromStream(imageStream)
                    imageWidth = imageInstance.Width
                    imageHeight = imageInstance.Height
                End Using
            End Using

            ' Draft generation skips images of other sizes, but an import of another size is an
            ' error reported to the caller.
            If imageWidth <> 2400 OrElse imageHeight <> 2400 Then
                Throw New ApplicationException(
                    String.Format(CultureInfo.InvariantCulture,
                    "The selected image is {0} x {1}. Imported maps must be 2400 x 2400.",
                    imageWidth,
                    imageHeight))
            End If

            ' The identity comes from the coordinates, not from the source filename. Without a
            ' callsign the grid is used as is. With one, a callsign "test 1/p" and grid FN42 give
            ' TEST 1/P-FN42, which MakeSafeProfileId turns into TEST-1-P-FN42.
            Dim mapGrid As String = MaidenheadCalculator.GetGridFromCoordinates(latitude, longitude).ToUpperInvariant()
            Dim callsignText As String = If(profileCallsign, String.Empty).Trim().ToUpperInvariant()
            Dim localProfileId As String = mapGrid

            If callsignText.Length > 0 Then
                localProfileId = MakeSafeProfileId(callsignText & "-" & mapGrid)
            End If

            ' Each profile gets its own folder, named after the identity, directly under
            ' mapsFolder.
            Dim folderName As String = MakeSafeFolderName(localProfileId)
            Dim profileFolder As String = Path.Combine(mapsFolder, folderName)

            Dim targetImage As String = Path.Combine(profileFolder, localProfileId & ".png")
            Dim targetProfile As String = Path.Combine(profileFolder, localProfileId & ".map.ini")

            ' Existing files are searched across the whole Maps tree by exact file name. A copy of
            ' the same identity in another subfolder therefore also counts as existing and, when
            ' replacing, is removed later.
            Dim existingImages() As String = Directory.GetFiles(mapsFolder, localProfileId & ".png", SearchOption.AllDirectories)
            Dim existingProfiles() As String = Directory.GetFiles(mapsFolder, localProfileId & ".map.ini", SearchOption.AllDirectories)

            Dim hasExistingMap As Boolean = existingImages.Length > 0 OrElse existingProfiles.Length > 0

            ' Without replaceExisting, any existing copy aborts the import before anything is
            ' staged; the only disk changes so far are folder creations.
            If hasExistingMap AndAlso Not replaceExisting Then
                Throw New ApplicationException("A map profile named " & localProfileId & " already exists under the Maps folder.")
            End If

            If Not Directory.Exists(profileFolder) Then
                Directory.CreateDirectory(profileFolder)
            End If

            ' Staging happens in a new, uniquely named folder inside mapsFolder, so leftover or
            ' concurrent imports cannot collide with this one, and the final moves stay within the
            ' Maps tree.
            Dim workingFolder As String = Path.Combine(mapsFolder, ".importing_" & Guid.NewGuid().ToString("N"))
            Dim workingImage As String = Path.Combine(workingFolder, localProfileId & ".png")
            Dim workingProfile As String = Path.Combine(workingFolder, localProfileId & ".map.ini")
            ' Backups sit beside the targets so that a failed move can put them straight back.
            Dim backupImage As String = targetImage & ".backup"
            Dim backupProfile As String = targetProfile & ".backup"

            Directory.CreateDirectory(workingFolder)
            ' Stale backups from an earlier run are removed first, because File.Move throws when
            ' its destination already exists and would block the backup moves below.
            DeleteFileIfPresent(backupImage)
            DeleteFileIfPresent(backupProfile)
            ' The copy uses overwrite False; the working folder is new, so the destination cannot
            ' exist yet. The source file is only read, never moved.
            File.Copy(sourceFilePath, workingImage, False)

            Try

                ' The sidecar names the final image file. The working image has the same file name
                ' and sits beside the working sidecar, so the name resolves correctly in both
                ' places.
                WriteImportedProfile(workingProfile,
                    localProfileId,
                    Path.GetFileName(targetImage),
                    latitude,
                    longitude,
                    imageWidth,
                    imageHeight,
                    callsignText,
                    originLabel,
                    mapGrid)

                Dim validationError As String = String.Empty
                Dim stagedProfile As MapProfile = Nothing

                ' Validating the staged pair runs the full loader, including the size check
                ' against the copied PNG, before any existing map is touched. A failure here
                ' leaves existing files unchanged.
                If Not TryLoadProfile(workingProfile, stagedProfile, validationError) Then
                    Throw New ApplicationException(validationError)
                End If

                ' Existing targets are moved aside rather than deleted, so the old map survives a
                ' failed install.
                If File.Exists(targetImage) Then
                    File.Move(targetImage, backupImage)
                End If

                If File.Exists(targetProfile) Then
                    File.Move(targetProfile, backupProfile)
                End If

                ' The image moves first, then the sidecar. If either move fails, any partly
                ' installed target is deleted and both backups are moved back before the exception
                ' is rethrown to the outer Catch.
                Try
                    File.Move(workingImage, targetImage)
                    File.Move(workingProfile, targetProfile)
                Catch
                    DeleteFileIfPresent(targetImage)
                    DeleteFileIfPresent(targetProfile)

                    If File.Exists(backupImage) Then
                        File.Move(backupImage, targetImage)
                    End If

                    If File.Exists(backupProfile) Then
                        File.Move(backupProfile, targetProfile)
                    End If

                    Throw
                End Try

                ' Once both files are in place, the backups are no longer needed.
                DeleteFileIfPresent(backupImage)
                DeleteFileIfPresent(backupProfile)

                Dim importedError As String = String.Empty

                ' Reloading from the final location gives the caller a profile whose
                ' ProfileFilePath and ImagePath point at the installed files rather than the
                ' working copies, which the Finally block removes.
                If Not TryLoadProfile(targetProfile, importedProfile, importedError) Then
                    Throw New ApplicationException(importedError)
                End If

                ' Duplicates in other folders are removed only after the new map is installed and
                ' reloads. A failed install or reload therefore leaves those copies in place.
                If replaceExisting Then
                    DeleteDuplicateMapFiles(existingImages, targetImage)
                    DeleteDuplicateMapFiles(existingProfiles, targetProfile)
                    ' Moving the working files out leaves the staging folder empty, so this sweep
                    ' can delete it as well. That is why the Finally block checks Directory.Exists
                    ' before deleting the folder.
                    RemoveEmptyMapFolders(mapsFolder, profileFolder)
                End If

                Return True

            Finally

                ' The Finally block runs on success, on failure and after Return True, removing
                ' any staging files and backups that remain. After a successful install these
                ' paths no longer exist, so each delete is skipped.
                DeleteFileIfPresent(workingImage)
                DeleteFileIfPresent(workingProfile)
                DeleteFileIfPresent(backupImage)
                DeleteFileIfPresent(backupProfile)

                ' The recursive delete removes the staging folder together with any files left
                ' behind by an early failure.
                If Directory.Exists(workingFolder) Then
                    Directory.Delete(workingFolder, True)
                End If

            End Try

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces each character from Path.GetInvalidFileNameChars with an underscore and falls back
    ''' to Map for a blank result. An identity from MakeSafeProfileId holds only letters, digits and
    ''' hyphens, so it passes through unchanged.
    ''' </summary>
    Private Shared Function MakeSafeFolderName(ByVal folderName As String) As String

        Dim safeName As String = If(folderName, String.Empty).Trim()

        For Each invalidCharacter As Char In Path.GetInvalidFileNameChars()
            safeName = safeName.Replace(invalidCharacter, "_"c)
        Next

        If safeName.Length = 0 Then
            safeName = "Map"
        End If

        Return safeName

    End Function

    ''' <summary>
    ''' Upper-cases the value, collapses each run of characters outside A-Z and 0-9 into one hyphen,
    ''' then trims hyphens from both ends. For example, " test 1/p-fn31 " becomes TEST-1-P-FN31.
    ''' Input with no letters or digits, such as "/-/", leaves nothing and throws.
    ''' </summary>
    Private Shared Function MakeSafeProfileId(ByVal value As String) As String

        Dim safeId As String = Regex.Replace(
            If(value, String.Empty).Trim().ToUpperInvariant(),
            "[^A-Z0-9]+",
            "-").Trim("-"c)

        If safeId.Length = 0 Then
            Throw New ApplicationException("The map profile identity could not be created.")
        End If

        Return safeId

    End Function

    ''' <summary>
    ''' Deletes each listed file except the retained one, compared by full path ignoring case, so
    ''' the newly installed file is kept even when the search returned it. A Nothing list does
    ''' nothing.
    ''' </summary>
    Private Shared Sub DeleteDuplicateMapFiles(ByVal filePaths() As String, ByVal retainedPath As String)

        If filePaths Is Nothing Then
            Return
        End If

        Dim retainedFullPath As String = Path.GetFullPath(retainedPath)

        For Each filePath As String In filePaths

            If String.Equals(Path.GetFullPath(filePath), retainedFullPath, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            DeleteFileIfPresent(filePath)

        Next

    End Sub

    ' Replacing existing maps can leave empty folders behind. Delete directories
    ' from the longest path to the shortest and never remove the retained profile folder.
    Private Shared Sub RemoveEmptyMapFolders(ByVal mapsFolder As String, ByVal retainedFolder As String)

        Dim retainedFullPath As String = Path.GetFullPath(retainedFolder)
        Dim folders() As String = Directory.GetDirectories(mapsFolder, "*", SearchOption.AllDirectories)

        ' Sorting by descending path length visits a child before its parent. If Maps\A\B is empty
        ' and Maps\A holds only B, B is deleted first, so A is empty when its turn comes and is
        ' deleted in the same pass.
        Array.Sort(folders, Function(left, right) right.Length.CompareTo(left.Length))

        For Each folder As String In folders

            Dim fullPath As String = Path.GetFullPath(folder)

            If String.Equals(fullPath, retainedFullPath, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' Only folders with no files and no subfolders are removed, and the delete is
            ' non-recursive. mapsFolder itself is never in the list, because GetDirectories
            ' returns only its descendants.
            If Directory.GetFiles(folder).Length = 0 AndAlso Directory.GetDirectories(folder).Length = 0 Then
                Directory.Delete(folder, False)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Ignores blank paths and files that do not exist, so cleanup code can call it on paths that
    ''' may already have been moved or removed.
    ''' </summary>
    Private Shared Sub DeleteFileIfPresent(ByVal filePath As String)

        If Not String.IsNullOrEmpty(filePath) AndAlso File.Exists(filePath) Then
            File.Delete(filePath)
        End If

    End Sub

    ''' <summary>
    ''' Parses latitude and longitude from a file stem such as azimuthal-map--33.9-18.4, where the
    ''' first group takes -33.9 and the second 18.4. A positive longitude follows a single hyphen
    ''' and a negative one follows two. The pattern allows an optional sign and decimal part but no
    ''' exponent, spaces or extra text, and it ignores case.
    ''' </summary>
    Private Shared Function TryParseAzimuthalMapFileName(ByVal filePath As String,
                                                         ByRef latitude As Double,
                                                         ByRef longitude As Double,
                                                         ByRef errorMessage As String) As Boolean

        latitude = 0.0
        longitude = 0.0
        errorMessage = String.Empty

        Dim fileName As String = Path.GetFileNameWithoutExtension(filePath)
        Dim match As Match = Regex.Match(
            fileName,
            "^azimuthal-map-([+-]?\d+(?:\.\d+)?)-([+-]?\d+(?:\.\d+)?)$",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

        If Not match.Success Then
            errorMessage = "The filename must use the azimuthal-map latitude/longitude format, such as azimuthal-map-39.52--105.38.png."
            Return False
        End If

        ' The invariant culture keeps the period as the decimal separator in every locale. Range
        ' checks are left to ImportDownloadedMap.
        If Not Double.TryParse(match.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, latitude) _
            OrElse Not Double.TryParse(match.Groups(2).Value, NumberStyles.Float, CultureInfo.InvariantCulture, longitude) Then

            errorMessage = "The latitude or longitude in the filename is invalid."
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes a complete sidecar for an import. ProfileId holds the hyphenated identity, while
    ''' DisplayName is the grid alone or "CALLSIGN - GRID" with spaces. Source becomes Callsign
    ''' whenever a callsign is given. Each key that TryLoadProfile could fill from a fallback is
    ''' present, so loading this file does not trigger a rewrite.
    ''' </summary>
    Private Shared Sub WriteImportedProfile(ByVal profileFile As String,
                                            ByVal profileId As String,
                                            ByVal imageFile As String,
                                            ByVal latitude As Double,
                                            ByVal longitude As Double,
                                            ByVal imageWidth As Integer,
                                            ByVal imageHeight As Integer,
                                            ByVal profileCallsign As String,
                                            ByVal originLabel As String,
                                            ByVal centerGrid As String)

        Dim profileText As New StringBuilder()

        profileText.AppendLine("[Profile]")
        profileText.AppendLine("ProfileId=" & profileId)
        Dim displayName As String = centerGrid
        If Not String.IsNullOrEmpty(profileCallsign) Then displayName = profileCallsign & " - " & centerGrid
        profileText.AppendLine("DisplayName=" & displayName)
        profileText.AppendLine("ImageFile=" & imageFile)
        profileText.AppendLine("Generator=azimuthalmap.com")
        profileText.AppendLine("IsDefault=False")
        profileText.AppendLine()
        profileText.AppendLine("[Center]")
        profileText.AppendLine("Source=" & If(String.IsNullOrEmpty(profileCallsign), "Grid", "Callsign"))
        profileText.AppendLine("Grid=" & centerGrid)
        ' These are the exact coordinates from the filename, written to six decimals, not the grid
        ' center. TryLoadProfile later checks that they fall inside Grid.
        profileText.AppendLine("Latitude=" & latitude.ToString("F6", CultureInfo.InvariantCulture))
        profileText.AppendLine("Longitude=" & longitude.ToString("F6", CultureInfo.InvariantCulture))
        profileText.AppendLine("Callsign=" & If(profileCallsign, String.Empty).Trim().ToUpperInvariant())
        profileText.AppendLine("Label=" & If(originLabel, String.Empty).Trim().ToUpperInvariant())
        profileText.AppendLine()
        profileText.AppendLine("[Calibration]")
        profileText.AppendLine("OriginX=1197.0")
        profileText.AppendLine("OriginY=1242.0")
        profileText.AppendLine("OuterRadius=1050.0")
        profileText.AppendLine("BearingCorrectionDegrees=0.6")
        profileText.AppendLine("DistanceScaleCorrection=1.0")
        profileText.AppendLine("DistanceExponent=1.0")
        profileText.AppendLine("MaximumGreatCircleMiles=12437.0")
        profileText.AppendLine()
        profileText.AppendLine("[Image]")
        ' Width and Height are the measured pixel sizes, so the loader's check against the actual
        ' image agrees.
        profileText.AppendLine("Width=" & imageWidth.ToString(CultureInfo.InvariantCulture))
        profileText.AppendLine("Height=" & imageHeight.ToString(CultureInfo.InvariantCulture))

        File.WriteAllText(profileFile, profileText.ToString())

    End Sub

    ''' <summary>
    ''' Reads one sidecar into a MapProfile and returns False with a message on any failure. Missing
    ''' Profile and Center keys are filled from the sidecar name or the grid, and when any fill
    ''' happens the file is rewritten in full form after validation succeeds. Calibration and Image
    ''' keys have no fallback and must be present.
    ''' </summary>
    Public Shared Function TryLoadProfile(ByVal profileFilePath As String,
                                          ByRef profile As MapProfile,
                                          ByRef errorMessage As String) As Boolean

        profile = Nothing
        errorMessage = String.Empty

        If String.IsNullOrEmpty(profileFilePath) Then
            errorMessage = "The map profile filename is missing."
            Return False
        End If

        If Not File.Exists(profileFilePath) Then
            errorMessage = "Map profile not found: " & profileFilePath
            Return False
        End If

        Try

            ' The full path is used throughout, so ImagePath resolves relative to the sidecar's
            ' own folder rather than the working directory.
            Dim fullPath As String = Path.GetFullPath(profileFilePath)
            Dim profileDirectory As String = Path.GetDirectoryName(fullPath)
            ' The identity from the sidecar name is the reference that ProfileId and ImageFile
            ' must match. A name that does not end in .map.ini throws here.
            Dim fileProfileId As String = GetProfileIdFromSidecarName(fullPath)

            Dim ini As New IniFile()
            ini.Load(fullPath)

            ' Set whenever a fallback fills a missing value; it decides whether the sidecar is
            ' rewritten at the end.
            Dim profileSectionUsesLegacyKeys As Boolean = False
            Dim profileId As String = ini.GetString("Profile", "ProfileId", String.Empty).Trim().ToUpperInvariant()

            ' A blank ProfileId takes the file identity. A present one must equal that identity
            ' ignoring case, so FN42.map.ini may declare fn42 but not FN43.
            If profileId.Length = 0 Then
                profileId = fileProfileId
                profileSectionUsesLegacyKeys = True
            ElseIf Not String.Equals(profileId, fileProfileId, StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException("ProfileId '" & profileId & "' does not match the sidecar filename '" & fileProfileId & "'.")
            End If

            Dim displayName As String = ini.GetString("Profile", "DisplayName", String.Empty).Trim()

            If displayName.Length = 0 Then
                displayName = profileId
                profileSectionUsesLegacyKeys = True
            End If

            ' A missing ImageFile defaults to the identity plus .png in the sidecar's folder.
            Dim imageFileName As String = ini.GetString("Profile", "ImageFile", String.Empty).Trim()

            If imageFileName.Length = 0 Then
                imageFileName = fileProfileId & ".png"
                profileSectionUsesLegacyKeys = True
            End If

            ' Only the name without its extension is compared, and case is ignored.
            Dim imageProfileId As String = Path.GetFileNameWithoutExtension(imageFileName)

            If Not String.Equals(imageProfileId, fileProfileId, StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException("ImageFile '" & imageFileName & "' does not match the profile filename '" & fileProfileId & ".map.ini'.")
            End If

            ' A missing Source is treated as Grid. Any value other than Grid or Callsign, ignoring
            ' case, is rejected; an accepted value is kept as written, including its case.
            Dim centerSource As String = ini.GetString("Center", "Source", String.Empty).Trim()

            If centerSource.Length = 0 Then
                centerSource = "Grid"
                profileSectionUsesLegacyKeys = True
            End If

            If Not String.Equals(centerSource, "Grid", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(centerSource, "Callsign", StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException("Center.Source must be Grid or Callsign.")
            End If

            Dim centerGrid As String = ini.GetString("Center", "Grid", String.Empty).Trim().ToUpperInvariant()

            ' With no Grid key, the sidecar identity is tried as a grid: FN42.map.ini supplies
            ' FN42. An identity that TryGetGridCenter rejects cannot supply a grid, so the load
            ' fails.
            If centerGrid.Length = 0 Then
                Dim legacyCenter As GeoCoordinate = Nothing
                Dim legacyError As String = String.Empty

                If MaidenheadCalculator.TryGetGridCenter(fileProfileId, legacyCenter, legacyError) Then
                    centerGrid = fileProfileId
                    profileSectionUsesLegacyKeys = True
                Else
                    Throw New ApplicationException("Center.Grid is required for a callsign-grid profile.")
                End If
            End If

            ' ValidateGrid and the next call both run TryGetGridCenter on the same grid. The first
            ' produces a message naming Center.Grid; the second supplies the center used as the
            ' coordinate fallback.
            ValidateGrid(centerGrid, "Center.Grid")
            Dim gridCenter As GeoCoordinate = Nothing
            Dim coordinateError As String = String.Empty

            If Not MaidenheadCalculator.TryGetGridCenter(centerGrid, gridCenter, coordinateError) Then
                Throw New ApplicationException(coordinateError)
            End If

            ' Blank coordinates fall back to the grid center. A value that is present but does not
            ' parse throws in GetOptionalDouble instead of falling back.
            Dim centerLatitude As Double? = GetOptionalDouble(ini, "Center", "Latitude")
            Dim centerLongitude As Double? = GetOptionalDouble(ini, "Center", "Longitude")

            If Not centerLatitude.HasValue Then
                centerLatitude = gridCenter.Latitude
                profileSectionUsesLegacyKeys = True
            End If

            If Not centerLongitude.HasValue Then
                centerLongitude = gridCenter.Longitude
                profileSectionUsesLegacyKeys = True
            End If

            ' The declared coordinates must fall inside Center.Grid. GetGridFromCoordinates
            ' returns six characters, so it is cut to the length of a four-character Grid.
            Dim declaredGrid As String = MaidenheadCalculator.GetGridFromCoordinates(centerLatitude.Value, centerLongitude.Value).ToUpperInvariant().Substring(0, centerGrid.Length)

            ' A mismatch rejects the whole profile, whether the coordinates were written in the
            ' file or filled from the fallback.
            If Not String.Equals(declaredGrid, centerGrid, StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException(
                    String.Format(CultureInfo.InvariantCulture,
                    "Center coordinates {0:F6}, {1:F6} fall in grid {2}, not {3}.",
                    centerLatitude.Value,
                    centerLongitude.Value,
                    declaredGrid,
                    centerGrid))
            End If

            Dim loadedProfile As New MapProfile()
            loadedProfile.ProfileId = profileId
            loadedProfile.DisplayName = displayName
            ' ImagePath is absolute, built from the sidecar's folder and ImageFile. Whether the
            ' file exists is checked in ValidateProfile.
            loadedProfile.ImagePath = Path.GetFullPath(Path.Combine(profileDirectory, imageFileName))
            loadedProfile.Generator = ini.GetString("Profile", "Generator", String.Empty).Trim()
            loadedProfile.IsDefault = ini.GetBoolean("Profile", "IsDefault", False)
            loadedProfile.CenterSource = centerSource
            loadedProfile.CenterGrid = centerGrid
            loadedProfile.CenterLatitude = centerLatitude
            loadedProfile.CenterLongitude = centerLongitude
            loadedProfile.CenterCallsign = ini.GetString("Center", "Callsign", String.Empty).Trim().ToUpperInvariant()
            loadedProfile.CenterLabel = ini.GetString("Center", "Label", String.Empty).Trim().ToUpperInvariant()

            ' Origin and radius are read as Single and the remaining calibration values as Double.
            ' None has a default, so a missing or malformed value rejects the profile with a
            ' message naming the section and key.
            loadedProfile.OriginX = GetRequiredSingle(ini, "Calibration", "OriginX")
            loadedProfile.OriginY = GetRequiredSingle(ini, "Calibration", "OriginY")
            loadedProfile.OuterRadius = GetRequiredSingle(ini, "Calibration", "OuterRadius")
            loadedProfile.BearingCorrectionDegrees = GetRequiredDouble(ini, "Calibration", "BearingCorrectionDegrees")
            loadedProfile.DistanceScaleCorrection = GetRequiredDouble(ini, "Calibration", "DistanceScaleCorrection")
            loadedProfile.DistanceExponent = GetRequiredDouble(ini, "Calibration", "DistanceExponent")
            loadedProfile.MaximumGreatCircleMiles = GetRequiredDouble(ini, "Calibration", "MaximumGreatCircleMiles")

            loadedProfile.ImageWidth = GetRequiredInteger(ini, "Image", "Width")
            loadedProfile.ImageHeight = GetRequiredInteger(ini, "Image", "Height")
            loadedProfile.ProfileFilePath = fullPath

            ' Validation runs before any rewrite, so a sidecar that fails is left unchanged on
            ' disk.
            ValidateProfile(loadedProfile)

            ' The rewrite stores the values just resolved, so the next load needs no fallback.
            If profileSectionUsesLegacyKeys Then
                SaveProfile(loadedProfile)
            End If

            profile = loadedProfile
            Return True

        Catch ex As Exception
            ' The message is prefixed with the sidecar file name, for example "FN42.map.ini:
            ' Center.Source must be Grid or Callsign."
            errorMessage = Path.GetFileName(profileFilePath) & ": " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Picks a profile in three steps: the one whose ProfileId equals the trimmed id ignoring case,
    ''' else the first marked IsDefault, else the first in the sequence. A blank id skips the first
    ''' step, and Nothing or an empty sequence gives Nothing. The sequence may be enumerated up to
    ''' three times.
    ''' </summary>
    Public Shared Function FindProfile(ByVal profiles As IEnumerable(Of MapProfile),
                                       ByVal profileId As String) As MapProfile

        If profiles Is Nothing Then
            Return Nothing
        End If

        Dim wantedProfileId As String = If(profileId, String.Empty).Trim()

        If wantedProfileId.Length > 0 Then

            For Each profile As MapProfile In profiles

                If String.Equals(profile.ProfileId, wantedProfileId, StringComparison.OrdinalIgnoreCase) Then
                    Return profile
                End If

            Next

        End If

        For Each profile As MapProfile In profiles

            If profile.IsDefault Then
                Return profile
            End If

        Next

        ' Returns the first element, if there is one. With the list from LoadProfiles, that is the
        ' first profile by display name.
        For Each profile As MapProfile In profiles
            Return profile
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Strips the .map.ini suffix, matched ignoring case, then trims and upper-cases the rest.
    ''' fn42.MAP.INI gives FN42, while a name that is only the suffix, or spaces plus the suffix,
    ''' throws.
    ''' </summary>
    Private Shared Function GetProfileIdFromSidecarName(ByVal profileFilePath As String) As String

        Dim fileName As String = Path.GetFileName(profileFilePath)

        If Not fileName.EndsWith(".map.ini", StringComparison.OrdinalIgnoreCase) Then
            Throw New ApplicationException("The profile filename must end with .map.ini.")
        End If

        Dim profileId As String = fileName.Substring(0, fileName.Length - ".map.ini".Length).Trim().ToUpperInvariant()

        If profileId.Length = 0 Then
            Throw New ApplicationException("The profile filename does not contain a profile identifier.")
        End If

        Return profileId

    End Function

    ''' <summary>
    ''' Throws with sourceName put before the calculator's message when TryGetGridCenter rejects the
    ''' grid. The computed center is discarded.
    ''' </summary>
    Private Shared Sub ValidateGrid(ByVal grid As String, ByVal sourceName As String)

        Dim coordinate As GeoCoordinate = Nothing
        Dim errorMessage As String = String.Empty

        If Not MaidenheadCalculator.TryGetGridCenter(grid, coordinate, errorMessage) Then
            Throw New ApplicationException(sourceName & " is not a valid Maidenhead grid: " & errorMessage)
        End If

    End Sub

    ''' <summary>
    ''' Writes the profile back to ProfileFilePath in the canonical layout, replacing the whole
    ''' file. Only the keys listed here are written, so other keys or comments in the file are not
    ''' kept. It is called only from TryLoadProfile after ValidateProfile, which ensures both center
    ''' coordinates have values for the .Value calls below.
    ''' </summary>
    Private Shared Sub SaveProfile(ByVal profile As MapProfile)

        Dim content As New StringBuilder()

        content.AppendLine("[Profile]")
        content.AppendLine("ProfileId=" & profile.ProfileId)
        content.AppendLine("DisplayName=" & profile.DisplayName)
        content.AppendLine("ImageFile=" & Path.GetFileName(profile.ImagePath))
        content.AppendLine("Generator=" & profile.Generator)
        ' Boolean.ToString writes True or False.
        content.AppendLine("IsDefault=" & profile.IsDefault.ToString())
        content.AppendLine()

        content.AppendLine("[Center]")
        ' A blank source is written as Grid, matching the loader's fallback.
        content.AppendLine("Source=" & If(String.IsNullOrEmpty(profile.CenterSource), "Grid", profile.CenterSource))
        content.AppendLine("Grid=" & profile.CenterGrid)
        content.AppendLine("Latitude=" & profile.CenterLatitude.Value.ToString("F6", CultureInfo.InvariantCulture))
        content.AppendLine("Longitude=" & profile.CenterLongitude.Value.ToString("F6", CultureInfo.InvariantCulture))
        content.AppendLine("Callsign=" & profile.CenterCallsign)
        content.AppendLine("Label=" & profile.CenterLabel)
        content.AppendLine()

        content.AppendLine("[Calibration]")
        ' The format keeps at least one decimal place and at most seven. 1197 is written as
        ' 1197.0, 0.6 stays 0.6, and 1.23456789 becomes 1.2345679.
        content.AppendLine("OriginX=" & profile.OriginX.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("OriginY=" & profile.OriginY.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("OuterRadius=" & profile.OuterRadius.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("BearingCorrectionDegrees=" & profile.BearingCorrectionDegrees.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("DistanceScaleCorrection=" & profile.DistanceScaleCorrection.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("DistanceExponent=" & profile.DistanceExponent.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine("MaximumGreatCircleMiles=" & profile.MaximumGreatCircleMiles.ToString("0.0######", CultureInfo.InvariantCulture))
        content.AppendLine()

        content.AppendLine("[Image]")
        content.AppendLine("Width=" & profile.ImageWidth.ToString(CultureInfo.InvariantCulture))
        content.AppendLine("Height=" & profile.ImageHeight.ToString(CultureInfo.InvariantCulture))

        File.WriteAllText(profile.ProfileFilePath, content.ToString())

    End Sub

    ''' <summary>
    ''' Rejects a profile that is missing its identity, image or center, or that has a non-positive
    ''' size, radius, distance limit or distance factor, or an origin outside the image.
    ''' BearingCorrectionDegrees may take any value. The origin must satisfy 0 &lt;= OriginX &lt;
    ''' Width and 0 &lt;= OriginY &lt; Height, so 1197 and 1242 pass for 2400 x 2400 but 2400 does
    ''' not.
    ''' </summary>
    Private Shared Sub ValidateProfile(ByVal profile As MapProfile)

        If profile Is Nothing Then
            Throw New ApplicationException("The map profile is empty.")
        End If

        If String.IsNullOrEmpty(profile.ProfileId) Then
            Throw New ApplicationException("ProfileId is required.")
        End If

        ' An empty DisplayName is filled from ProfileId rather than rejected; TryLoadProfile has
        ' already done the same before calling here.
        If String.IsNullOrEmpty(profile.DisplayName) Then
            profile.DisplayName = profile.ProfileId
        End If

        If String.IsNullOrEmpty(profile.ImagePath) Then
            Throw New ApplicationException("ImageFile is required.")
        End If

        If Not File.Exists(profile.ImagePath) Then
            Throw New FileNotFoundException("The profile image was not found.", profile.ImagePath)
        End If

        If Not profile.CenterLatitude.HasValue OrElse Not profile.CenterLongitude.HasValue Then
            Throw New ApplicationException("The profile center coordinates could not be resolved.")
        End If

        If profile.ImageWidth <= 0 OrElse profile.ImageHeight <= 0 Then
            Throw New ApplicationException("Image Width and Height must be greater than zero.")
        End If

        If profile.OuterRadius <= 0.0F Then
            Throw New ApplicationException("OuterRadius must be greater than zero.")
        End If

        If profile.MaximumGreatCircleMiles <= 0.0 Then
            Throw New ApplicationException("MaximumGreatCircleMiles must be greater than zero.")
        End If

        If profile.DistanceScaleCorrection <= 0.0 Then
            Throw New ApplicationException("DistanceScaleCorrection must be greater than zero.")
        End If

        If profile.DistanceExponent <= 0.0 Then
            Throw New ApplicationException("DistanceExponent must be greater than zero.")
        End If

        If profile.OriginX < 0.0F OrElse profile.OriginX >= profile.ImageWidth OrElse
           profile.OriginY < 0.0F OrElse profile.OriginY >= profile.ImageHeight Then

            Throw New ApplicationException("OriginX and OriginY must fall inside the declared image dimensions.")

        End If

        ' The actual image is opened last, after the cheaper checks.
        ValidateActualImageDimensions(profile)

    End Sub

    ''' <summary>
    ''' Opens the image read-only with shared read access, compares its pixel size with the declared
    ''' size, and disposes it before returning, so the PNG is not left locked. An image that cannot
    ''' be read throws, and TryLoadProfile reports that as a load failure.
    ''' </summary>
    Private Shared Sub ValidateActualImageDimensions(ByVal profile As MapProfile)

        Using imageStream As New FileStream(profile.ImagePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using mapImage As Image = Image.FromStream(imageStream)

                If mapImage.Width <> profile.ImageWidth OrElse mapImage.Height <> profile.ImageHeight Then
                    Throw New ApplicationException(
                        String.Format(CultureInfo.InvariantCulture,
                        "Image dimensions are {0} x {1}, but the profile declares {2} x {3}.",
                        mapImage.Width,
                        mapImage.Height,
                        profile.ImageWidth,
                        profile.ImageHeight))
                End If

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Accepts only integer text in the invariant culture. 2400 passes, while 2400.0 or a blank
    ''' value throws with the section and key in the message.
    ''' </summary>
    Private Shared Function GetRequiredInteger(ByVal ini As IniFile, ByVal section As String, ByVal name As String) As Integer

        Dim value As String = ini.GetString(section, name, String.Empty).Trim()
        Dim result As Integer

        If value.Length = 0 OrElse Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Throw New ApplicationException(section & "." & name & " must be a valid integer.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' NumberStyles.Float allows a sign, a decimal point and an exponent but no thousands
    ''' separator, so 1.05e3 parses as 1050 while 1,050 is rejected.
    ''' </summary>
    Private Shared Function GetRequiredSingle(ByVal ini As IniFile, ByVal section As String, ByVal name As String) As Single

        Dim value As String = ini.GetString(section, name, String.Empty).Trim()
        Dim result As Single

        If value.Length = 0 OrElse Not Single.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Throw New ApplicationException(section & "." & name & " must be a valid number.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Same rules as GetRequiredSingle, at Double precision; used for the correction factors, the
    ''' exponent and the distance limit.
    ''' </summary>
    Private Shared Function GetRequiredDouble(ByVal ini As IniFile, ByVal section As String, ByVal name As String) As Double

        Dim value As String = ini.GetString(section, name, String.Empty).Trim()
        Dim result As Double

        If value.Length = 0 OrElse Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Throw New ApplicationException(section & "." & name & " must be a valid number.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Tells blank from bad input: a blank or missing key returns Nothing so the caller can fall
    ''' back, while text that does not parse throws.
    ''' </summary>
    Private Shared Function GetOptionalDouble(ByVal ini As IniFile,
                                              ByVal section As String,
                                              ByVal name As String) As Nullable(Of Double)

        Dim value As String = ini.GetString(section, name, String.Empty).Trim()
        Dim result As Double

        If value.Length = 0 Then
            Return Nothing
        End If

        If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Throw New ApplicationException(section & "." & name & " must be blank or a valid number.")
        End If

        Return result

    End Function

End Class
