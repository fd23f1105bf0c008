' Runs the user-facing import of a downloaded azimuthal map PNG. The user picks a file, opening in
' the user's Downloads folder if it exists. MapProfileRepository.ImportDownloadedMap then installs
' it under a Maps folder beside the executable. A name conflict is detected from the repository's
' error text; the user is asked to confirm, and the import is retried once with overwrite enabled.
' After a successful import the chosen source file is deleted, and one summary message reports the
' result. Run returns True only when a profile was imported, and in that case importedProfile
' holds it.
Imports System.IO
Imports System.Windows.Forms

Public NotInheritable Class MapImportWorkflow

    Private Sub New()
    End Sub

    Public Shared Function Run(
        ByVal owner As IWin32Window,
        ByRef importedProfile As MapProfile,
        Optional ByVal profileCallsign As String = "",
        Optional ByVal originLabel As String = "") As Boolean

        ' Cleared first, so a cancelled file dialog returns False with importedProfile set to
        ' Nothing.
        importedProfile = Nothing

        Using openDialog As New OpenFileDialog()

            openDialog.Title = "Import Azimuthal Map"
            openDialog.Filter = "Azimuthal map PNG (*.png)|*.png"
            openDialog.Multiselect = False
            openDialog.CheckFileExists = True
            openDialog.CheckPathExists = True

            Dim downloadsPath As String = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                "Downloads")

            If Directory.Exists(downloadsPath) Then

                openDialog.InitialDirectory = downloadsPath

            End If

            If openDialog.ShowDialog(owner) <> DialogResult.OK Then

                Return False

            End If

            ' The Maps folder is resolved from Application.StartupPath, not from the working
            ' directory, so it is found beside the executable however the program was launched.
            Dim mapsFolder As String = IO.Path.Combine(
                Application.StartupPath,
                "Maps")

            Dim errorMessage As String = String.Empty
            Dim overwriteExisting As Boolean = False

            If Not MapProfileRepository.ImportDownloadedMap(
                openDialog.FileName,
                mapsFolder,
                overwriteExisting,
                importedProfile,
                errorMessage,
                profileCallsign,
                originLabel) Then

                ' The conflict case is recognized only by this phrase in the repository's message,
                ' so changing that wording would turn replacement into a plain import failure.
                If errorMessage.IndexOf(
                    "already exists",
                    StringComparison.OrdinalIgnoreCase) >= 0 Then

                    ' The default button is Button2 (Cancel), so pressing Enter keeps the existing
                    ' map.
                    Dim replaceAnswer As DialogResult =
                        MessageBox.Show(
                            owner,
                            errorMessage & Environment.NewLine & Environment.NewLine &
                            "Replace the existing map and profile?",
                            "Map Already Exists",
                            MessageBoxButtons.OKCancel,
                            MessageBoxIcon.Question,
                            MessageBoxDefaultButton.Button2)

                    If replaceAnswer <> DialogResult.OK Then

                        Return False

                    End If

                    ' The retry uses the same file, folder and labels, and changes only the
                    ' overwrite flag. The message is cleared so a second failure reports its own
                    ' error.
                    overwriteExisting = True
                    errorMessage = String.Empty

                    If Not MapProfileRepository.ImportDownloadedMap(
                        openDialog.FileName,
                        mapsFolder,
                        overwriteExisting,
                        importedProfile,
                        errorMessage,
                        profileCallsign,
                        originLabel) Then

                        MessageBox.Show(
                            owner,
                            errorMessage,
                            "Map Replacement Failed",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)

                        Return False

                    End If

                Else

                    MessageBox.Show(
                        owner,
                        errorMessage,
                        "Map Import Failed",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)

                    Return False

                End If

            End If

            ' The source file is deleted only after a successful import, so a failed or cancelled
            ' import never loses the download.
            Dim downloadedFileDeleted As Boolean = False
            Dim downloadDeleteNote As String = String.Empty

            Try

                If File.Exists(openDialog.FileName) Then

                    File.Delete(openDialog.FileName)

                End If

                ' Success is measured by whether the file is gone afterwards, so a file that had
                ' already disappeared also counts as deleted.
                downloadedFileDeleted = Not File.Exists(openDialog.FileName)

            Catch ex As Exception

                downloadDeleteNote =
                    Environment.NewLine &
                    Environment.NewLine &
                    "The map was imported successfully, but the original download could not be deleted:" &
                    Environment.NewLine &
                    ex.Message

            End Try

            Dim messageText As String =
                "Map " & importedProfile.ProfileId & " was installed in its own folder under Maps and is ready to use." &
                Environment.NewLine &
                Environment.NewLine &
                "Map source: azimuthalmap.com"

            If downloadedFileDeleted Then

                messageText &=
                    Environment.NewLine &
                    Environment.NewLine &
                    "The original downloaded file was deleted."

            Else

                ' This appends the exception text when deletion threw. If no exception occurred
                ' but the file is still present, no deletion line is added.
                messageText &= downloadDeleteNote

            End If

            MessageBox.Show(
                owner,
                messageText,
                "Map Imported",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            Return True

        End Using

    End Function

End Class
