''' <summary>
''' Saves the window bounds, a console font and both back colours, then resets them and loads the
''' user config to check that each value comes back.
''' </summary>
Public Class InterfaceTests
    <Fact>
    Public Sub SavedSettingsComeBackAtTheNextStart()
        StartWindow()
        OnWindow(Sub() MainWindow.SetBounds(40, 50, 700, 500))
        cfontError = NewCFont("Courier New", Color.Magenta.ToArgb, 14)
        ConsoleBackColor = Color.Navy
        InputBoxBackColor = Color.DarkGreen
        OnWindow(AddressOf SaveUserData)

        ' InitUserInterface and the new bounds put the defaults back, so the asserts can pass only
        ' on loaded values.
        InitUserInterface()
        OnWindow(Sub() MainWindow.SetBounds(0, 0, 300, 200))
        OnWindow(AddressOf LoadUserConfig)
        Assert.Equal(New Rectangle(40, 50, 700, 500), MainWindow.Bounds)
        Assert.Equal(Color.Magenta.ToArgb, cfontError.ArgbColor)
        Assert.Equal(14, cfontError.objFont.SizeInPoints)
        Assert.Equal(Color.Navy.ToArgb, ConsoleBackColor.ToArgb)
        Assert.Equal(Color.DarkGreen.ToArgb, InputBoxBackColor.ToArgb)
        Assert.Contains("Настройки интерфейса загружены", ConsoleText())
    End Sub
End Class
