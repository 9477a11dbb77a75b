''' <summary>
''' Each test calls SaveThenChange to get a saved .IEF and then puts other favorites and menu order
''' in place. It then imports that archive from the main window's button or from the command line.
''' The tests expect answering Return to leave the favorites and registry unchanged, and "y" to
''' bring back exactly what AssertRestored checks.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' This is the Tree expected after a restore. The リンク folder comes back as Links, while its
    ''' file keeps the text it was written with.
    ''' </summary>
    Private Shared ReadOnly Saved As String = String.Join(vbLf, {"/Dev", "/Dev/a.url URL=http://example.com/Dev/a.url",
        "/Example.url URL=http://example.com/Example.url", "/Links", "/Links/日本語.url URL=http://example.com/リンク/日本語.url"})

    ' Exports favorites with a リンク folder and their order, then puts other favorites and order in their place
    Private Function SaveThenChange(ByVal desk As Desktop) As String
        Dim ief As String = Path.Combine(desk.Home, "saved.IEF")
        desk.MakeFavorites("Example.url", "Dev/a.url", "リンク/日本語.url")
        desk.RegImport("[" & Desktop.MenuOrder & "]" & vbCrLf & """Order""=hex:01,02,03" & vbCrLf & vbCrLf &
                       "[" & Desktop.MenuOrder & "\リンク]" & vbCrLf & """Order""=hex:04,05")
        desk.Start()
        desk.Export(ief)
        desk.Answer("Return")
        ' The program is stopped and waited for, so the archive and favorites are changed while
        ' nothing is running.
        desk.Program.Kill()
        desk.Program.WaitForExit()
        ' An attribute list that makes Dev read-only and names a folder beside the favorites
        Directory.CreateDirectory(Path.Combine(desk.Home, "outside"))
        File.WriteAllText(Path.Combine(desk.Home, "DirAttributes.lst"), "Dev|1" & vbCrLf & "..\outside|1")
        ' Run works in Home, so the list is added to the archive under its bare name.
        desk.Run("jlha", "ay", ief, "DirAttributes.lst")

        Directory.Delete(desk.Favorites, True)
        desk.MakeFavorites("top.url", "Other/o.url")
        ' The "[-" line makes the reg stub delete the whole MenuOrder tree; then only an Other
        ' subkey with hex:09 remains.
        desk.RegImport("[-" & Desktop.MenuOrder & "]" & vbCrLf & "[" & Desktop.MenuOrder & "\Other]" & vbCrLf & """Order""=hex:09")
        Return ief
    End Function

    Private Sub AssertRestored(ByVal desk As Desktop)
        Assert.Equal(Saved, Desktop.Tree(desk.Favorites))
        Assert.Empty(Directory.GetDirectories(desk.Home, "Favorites(*"))
        ' stat prints one mode a line, Dev first. Dev must start "dr-", so it is not writable by
        ' its owner, and outside must start "drw", so the entry that points out of the favorites
        ' has no effect.
        Assert.Matches("^dr-.*\ndrw", desk.Run("stat", "-c", "%A", Path.Combine(desk.Favorites, "Dev"), Path.Combine(desk.Home, "outside")))
        Dim reg As String = desk.RegExport()
        Assert.Contains("[" & Desktop.MenuOrder & "]" & vbCrLf & """Order""=hex:01,02,03" & vbCrLf, reg)
        ' The case is ignored because Mono's registry keeps key names in lower case, so the subkey
        ' comes back from the export as links.
        Assert.Contains("[" & Desktop.MenuOrder & "\Links]" & vbCrLf & """Order""=hex:04,05" & vbCrLf, reg, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub ButtonImportRestoresSavedFavoritesOnlyWhenConfirmed()
        Using desk As New Desktop
            Dim ief As String = SaveThenChange(desk)
            ' This is the snapshot of files and registry that the declined and failed imports must
            ' leave as they are.
            Dim before As String = Desktop.Tree(desk.Favorites) & desk.RegExport()
            desk.Start()
            desk.Import(ief)
            desk.Answer("Return")
            Assert.Equal(before, Desktop.Tree(desk.Favorites) & desk.RegExport())

            ' A file that is no archive fails and leaves the favorites as they are
            File.WriteAllText(Path.Combine(desk.Home, "bad.IEF"), "no archive")
            desk.Import(Path.Combine(desk.Home, "bad.IEF"))
            ' "y" confirms, and the Return that follows answers the error box for the file that is
            ' not an archive.
            desk.Answer("y")
            desk.Answer("Return")
            Assert.Equal(before, Desktop.Tree(desk.Favorites) & desk.RegExport())

            desk.Import(ief)
            desk.Answer("y")
            desk.Answer("Return")
            AssertRestored(desk)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLineImportRestoresWhenConfirmedAndExits()
        Using desk As New Desktop
            Dim ief As String = SaveThenChange(desk)
            Dim before As String = Desktop.Tree(desk.Favorites) & desk.RegExport()
            desk.Start(ief)
            desk.Answer("Return")
            ' WaitForExit returns False if the program is still running after 30 seconds.
            Assert.True(desk.Program.WaitForExit(30000))
            Assert.Equal(before, Desktop.Tree(desk.Favorites) & desk.RegExport())

            desk.Start(ief)
            desk.Answer("y")
            desk.Answer("Return")
            Assert.True(desk.Program.WaitForExit(30000))
            AssertRestored(desk)
        End Using
    End Sub

    <Fact>
    Public Sub RegFileWithOtherKeysIsNotImported()
        Using desk As New Desktop
            Dim ief As String = SaveThenChange(desk)
            Dim order As String = desk.RegExport()
            ' This replaces the archived Favorites.reg with UTF-16LE text that also names a key
            ' outside MenuOrder.
            File.WriteAllText(Path.Combine(desk.Home, "Favorites.reg"), "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf &
                              "[" & Desktop.MenuOrder & "]" & vbCrLf & """Order""=hex:0a" & vbCrLf & vbCrLf &
                              "[HKEY_CURRENT_USER\Software\Other]" & vbCrLf & """Run""=""x""" & vbCrLf, Text.Encoding.Unicode)
            desk.Run("jlha", "ay", ief, "Favorites.reg")
            desk.Start(ief)
            desk.Answer("y")
            desk.Answer("Return")
            Assert.True(desk.Program.WaitForExit(30000))
            ' The order is unchanged and the other key is absent, since RegExport gives "" for a
            ' missing key, yet the favorites are still restored.
            Assert.Equal(order, desk.RegExport())
            Assert.Equal("", desk.RegExport("HKCU\Software\Other"))
            Assert.Contains("/Links/日本語.url", Desktop.Tree(desk.Favorites))
        End Using
    End Sub

End Class
