<Collection("Program"), CloseForms>
Public Class StartTests
    Private ReadOnly _program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        _program = program
    End Sub

    <Fact>
    Public Sub Start_ShowsConfigurationCheckThenTrayAndListens()
        ' The registry values that aafKonfiguracjaPoprawna reads are absent on a new machine.
        Assert.True(_program.KonfiguracjaDialogShown)
        Assert.NotNull(aapAplikacja.aapTray)
        Assert.NotNull(aapAplikacja.aapOknoGlowne)
        Assert.False(aapAplikacja.aapOknoGlowne.Visible)
        Assert.True(ProgramFixture.PortOpen())
    End Sub
End Class
