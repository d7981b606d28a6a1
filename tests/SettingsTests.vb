''' <summary>
''' Jobs 13 and 14: old backups and keyboard shortcuts.
''' </summary>
Public Class SettingsTests

    Private Shared Function TempFolder() As String
        ' GetRandomFileName gives a fresh name, so each test works in an empty folder of its own.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub OldBackupsAreCountedAndDeleted()
        Dim root As String = TempFolder()
        Dim old As String = Directory.CreateDirectory(Path.Combine(root, "old")).FullName
        Directory.CreateDirectory(Path.Combine(root, "new"))
        ' Only "old" is backdated; mid-afternoon eight days back is past a seven-day limit but not
        ' past an eight-day one, as the next two asserts require.
        Directory.SetLastWriteTime(old, Today.AddDays(-8).AddHours(15))
        Dim ctl As New InteropConvert()

        Assert.Equal(1, ctl.CheckOldBackups(root, 7))
        Assert.Equal(0, ctl.CheckOldBackups(root, 8))
        ctl.DeleteOldBackups(root, 7)
        ' Deletion is polled for up to five seconds (50 × 100 ms), so DeleteOldBackups may finish
        ' removing the folder after it returns.
        For i As Integer = 1 To 50
            If Not Directory.Exists(old) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.False(Directory.Exists(old))
        Assert.True(Directory.Exists(Path.Combine(root, "new")))
        ' A root that does not exist counts as zero old backups instead of throwing.
        Assert.Equal(0, ctl.CheckOldBackups(Path.Combine(root, "missing"), 7))
    End Sub

    ''' <summary>
    ''' A control whose shortcut file lives in a new application data folder of its own.
    ''' </summary>
    Private Shared Function ControlWithNewShortcutFile(ByRef folder As String) As InteropConvert
        Dim config As String = TempFolder()
        ' On Unix, .NET takes the application data folder from XDG_CONFIG_HOME, so a new temp
        ' folder here gives each control a shortcut file of its own.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        folder = Directory.CreateDirectory(Path.Combine(config, "SolleLin", "Spot")).FullName
        Return New InteropConvert()
    End Function

    <Fact>
    Public Sub ANewShortcutFileHoldsTheDefaultsAndMapsKeysOnceAssigned()
        Dim folder As String = Nothing
        Dim ctl As InteropConvert = ControlWithNewShortcutFile(folder)
        ' No shortcut file exists yet, so InitShortcutFile has to create shortcuts.xml holding the
        ' default list.
        ctl.InitShortcutFile()
        Assert.True(IO.File.Exists(Path.Combine(folder, "shortcuts.xml")))

        Dim save As Integer = ctl.IndexFromAction("File.Save")
        Assert.Equal("File.Save", ctl.ShortCutAction(save))
        Assert.Equal("Ctrl+S", ctl.ShortCutAsString(save))
        Assert.Equal("Ctrl+Shift+F11", ctl.ShortCutAsString(ctl.IndexFromAction("In Time.Lock In Time to Previous Out Time")))
        Assert.Equal("Ctrl+Enter (numpad)", ctl.ShortCutAsString(ctl.IndexFromAction("In Time.Set and Lock Previous Out Time")))
        ' Action lookup is case-sensitive and gives -1 when nothing matches.
        Assert.Equal(-1, ctl.IndexFromAction("file.save"))
        Assert.False(ctl.ShortCutAssigned(save))
        ' Key code 83 is S: the default Ctrl+S is shown as text but not assigned, so no action
        ' answers to it, yet CheckForDuplicates still reports the File.Save entry.
        Assert.Null(ctl.ShortcutGetAction(True, False, False, 83))
        Assert.Equal(save, ctl.CheckForDuplicates("Other", True, False, False, 83))
        ' The same key with other modifiers is no duplicate.
        Assert.Equal(-1, ctl.CheckForDuplicates("Other", True, True, True, 83))

        ctl.SetShortcutKey(save, True, False, False, 83, True)
        Dim count As Integer = ctl.ShortcutCount
        ctl.AddShortcutKey(True, True, True, 83, "File.Save All", True)
        ctl.SaveShortcutFile()

        Dim reopened As New InteropConvert()
        reopened.InitShortcutFile()
        ' The count grows by exactly one, so SetShortcutKey changed the existing File.Save entry
        ' in place and only AddShortcutKey added one.
        Assert.Equal(count + 1, reopened.ShortcutCount)
        Assert.Equal("File.Save", reopened.ShortcutGetAction(True, False, False, 83))
        Assert.Equal("File.Save All", reopened.ShortcutGetAction(True, True, True, 83))
    End Sub

    <Fact>
    Public Sub RestoreListUndoesTheEditsMadeSinceBackupList()
        Dim folder As String = Nothing
        Dim ctl As InteropConvert = ControlWithNewShortcutFile(folder)
        ctl.InitShortcutFile()
        Dim count As Integer = ctl.ShortcutCount
        Dim save As Integer = ctl.IndexFromAction("File.Save")

        ' BackupList takes a snapshot; RestoreList throws away both the new assignment and the
        ' added entry.
        ctl.BackupList()
        ctl.SetShortcutKey(save, True, False, False, 83, True)
        ctl.AddShortcutKey(True, True, True, 83, "File.Save All", True)
        ctl.RestoreList()

        Assert.False(ctl.ShortCutAssigned(save))
        Assert.Null(ctl.ShortcutGetAction(True, False, False, 83))
        Assert.Equal(count, ctl.ShortcutCount)
    End Sub

End Class
