''' <summary>
''' Shows the running assembly's major.minor.build version when initialized, and closes the window
''' when OK is clicked.
''' </summary>
Public Class AboutWindow
    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        CVersion.Text = "Версия: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build
    End Sub

    Private Sub COK_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
