' Holds one shared color palette and font factories, plus Style* routines that apply them to
' WinForms buttons, group boxes and text boxes. Forms call these helpers after their controls
' exist, so each control type gets the same look without setting properties in the designer. Each
' factory call creates a new Font object.
Imports System.Drawing
Imports System.Windows.Forms

Public Module LANMEVANHouseStyle

    Public ReadOnly Navy As Color = Color.FromArgb(3, 31, 62)
    Public ReadOnly PanelBlue As Color = Color.FromArgb(4, 38, 73)
    Public ReadOnly Gold As Color = Color.Gold
    Public ReadOnly BorderGray As Color = Color.FromArgb(175, 190, 205)
    Public ReadOnly StatusGreen As Color = Color.FromArgb(95, 255, 130)
    Public ReadOnly DisabledBlueGray As Color = Color.FromArgb(75, 88, 102)

    Public Function CreateNormalFont(Optional pointSize As Single = 9.0F) As Font
        Return New Font("Segoe UI", pointSize, FontStyle.Regular)
    End Function

    Public Function CreateLabelFont(Optional pointSize As Single = 9.0F) As Font
        Return New Font("Segoe UI", pointSize, FontStyle.Bold)
    End Function

    Public Function CreateLogFont(Optional pointSize As Single = 9.0F) As Font
        Return New Font("Consolas", pointSize, FontStyle.Regular)
    End Function

    ''' <summary>
    ''' FlatStyle.Flat must be set for the FlatAppearance border and hover or press colors to affect
    ''' the button's drawing.
    ''' </summary>
    Public Sub StyleButton(ByVal targetButton As Button)

        With targetButton

            .FlatStyle = FlatStyle.Flat

            .FlatAppearance.BorderSize = 1
            .FlatAppearance.BorderColor = Gold

            .FlatAppearance.MouseOverBackColor = Color.FromArgb(12, 55, 96)

            .FlatAppearance.MouseDownBackColor = Color.FromArgb(2, 23, 45)

            .BackColor = PanelBlue

            .ForeColor = Color.White

            .Font = CreateLabelFont(9.5F)

            ' With this left True, the visual-style renderer can draw over the PanelBlue
            ' background, so the button would not show the palette.
            .UseVisualStyleBackColor = False

            .Cursor = Cursors.Hand

        End With

    End Sub

    Public Sub StyleGroupBox(ByVal targetGroup As GroupBox)

        targetGroup.BackColor = Navy
        targetGroup.ForeColor = Gold
        targetGroup.Font = CreateLabelFont(10.0F)

    End Sub

    ''' <summary>
    ''' Read-only text boxes get a black background with a monospaced bold font when technical is
    ''' True, and white with a bold sans font otherwise. Both use a larger font than the 9-point
    ''' defaults of the factories above.
    ''' </summary>
    Public Sub StyleReadOnlyField(ByVal targetTextBox As TextBox, Optional ByVal technical As Boolean = False)

        targetTextBox.ReadOnly = True

        targetTextBox.BorderStyle = BorderStyle.FixedSingle

        If technical Then

            targetTextBox.BackColor = Color.Black
            targetTextBox.ForeColor = Color.White
            targetTextBox.Font = New Font("Consolas", 12.0F, FontStyle.Bold)

        Else

            targetTextBox.BackColor = Color.White
            targetTextBox.ForeColor = Color.Black
            targetTextBox.Font = New Font("Segoe UI", 11.5F, FontStyle.Bold)

        End If

    End Sub

    ''' <summary>
    ''' Editable fields use the same white and 11.5-point size as non-technical read-only fields,
    ''' but with a regular weight, so the bold weight is what marks a field as read-only.
    ''' </summary>
    Public Sub StyleInputField(ByVal targetTextBox As TextBox)

        targetTextBox.BackColor = Color.White
        targetTextBox.ForeColor = Color.Black

        targetTextBox.BorderStyle = BorderStyle.FixedSingle

        targetTextBox.Font = New Font("Segoe UI", 11.5F, FontStyle.Regular)

    End Sub

End Module
