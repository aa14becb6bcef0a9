' Two-button dialog that reports the chosen store through its result: Yes means main memory and No
' means SD card.
Option Strict Off
Option Explicit On

Public Class selectStore

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' A button with a DialogResult closes a modal form with that result, so the click handlers
        ' repeat this.
        btnMainMemory.DialogResult = DialogResult.Yes
        btnSDCard.DialogResult = DialogResult.No
    End Sub

    Private Sub btnSDCard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSDCard.Click
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    Private Sub btnMainMemory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMainMemory.Click
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub
End Class
