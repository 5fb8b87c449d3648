' A WPF settings dialog that fills its fields from clsSettings on load and writes them back only
' when OK passes validation. Checking chkUseJolie enables the IP address, port and local-IP
' controls only if clsJolie.Ping succeeds; otherwise the box unchecks itself. Unchecking it greys
' out and disables those controls. OK (when valid) sets DialogResult to True, and Cancel sets it
' to False.
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Media

Public Class winSettings

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim lst As New List(Of String)
            Dim ip As System.Net.IPAddress = Nothing
            Dim port As Integer

            If Not System.Net.IPAddress.TryParse(txtIpAddress.Text, ip) Then
                lst.Add("Invalid IP Address")
            End If
            ' The port must parse as an integer from 1 to IPEndPoint.MaxPort (65535), so "0" and
            ' "70000" are rejected and "80" is accepted.
            If Not Integer.TryParse(txtPortNum.Text, port) OrElse port < 1 OrElse port > IPEndPoint.MaxPort Then

                lst.Add($"Port number must be a whole number from 1 to {IPEndPoint.MaxPort}")
            End If

            ' Settings are saved only when both checks pass; otherwise every error is joined into
            ' a single message.
            If lst.Count = 0 Then
                clsSettings.IpAddress = txtIpAddress.Text
                clsSettings.PortNum = port
                clsSettings.UseHttpJolie = CBool(chkUseJolie.IsChecked)
                clsSettings.UseLocalIP = CBool(chkUseLocalIP.IsChecked)
                clsSettings.GoToPerson = CBool(chkGoToPerson.IsChecked)
                Me.DialogResult = True
            Else
                MessageBox.Show($"Error: {String.Join(", ", lst)}")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub chkUseJolie_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Checked
        Try
            ' Ping returning version 0.0 is treated as failure.
            If clsJolie.Ping() <> New Version(0, 0) Then
                Me.tbIpAddress.Foreground = Brushes.Black
                Me.tbPortNum.Foreground = Brushes.Black

                txtIpAddress.IsEnabled = True
                txtPortNum.IsEnabled = True
                chkUseLocalIP.IsEnabled = True
            Else
                MessageBox.Show("HTTPJolie cannot be enabled")
                ' Setting this to False raises the Unchecked handler, which disables the address
                ' fields again.
                chkUseJolie.IsChecked = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub chkUseJolie_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Unchecked
        Try
            Me.tbIpAddress.Foreground = Brushes.Gray
            Me.tbPortNum.Foreground = Brushes.Gray

            txtIpAddress.IsEnabled = False
            txtPortNum.IsEnabled = False
            chkUseLocalIP.IsEnabled = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Setting this to True raises the Checked handler, so opening the dialog with
            ' HTTPJolie enabled pings it.
            chkUseJolie.IsChecked = clsSettings.UseHttpJolie
            chkUseLocalIP.IsChecked = clsSettings.UseLocalIP

            txtIpAddress.Text = clsSettings.IpAddress
            txtPortNum.Text = clsSettings.PortNum

            ' When local IP is on, the detected address replaces the stored one.
            If chkUseLocalIP.IsChecked Then
                txtIpAddress.Text = GetIpAddress()
            End If
            chkGoToPerson.IsChecked = clsSettings.GoToPerson

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub chkUseLocalIP_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseLocalIP.Checked
        txtIpAddress.Text = GetIpAddress()
    End Sub

    Private Shared Function GetIpAddress() As String
        Dim ipAddress As String = String.Empty

        Try
            Dim host = Dns.GetHostAddresses(Dns.GetHostName())

            ' The last IPv4 address found wins, and an empty string is returned if there is none
            ' or the lookup fails.
            For Each ip As IPAddress In host
                If (ip.AddressFamily = AddressFamily.InterNetwork) Then
                    ipAddress = ip.ToString()
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ipAddress
    End Function
End Class
