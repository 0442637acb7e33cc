' Builds a fixed-size, centered, always-on-top dialog with an icon loaded from an embedded
' resource, a message label, and either an OK button or Yes and No buttons. The two shorter
' constructors chain into the four-argument one, filling in OK buttons and a resolved default icon
' name. The outcome is carried by each button's DialogResult, and the OK button also closes the
' window from its Click handler.
Imports System.IO

Friend NotInheritable Class MessageDialog

    Public Sub New(message As String, caption As String)
        Me.New(message, caption, MessageBoxButtons.OK)
    End Sub

    Public Sub New(message As String, caption As String, buttons As MessageBoxButtons)
        Me.New(message, caption, StringResolver.GetString(258561798), buttons)
    End Sub

    ''' <summary>
    ''' Layout is suspended while the controls are configured, then resumed without forcing a layout
    ''' pass. The 48-pixel icon sits at the top left, and the label starts to its right at x 64.
    ''' </summary>
    Public Sub New(message As String, caption As String, iconName As String, buttons As MessageBoxButtons)
        Dim _label As New Label
        Dim _picbox As New PictureBox
        Me.SuspendLayout()
        _picbox.Image = LoadIcon(iconName)
        _picbox.Location = New Point(8, 8)
        _picbox.Size = New Size(48, 48)
        _picbox.TabStop = False
        _label.Location = New Point(64, 24)
        _label.Size = New Size(310, 114)
        _label.Text = message

        ' Only OK and YesNo are matched, so any other MessageBoxButtons value leaves the dialog
        ' with no buttons.
        Select Case buttons
            Case MessageBoxButtons.OK
                Me.AddOkButton()
            Case MessageBoxButtons.YesNo
                Me.AddYesNoButtons()
        End Select
        Me.AutoScaleBaseSize = New Size(5, 13)
        Me.ClientSize = New Size(388, 197)
        Me.Controls.AddRange(New Control() {_label, _picbox})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = caption
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True ' places the messagebox topmost
        Me.ResumeLayout(False)
    End Sub

    Private Sub AddOkButton()
        Dim _button As New Button With {.FlatStyle = FlatStyle.System,
                             .Location = New Point(169, 162),
                             .TabIndex = 0,
                             .Text = StringResolver.GetString(258561842),
                             .DialogResult = DialogResult.OK}
        AddHandler _button.Click, AddressOf OkButton_Click
        Me.Controls.Add(_button)
        ' The single button is both the Accept and the Cancel button, so Enter and Escape both
        ' activate it.
        Me.AcceptButton = _button
        Me.CancelButton = _button

    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Yes and No sit at x 124 and 214 on either side of where OK sits at 169. No has TabIndex 0,
    ''' so it comes before Yes in tab order. Enter maps to Yes and Escape to No.
    ''' </summary>
    Private Sub AddYesNoButtons()
        Dim _buttonyes As New Button With {.FlatStyle = FlatStyle.System,
                             .Location = New Point(124, 162),
                             .TabIndex = 1,
                             .Text = StringResolver.GetString(258561853),
                             .DialogResult = DialogResult.Yes}
        Dim _buttonno As New Button With {.FlatStyle = FlatStyle.System,
                             .Location = New Point(214, 162),
                             .TabIndex = 0,
                             .Text = StringResolver.GetString(258561831),
                             .DialogResult = DialogResult.No}
        Me.Controls.AddRange(New Control() {_buttonyes, _buttonno})
        Me.AcceptButton = _buttonyes
        Me.CancelButton = _buttonno

    End Sub

    ''' <summary>
    ''' The resource name is a resolved prefix, then the icon name, then a resolved suffix. If no
    ''' such resource exists, this returns Nothing and the picture box stays empty.
    ''' </summary>
    Private Shared Function LoadIcon(iconName As String) As Bitmap
        Dim _resource As Stream = GetType(MessageDialog).Assembly.GetManifestResourceStream(StringResolver.GetString(258561838) & iconName & StringResolver.GetString(258562020))
        If Not _resource Is Nothing Then
            Return New Bitmap(_resource)
        Else
            Return Nothing
        End If
    End Function

End Class
