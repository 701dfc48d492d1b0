' Stand-in for the maker's About window: a plain WPF window showing what it is given.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class WndAbout
    Inherits Window

    Public Sub New(title As String, version As String, compiledDate As Date, logo As ImageSource, licenseManager As LicenseManager, additionalInfo As String)
        Me.Title = title
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize

        Dim panel As New StackPanel With {.Margin = New Thickness(15)}
        If logo IsNot Nothing Then panel.Children.Add(New Image With {.Source = logo, .Height = 64})
        panel.Children.Add(New TextBlock With {.Text = title, .FontWeight = FontWeights.Bold})
        panel.Children.Add(New TextBlock With {.Text = $"Version {version} ({compiledDate:yyyy-MM-dd})"})
        panel.Children.Add(New TextBlock With {.Text = $"{licenseManager.ProductName} {licenseManager.ProductVersion}"})
        If Not String.IsNullOrEmpty(additionalInfo) Then panel.Children.Add(New TextBlock With {.Text = additionalInfo})
        Content = panel
    End Sub
End Class
