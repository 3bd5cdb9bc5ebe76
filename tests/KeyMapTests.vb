''' <summary>
''' Key maps and media keys.
''' </summary>
Public Class KeyMapTests

    <Fact>
    Public Sub MapsButtonsToKeysByButtonAndByName()
        ' The defaults map A to Enter and B to Space.
        Dim player As PlayerKeyDictionary = PlayerKeyDictionary.GetDefaults
        Assert.Equal(Keys.Enter, player.GetAssociatedKey(JoystickButton.A))
        ' Looking up by the string "B" finds the same entry as the JoystickButton value of that
        ' name.
        Assert.Equal(Keys.Space, player.GetAssociatedKey("B"))
        player.SetKey(JoystickButton.Shake, Keys.F5)
        ' SetKey replaces the mapping, and the lookup by name sees the new key.
        Assert.Equal(Keys.F5, player.GetAssociatedKey("Shake"))
        ' A name that matches no button throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() player.GetAssociatedKey("Jump"))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsKeyMaps()
        ' The ID 2 given here is checked later against the PlayersKeys key 2.
        Dim second As New PlayerKeyDictionary(2)
        second.SetKey(JoystickButton.Tilt_Left, Keys.Left)
        Dim game As New ProcessKeyMap("Racer", "racer", "C:\Games\racer.exe")
        game.PlayersKeys.Add(1, PlayerKeyDictionary.GetDefaults)
        game.PlayersKeys.Add(2, second)
        ' A temporary file, deleted in Finally even when an assertion fails.
        Dim file As String = IO.Path.GetTempFileName
        Try
            ProcessKeyMap.SaveListToFile(file, New Dictionary(Of String, ProcessKeyMap) From {{"racer", game}})
            Dim loaded As ProcessKeyMap = ProcessKeyMap.LoadListFromFile(file)("racer")
            Assert.Equal("Racer racer C:\Games\racer.exe", String.Join(" ", loaded.Name, loaded.ProcessName, loaded.GamePath))
            ' The loaded map has the same player IDs as the saved one.
            Assert.Equal(game.PlayersKeys.Keys, loaded.PlayersKeys.Keys)
            For Each player In game.PlayersKeys
                Assert.Equal(player.Key, loaded.PlayersKeys(player.Key).ID)
                ' Each player's ID and full key list must survive the round trip through the file.
                Assert.Equal(player.Value.GetKeys, loaded.PlayersKeys(player.Key).GetKeys)
            Next
            ' A second Keys element for one player makes the load throw.
            IO.File.WriteAllText(file, "<KeyMaps><Keymap process=""racer""><Keys/><Keys/></Keymap></KeyMaps>")
            ' The duplicate is written over the file that was saved above, and loading it must
            ' fail.
            Assert.Throws(Of ArgumentException)(Function() ProcessKeyMap.LoadListFromFile(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub MapsMediaControlsToMediaKeys()
        ' Each media control maps to its own media key.
        Assert.Equal(Keys.MediaPreviousTrack, MediaControl.GetAssociatedControlKey(MediaControls.MediaPrevious))
        Assert.Equal(Keys.MediaNextTrack, MediaControl.GetAssociatedControlKey(MediaControls.MediaNext))
        Assert.Equal(Keys.MediaPlayPause, MediaControl.GetAssociatedControlKey(MediaControls.MediaPlay))
    End Sub
End Class
