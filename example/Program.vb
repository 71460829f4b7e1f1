''' <summary>
''' A local game on one form: one human player at the bottom and three computer players.
''' </summary>
Module Program
    Sub Main()
        Dim form As New Form With {.Text = "DominoEngine", .Size = New Size(1000, 760)}
        Dim game As New CGame(form, CGame.GameTypes.Normal)

        With game.GameState
            .CreatePlayer("Human", CPlayer.PlayerTypes.Human)
            .CreatePlayer("Computer 1", CPlayer.PlayerTypes.Computer)
            .CreatePlayer("Computer 2", CPlayer.PlayerTypes.Computer)
            .CreatePlayer("Computer 3", CPlayer.PlayerTypes.Computer)
        End With

        AddHandler form.Shown, Sub() game.Start()
        AddHandler form.FormClosed, Sub() game.Dispose()
        Application.Run(form)
    End Sub
End Module
