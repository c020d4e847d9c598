''' <summary>The jobs of the main window started with no argument.</summary>
Public Class WindowTests
    <Fact>
    Public Sub MainWindowOpensAndConnectAsksForTheLogin()
        Dim env As New Env
        Dim driver As New Driver
        Dim loginTitle As String = Nothing
        driver.OnForm(Of FormMain)(Sub(main)
                                       Assert.Equal("SQL Server Backup Configuration", main.Text)
                                       Assert.Equal(12, main.ImageList1.Images.Count)
                                       Assert.Equal("restore.jpg", main.ImageList1.Images.Keys(11))
                                       Assert.False(main.buttonMBackup.Enabled)
                                       Assert.True(main.ButtonSourceConnect.Enabled)
                                       main.ButtonSourceConnect.PerformClick()
                                       Assert.Equal("Connect", main.ButtonSourceConnect.Text)
                                       main.Close()
                                   End Sub)
        driver.OnForm(Of LoginForm)(Sub(login)
                                        loginTitle = login.Text
                                        login.Cancel.PerformClick()
                                    End Sub)
        Env.Start(driver)
        Assert.Equal("Source SQL Server Authentication", loginTitle)
    End Sub
End Class
