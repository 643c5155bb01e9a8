' This form collects a SQL login, encrypts the user ID and password with Encrypt, and writes them
' as two lines to ServerDetail.txt beside the executable, which CheckServerDetail later reads
' back. Cancel closes the whole application.
Imports System.IO

Public Class ServerDetails
    Dim UserID As String = ""
    ''' <summary>
    ''' This stays "" when no password is entered, so the second line is written empty.
    ''' </summary>
    Dim UPass As String = ""

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim SerDetail As New List(Of String)

        ' A user ID is required, and the password must match its confirmation; both may be blank.
        If txtUserID.Text.Trim <> "" And txtPassword.Text.Trim = txtConfirmPas.Text.Trim Then
            Try
                UserID = Encrypt(txtUserID.Text.Trim)
                If txtPassword.Text.Trim <> "" Then
                    UPass = Encrypt(txtPassword.Text.Trim)
                End If
                SerDetail.Add(UserID)
                SerDetail.Add(UPass)
                ' WriteAllLines replaces any existing file.
                File.WriteAllLines(Application.StartupPath + "\ServerDetail.txt", SerDetail.ToArray)
                MessageBox.Show("Server Details Save Successfully.", "DorreTra")
                Me.Close()
            Catch ex As Exception
                MessageBox.Show("Something went wrong." & vbNewLine & "Contact to Administrator.", "DorreTra")
            End Try
        Else
            ' This tells a password mismatch apart from a missing user ID.
            If txtPassword.Text.Trim <> txtConfirmPas.Text.Trim Then
                MessageBox.Show("Confirm Password Not Match.")
                txtConfirmPas.Text = ""
                txtPassword.Text = ""
                txtPassword.Focus()
            Else
                MessageBox.Show("Please Enter Server Details.", "DorreTra")
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Application.Exit()

    End Sub

    Private Sub ServerDetails_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = frmInvoiceMail.gAppName + " -Server Detail"
    End Sub
End Class
