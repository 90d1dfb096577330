Imports AUPOptimizer

Public Class SettingsTests

    <Fact>
    Public Sub ModelerOption_IsTheRegistryValue_OrMoselWhenAbsent()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' With no ModelerOption in the registry, the property falls back to MOSEL.
        Assert.Equal("MOSEL", steam.ModelerOption)
        RegUtility.SetRegString(SteamSystem.DashRegPath, "ModelerOption", "GAMS", RegUtility.AURegHkey.AULocalMachine)
        Try
            Assert.Equal("GAMS", steam.ModelerOption)
        Finally
            ' The value is reset in Finally so that GAMS is never left behind for other tests.
            RegUtility.SetRegString(SteamSystem.DashRegPath, "ModelerOption", "", RegUtility.AURegHkey.AULocalMachine)
        End Try
    End Sub

    <Fact>
    Public Sub ShowOptSettings_LoadsTheFields_OkWritesThemEverywhere_CancelWritesNothing()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        ' Seeding HotStdby as 2.5 lets the OK pass confirm that the dialog loads its value from
        ' SpecialSettings.
        Exec("interface", "UPDATE [SpecialSettings] SET [Value]=2.5 WHERE [Param]='HotStdby'")

        ' This handler is queued for the next OptSettingsDlg that ShowOptSettings opens. It edits
        ' fields and then cancels.
        Drive(OnForm(Of OptSettingsDlg)(Sub(dialog)
                                             dialog.MaxNod = 5
                                             dialog.DoStandBy = True
                                             Click(dialog, "btnCancel")
                                         End Sub))
        plugin.ShowOptSettings()
        ' After Cancel, every setting keeps its default: 15000 nodes, no hot standby, a blank
        ' registry value, the seeded 2.5 and all flags No.
        Assert.Equal(15000, steam.MaxNumNodes)
        Assert.Null(steam.HotStandBy)
        Assert.Equal("", RegUtility.GetRegString(SteamSystem.ProfileRegPath, "UpdateFromFlowsheet", RegUtility.AURegHkey.AUCurrentUser))
        Assert.Equal({"HotStdby|2.5"}, Rows("interface", "select * from SpecialSettings"))
        Assert.All(Rows("interface", "select FlagID from OptFlags"), Sub(value) Assert.Equal("No", value))

        Dim loaded As String = Nothing
        Drive(OnForm(Of OptSettingsDlg)(Sub(dialog)
                                             ' This records the values the dialog loaded, before
                                             ' any edits, so the test can check what was read in.
                                             loaded = String.Join(",", dialog.MaxNod, dialog.CutStrat, dialog.HotStandby, dialog.DataOptionString,
                                                                  dialog.Controls.Find("chkStartStopForbidden", True)(0).Enabled)
                                             dialog.MaxNod = 200
                                             dialog.DoStartStop = True
                                             ' Ticking DoStartStop enables the
                                             ' start/stop-forbidden checkbox, which was disabled
                                             ' on load.
                                             loaded &= "," & dialog.Controls.Find("chkStartStopForbidden", True)(0).Enabled
                                             dialog.StartStopForbidden = True
                                             dialog.DoStandBy = True
                                             dialog.HotStandby = 7.5
                                             dialog.DataOptionString = "Everytime"
                                             dialog.DoErrorCheck = True
                                             Click(dialog, "btnOK")
                                         End Sub))
        plugin.ShowOptSettings()
        ' On load the dialog shows 15000 nodes, cut strategy 2, standby 2.5 from SpecialSettings,
        ' data option Once and a disabled checkbox. It then becomes enabled.
        Assert.Equal("15000,2,2.5,Once,False,True", loaded)
        Assert.Equal(200, steam.MaxNumNodes)
        ' With DoStandBy ticked, HotStandBy becomes Yes, and the 7.5 typed in the dialog replaces
        ' 2.5 in SpecialSettings.
        Assert.Equal("Yes", steam.HotStandBy)
        Assert.Equal("Everytime", RegUtility.GetRegString(SteamSystem.ProfileRegPath, "UpdateFromFlowsheet", RegUtility.AURegHkey.AUCurrentUser))
        Assert.Equal({"HotStdby|7.5"}, Rows("interface", "select * from SpecialSettings"))
        ' OK rewrites every flag row. Flags 1 and 10 are left blank, while 2 to 9 get Yes or No
        ' from the dialog's choices.
        Assert.Equal({"1|", "2|Yes", "3|Yes", "4|No", "5|No", "6|No", "7|Yes", "8|No", "9|Yes", "10|"}, Rows("interface", "select * from OptFlags order by FlagNumber"))
        ' The user registry value written by OK is cleared so later tests start blank.
        RegUtility.SetRegString(SteamSystem.ProfileRegPath, "UpdateFromFlowsheet", "", RegUtility.AURegHkey.AUCurrentUser)
    End Sub

    <Fact>
    Public Sub OptSettingsBox_LeftWithAValueOutOfItsRangeOrType_SaysSoAndKeepsTheFocus()
        Dim texts As New List(Of String)
        Dim kept As New List(Of Boolean)
        ' The helper types a value, moves focus away and records whether focus stayed, which is
        ' how a failed validation shows. It then restores the old text and leaves again, so the
        ' next case starts from a valid box.
        Dim leave = Sub(dialog As OptSettingsDlg, box As String, text As String)
                        Dim target As Control = dialog.Controls.Find(box, True)(0)
                        Dim other As Control = dialog.Controls.Find("txtReconSnapshotPath", True)(0)
                        Dim before As String = target.Text
                        target.Focus()
                        target.Text = text
                        other.Focus()
                        kept.Add(dialog.ActiveControl Is target)
                        target.Text = before
                        other.Focus()
                    End Sub
        Drive(OnForm(Of OptSettingsDlg)(Sub(dialog)
                                             ' 2000000 is above the 1000000 integer limit, 100.5
                                             ' is above 100 and "lots" is not a number. 5e12
                                             ' parses as a number, so it passes and focus moves
                                             ' on.
                                             leave(dialog, "txtMaxSol", "2000000")
                                             leave(dialog, "txtOPtCr", "100.5")
                                             leave(dialog, "txtCutOff", "lots")
                                             leave(dialog, "txtCutOff", "5e12")
                                             Click(dialog, "btnCancel")
                                         End Sub), OnMessageBox(texts), OnMessageBox(texts), OnMessageBox(texts))
        NewPlugin().ShowOptSettings()
        Assert.Equal({"Enter a integer between 0 and 1000000.", "Enter a number between 0 and 100.", "Enter a number."}, texts)
        ' Only the fourth case, 5e12, lets focus leave the box.
        Assert.Equal({True, True, True, False}, kept)
    End Sub

End Class
