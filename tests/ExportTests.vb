''' <summary>
''' Each test makes favorites in a home of its own, starts the program and exports through the Save
''' As dialog, answering each message box with Return. The first test unpacks the .IEF with jlha and
''' compares the favorites and Favorites.reg. The second expects a path that is too long to leave
''' neither an archive nor an IEFTEMP folder.
''' </summary>
Public Class ExportTests

    <Fact>
    Public Sub ExportSavesFavoritesAndOrder()
        Using desk As New Desktop
            ' Each file's text is URL= plus its own relative path, so comparing the Tree output
            ' also checks the file contents.
            desk.MakeFavorites("Example.url", "Dev/Sub/deep.url", "Dev/a.url", "リンク/日本語.url")
            desk.RegImport("[" & Desktop.MenuOrder & "]" & vbCrLf & """Order""=hex:01,02,03" & vbCrLf & vbCrLf &
                           "[" & Desktop.MenuOrder & "\リンク]" & vbCrLf & """Order""=hex:04,05")
            Dim ief As String = Path.Combine(desk.Home, "saved.IEF")
            desk.Start()
            desk.Export(ief)
            desk.Answer("Return")

            Dim unpacked As String = Directory.CreateDirectory(Path.Combine(desk.Home, "unpacked")).FullName
            desk.RunIn(unpacked, "jlha", "xy", ief)
            Assert.Equal(Desktop.Tree(desk.Favorites), Desktop.Tree(Path.Combine(unpacked, "Favorites")))
            Dim reg As String = File.ReadAllText(Path.Combine(unpacked, "Favorites.reg"))
            ' The CRLF in the expected text makes the value line match exactly.
            Assert.Contains("[" & Desktop.MenuOrder & "]" & vbCrLf & """Order""=hex:01,02,03" & vbCrLf, reg)
            Assert.Contains("[" & Desktop.MenuOrder & "\リンク]" & vbCrLf & """Order""=hex:04,05" & vbCrLf, reg)
        End Using
    End Sub

    <Fact>
    Public Sub TooLongNameWarnsAndSavesNothing()
        Using desk As New Desktop
            ' The relative path has 120 + 1 + 140 + 4 = 265 characters. The test expects two
            ' message boxes before nothing is saved.
            desk.MakeFavorites(New String("a"c, 120) & "/" & New String("b"c, 140) & ".url")
            Dim ief As String = Path.Combine(desk.Home, "saved.IEF")
            desk.Start()
            desk.Export(ief)
            desk.Answer("Return")
            desk.Answer("Return")
            Assert.False(File.Exists(ief))
            Assert.False(Directory.Exists(Path.Combine(desk.Home, "Temp", "IEFTEMP")))
        End Using
    End Sub

End Class
