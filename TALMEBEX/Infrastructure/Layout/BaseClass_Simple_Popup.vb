Namespace TALMEBEX.Infrastructure.Layout

    ''' <summary>
    ''' Base of the small pop-up windows: a status bar label along the bottom for messages, and
    ''' the labels showing when and by whom the record was last modified (the pop-up places them).
    ''' </summary>
    Public Class BaseClass_Simple_Popup
        Inherits Form

        Protected WithEvents lblBaseStatus As Label
        Protected WithEvents lblModifiedDate As Label
        Protected WithEvents lblModifiedUser As Label

        Public Sub New()
            SuspendLayout()
            lblBaseStatus = New Label() With {.Name = "lblBaseStatus", .Dock = DockStyle.Bottom, .Height = 20, .BorderStyle = BorderStyle.Fixed3D,
                                              .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.DarkRed, .UseMnemonic = False}
            lblModifiedUser = New Label() With {.Name = "lblModifiedUser", .Location = New Point(12, 220), .Size = New Size(300, 14)}
            lblModifiedDate = New Label() With {.Name = "lblModifiedDate", .Location = New Point(320, 220), .Size = New Size(110, 14), .TextAlign = ContentAlignment.TopRight}
            Controls.AddRange(New System.Windows.Forms.Control() {lblBaseStatus, lblModifiedUser, lblModifiedDate})
            ResumeLayout(False)
        End Sub

    End Class

End Namespace
