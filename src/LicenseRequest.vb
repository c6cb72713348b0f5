' Collects a license request on a form and turns it into a prefilled mail message. Four product
' checkboxes feed CheckProducts, which keeps the standard and pro variants of each product line
' mutually exclusive, and three radio buttons pick the user tier. Compose reads both groups,
' builds a mailto link, hands it to the shell and closes the form. Text comparison here is
' case-insensitive.
Option Compare Text

Public Class LicenseRequest
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnCompose_Click(sender As Object, e As EventArgs) Handles btnCompose.Click
        Dim products As String = ""
        Dim clients As String = ""
        If chkUCExportWork.Checked Then
            products = "UC Export Work Standard"
        End If
        If chkUCExportWorkPro.Checked Then
            products = "UC Export Work Pro"
        End If
        ' Import entries are comma-joined after any export entry, so export pro plus import
        ' standard gives two names separated by ", ".
        If chkGarvoTraWork.Checked Then
            If products = "" Then
                products = "UC Import Work Standard"
            Else
                products &= ", UC Import Work Standard"
            End If
        End If
        If chkGarvoTraWorkPro.Checked Then
            If products = "" Then
                products = "UC Import Work Pro"
            Else
                products &= ", UC Import Work Pro"
            End If
        End If
        ' If no option is checked, the Licenses line stays empty.
        If rb10.Checked Then
            clients = "Up to 10 users"
        End If
        If rb100.Checked Then
            clients = "Up to 100 users"
        End If
        If rbUnlimited.Checked Then
            clients = "Unlimited users"
        End If
        ' %0D%0A is an encoded CR LF, which puts each field on its own body line; field text goes
        ' in as typed.
        Dim uri As String = String.Format("mailto:{0}?subject=CyneRo Work licensing request&body={1}", "licensing@vendor.example", "License requested by: " + txtName.Text + "%0D%0ACompany: " + txtCompany.Text + "%0D%0ADomain: " + lblDomain.Text + "%0D%0AProducts: " + products + "%0D%0ALicenses: " + clients)
        ' The link is opened by the system's default mail handler.
        Process.Start(uri)

        Me.Close()
    End Sub
    ''' <summary>
    ''' Pairs are found by the checkbox caption, so changing a caption breaks the pairing.
    ''' Unchecking the partner fires its own CheckedChanged, which does nothing because that box is
    ''' then unchecked.
    ''' </summary>
    Private Sub CheckProducts(changed As CheckBox)
        Select Case changed.Text.ToLower
            Case "uc export work pro"
                If changed.Checked Then
                    chkUCExportWork.Checked = False
                End If
            Case "uc export work standard"
                If changed.Checked Then
                    chkUCExportWorkPro.Checked = False
                End If
            Case "uc import work pro"
                If changed.Checked Then
                    chkGarvoTraWork.Checked = False
                End If
            Case "uc import work standard"
                If changed.Checked Then
                    chkGarvoTraWorkPro.Checked = False
                End If
        End Select
    End Sub

    Private Sub chkGarvoTraWorkPro_CheckedChanged(sender As Object, e As EventArgs) Handles chkGarvoTraWorkPro.CheckedChanged
        CheckProducts(sender)
    End Sub

    Private Sub chkGarvoTraWork_CheckedChanged(sender As Object, e As EventArgs) Handles chkGarvoTraWork.CheckedChanged
        CheckProducts(sender)
    End Sub

    Private Sub chkUCExportWorkPro_CheckedChanged(sender As Object, e As EventArgs) Handles chkUCExportWorkPro.CheckedChanged
        CheckProducts(sender)
    End Sub

    Private Sub chkUCExportWork_CheckedChanged(sender As Object, e As EventArgs) Handles chkUCExportWork.CheckedChanged
        CheckProducts(sender)
    End Sub
End Class
