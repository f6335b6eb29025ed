''' <summary>
''' The About box opened from the menu: the sample's name, version and copyright year.
''' </summary>
Public Class AboutForm
    Inherits Form

    ''' <summary>
    ''' The label and button are built in code and added to this form's own Controls collection, so
    ''' they are disposed along with the form.
    ''' </summary>
    Public Sub New()
        Dim text As New Label()
        text.Location = New System.Drawing.Point(12, 12)
        text.Size = New System.Drawing.Size(300, 60)
        text.Text = "Auto-print VB.NET Sample" & vbLf & "Version " & Form1.VERSION_STR & vbLf & "Copyright © " & Form1.COPYYEAR

        Dim ok As New Button()
        ok.Text = "OK"
        ' Clicking OK sets the form's DialogResult to OK, which closes the box when it is shown
        ' modally.
        ok.DialogResult = DialogResult.OK
        ok.Location = New System.Drawing.Point(237, 80)

        Me.Text = "About Auto-print VB.NET Sample"
        ClientSize = New System.Drawing.Size(324, 115)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' With AcceptButton set, pressing Enter has the same effect as clicking OK.
        AcceptButton = ok
        Controls.Add(text)
        Controls.Add(ok)
    End Sub
End Class
