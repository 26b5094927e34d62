Imports GarveDex

Public Class ViewCommandTests

    <Fact>
    Public Sub ToggleBg_turns_white_black_and_any_other_colour_white()
        Dim app = NewApp(New Document())
        Assert.Equal(Result.Succeeded, Run(New CmdToggleBg(), app).Result)
        Dim bg = app.Application.BackgroundColor
        Assert.Equal({0, 0, 0}, {CInt(bg.Red), CInt(bg.Green), CInt(bg.Blue)})

        app.Application.BackgroundColor = New Color(30, 30, 30)
        Run(New CmdToggleBg(), app)
        bg = app.Application.BackgroundColor
        Assert.Equal({255, 255, 255}, {CInt(bg.Red), CInt(bg.Green), CInt(bg.Blue)})
    End Sub

End Class
