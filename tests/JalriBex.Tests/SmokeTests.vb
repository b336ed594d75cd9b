Public Class SmokeTests
    <Fact>
    Public Sub Loads()
        Assert.Equal(101, JalriBex.ModuleWizard.IDD_WELCOME)
    End Sub
End Class
