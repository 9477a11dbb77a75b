Imports System.Text.RegularExpressions

Public Class StartTests

    <Fact>
    Public Sub StartShowsMainWindowWithVersion()
        Using desk As New Desktop
            desk.Start()
            Dim title As String = desk.Run("xdotool", "getwindowname", desk.MainWindow()).Trim()
            ' The title must be this text, then " Ver" and a number with at least one dot, such as
            ' 1.2 or 1.2.3.
            Assert.Matches(New Regex("^IEお気に入り保存・復元 Ver\d+(\.\d+)+$"), title)
        End Using
    End Sub

    <Fact>
    Public Sub HelpReadMeStandsBesideProgram()
        ' ReadMe.txt must sit in the Debug net48 output beside IefSaver.exe and contain the export
        ' heading.
        Dim readMe As String = Path.Combine(Desktop.Root, "src", "bin", "Debug", "net48", "ReadMe.txt")
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(readMe), "IefSaver.exe")))
        Assert.Contains("お気に入りのエクスポート（保存）", File.ReadAllText(readMe))
    End Sub

End Class
