' Fills the About dialog with the app version and the license details held by the running App, all
' shown in UTC. The status compares the current UTC time with the expiry and with a grace end 7
' days later, the same window App uses to accept a license. Placeholder values stay when no
' license is loaded, and a failure while reading it changes only the status.
Option Strict On
Option Explicit On

Imports System.Windows

''' <summary>
''' Interaction logic for AboutWindow.xaml
''' </summary>
Public Partial Class AboutWindow
    Inherits Window

    Private ReadOnly _vm As New AboutViewModel()

    Public Sub New()
        InitializeComponent()

        _vm.AppVersion = AppInfo.GetAppVersionString()

        ' Default license text
        _vm.LicenseUser = "(unlicensed)"
        _vm.LicenseOrganisation = "-"
        _vm.LicenseIssued = "-"
        _vm.LicenseExpires = "-"
        _vm.LicenseGrace = "-"
        _vm.LicenseStatus = "Not licensed"

        Try
            ' If the running application is not App, both values are Nothing and the placeholders
            ' stay.
            Dim app = TryCast(Application.Current, App)
            Dim lic = app?.CurrentLicense

            If lic IsNot Nothing Then
                Dim issuedLocal = lic.IssuedUtc.ToUniversalTime()
                Dim expiresLocal = lic.ExpiresUtc.ToUniversalTime()
                Dim graceLocal = expiresLocal.AddDays(7)
                Dim nowUtc = DateTime.UtcNow

                _vm.LicenseUser = lic.LicenseUser
                _vm.LicenseOrganisation = lic.Organisation
                _vm.LicenseIssued = issuedLocal.ToString("dd-MMM-yyyy HH:mm") & " UTC"
                _vm.LicenseExpires = expiresLocal.ToString("dd-MMM-yyyy HH:mm") & " UTC"
                _vm.LicenseGrace = graceLocal.ToString("dd-MMM-yyyy HH:mm") & " UTC"

                ' Example: with expiry at noon on day 1, the status is 'Valid' until then,
                ' 'Expired (grace active)' until noon on day 8, and 'Expired' after that.
                If nowUtc <= expiresLocal Then
                    _vm.LicenseStatus = "Valid"

                ElseIf nowUtc <= graceLocal Then
                    _vm.LicenseStatus = "Expired (grace active)"

                Else
                    _vm.LicenseStatus = "Expired"
                End If
            End If

        Catch ex As Exception
            _vm.LicenseStatus = "License info unavailable"
        End Try

        ' Assigned after every value is set, so bindings read the final text.
        Me.DataContext = _vm
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub Email_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Try
            ' UseShellExecute hands the link to the system's handler for its scheme.
            Dim psi As New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Couldn't open mail client.", "Email", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        e.Handled = True
    End Sub
End Class
