Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions

Partial Public Class frmInvoiceMail

    ''' <summary>
    ''' Sends one 32-byte ping with a 1000 ms timeout. Any exception, such as a failed name lookup,
    ''' returns False instead of propagating.
    ''' </summary>
    Function CheckInternetPing() As Boolean
        Try
            Dim pinger As New Ping
            Dim host As String = "google.com"
            Dim buffer(31) As Byte
            Dim timeout As Integer = 1000
            Dim pingOptions As New PingOptions
            Dim reply As PingReply = pinger.Send(host, timeout, buffer, pingOptions)
            Return (reply.Status = IPStatus.Success)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Function ValidateEmailAddress(emailaddress As String) As Boolean
        Try
            ' The whole text is one address, or a list of them split by ',' or ';' (the form the
            ' callers pass), with nothing else around them.
            Dim lAddress As String = "\w+([.+-]\w+)*@\w+([.-]\w+)*\.[a-zA-Z]{2,}"
            Dim objEmailPattern As Regex = New Regex("^" & lAddress & "([;,]" & lAddress & ")*[;,]?$")
            If objEmailPattern.IsMatch(emailaddress) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
