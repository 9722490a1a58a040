' Holds the text the About window binds to: the app version and license details. These are plain
' auto-properties, so the window fills them all before assigning DataContext.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Public Class AboutViewModel
    Implements INotifyPropertyChanged

    Public Property AppVersion As String

    Public Property LicenseUser As String
    Public Property LicenseOrganisation As String
    Public Property LicenseIssued As String
    Public Property LicenseExpires As String
    Public Property LicenseGrace As String
    Public Property LicenseStatus As String

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged
End Class
