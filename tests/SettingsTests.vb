Imports System.Reflection
Imports UtilitiesManager

''' <summary>Settings and the automatic update check, through frmHide and frmSetting as the program joins them.</summary>
<Collection("machine")>
Public Class SettingsTests

    ''' <summary>
    ''' Reads settings.ini as lines; in these tests the first line follows CBautostart and autorun,
    ''' the second CBautoupdate and autoupdate, and the fifth is the MicroStation workspace.
    ''' </summary>
    Private Shared Function Settings() As String()
        Return File.ReadAllLines(Machine.Data & "/settings.ini")
    End Function

    <Fact>
    Sub SettingsOkWritesThemAndTheStartupShortcutAndCancelKeepsThem()
        Machine.Fresh()
        ' The three answers go, in order, to the dialogs the three "set" clicks open. Each click
        ' returns only after its dialog has closed, so the asserts after it see what OK or Cancel
        ' wrote.
        Ui.Run(Sub()
                   Dim hide As frmHide = TrayTests.Start()
                   Ui.Click(hide.ContextMenuStrip1, "set")
                   Assert.Equal({"True", "True", "True", "True", Machine.Workspace}, Settings())
                   ' Program Files is empty here, so the target keeps only its backslashed
                   ' folders. The shortcut file holds the target, the icon (target plus ",0") and
                   ' the description, one per line.
                   Assert.Equal({"\PelreRo Software\Utilities Manager\UtilitiesManager.exe",
                                 "\PelreRo Software\Utilities Manager\UtilitiesManager.exe,0",
                                 "PelreRo Utilities Manager"}, File.ReadAllLines(Machine.StartupShortcut))

                   Ui.Click(hide.ContextMenuStrip1, "set")
                   Assert.Equal({"False", "True", "True", "True", Machine.Workspace}, Settings())
                   Assert.False(File.Exists(Machine.StartupShortcut))

                   ' Cancel leaves settings.ini and autorun as the second dialog left them, though
                   ' its answer ticks autostart and unticks the automatic check.
                   Ui.Click(hide.ContextMenuStrip1, "set")
                   Assert.Equal({"False", "True", "True", "True", Machine.Workspace}, Settings())
                   Assert.False(hide.autorun)
               End Sub,
               Sub(f)
                   Dim dialog As frmSetting = f
                   Assert.True(dialog.CBautoupdate.Enabled) ' the user can tick it
                   dialog.CBautoupdate.Checked = True
                   dialog.OK_Button.PerformClick()
               End Sub,
               Sub(f)
                   Dim dialog As frmSetting = f
                   dialog.CBautostart.Checked = False
                   dialog.OK_Button.PerformClick()
               End Sub,
               Sub(f)
                   Dim dialog As frmSetting = f
                   dialog.CBautostart.Checked = True
                   dialog.CBautoupdate.Checked = False
                   dialog.Cancel_Button.PerformClick()
               End Sub)
    End Sub

    ''' <summary>Starts with the automatic check on, lets its timer fire and tells whether a balloon tip showed.</summary>
    Private Shared Function BalloonAfterTheCheck(calcOnline As String) As Boolean
        Machine.Fresh()
        ' With the second line True the automatic check is on, so updtimer starts enabled.
        File.WriteAllLines(Machine.Data & "/settings.ini", {"True", "True", "True", "True", Machine.Workspace})
        ' Locally Calc 1.0 is installed and Notes 1.0 is not, and the server always offers Notes
        ' 1.1. Only calcOnline changes the outcome: 1.1 gives a balloon, 1.0 gives none, so a
        ' newer Notes that isn't installed gives none on its own.
        Machine.Status("1000,UtilitiesManager,1.0.0,-1,0,0,Utilities Manager", "2001,Calc,1.0,-1,0,0,Calculator Tool", "2002,Notes,1.0,0,0,0,Notes Tool")
        Machine.ServeStatus("1000,UtilitiesManager,1.0.0,0,0,0,Utilities Manager", "2001,Calc," & calcOnline & ",0,0,0,Calculator Tool", "2002,Notes,1.1,0,0,0,Notes Tool")
        Dim shown As Boolean
        Ui.Run(Sub()
                   Dim hide As frmHide = TrayTests.Start()
                   AddHandler hide.NotifyIcon1.BalloonTipShown, Sub() shown = True
                   Assert.True(hide.updtimer.Enabled)
                   ' Raises the timer's Tick at once instead of waiting out its interval; the
                   ' check runs inside this call, and afterwards the timer is off.
                   GetType(Timer).GetMethod("OnTick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(hide.updtimer, {EventArgs.Empty})
                   Assert.False(hide.updtimer.Enabled)
               End Sub)
        Return shown
    End Function

    <Fact>
    Sub AutomaticCheckTellsOfANewerVersionOfAnInstalledUtility()
        Assert.True(BalloonAfterTheCheck("1.1"))
        Assert.False(BalloonAfterTheCheck("1.0"))
    End Sub
End Class
