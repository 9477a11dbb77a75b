' Runs IefSaver as the start script starts it, with a home of its own (favorites, Temp and Mono's registry),
' and works its windows with xdotool on the display that xvfb-run gives the tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Desktop
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    Public Const MenuOrder As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites"
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "iefsaver-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Favorites As String = Path.Combine(Home, "Favorites")
    Public Program As Process

    Public Sub New()
        Directory.CreateDirectory(Favorites)
        Directory.CreateDirectory(Path.Combine(Home, "Temp"))
    End Sub

    Private Shared Function FindRoot(ByVal dir As String) As String
        Return If(File.Exists(Path.Combine(dir, "stubs", "iefsaver.sh")), dir, FindRoot(Path.GetDirectoryName(dir.TrimEnd("/"c))))
    End Function

    Private Function Info(ByVal dir As String, ByVal file As String, ByVal args() As String) As ProcessStartInfo
        Dim start As New ProcessStartInfo(file, String.Join(" ", Array.ConvertAll(args, Function(a) """" & a & """")))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.StandardOutputEncoding = Text.Encoding.UTF8
        start.WorkingDirectory = dir
        start.EnvironmentVariables("HOME") = Home
        start.EnvironmentVariables("Temp") = Path.Combine(Home, "Temp")
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Return start
    End Function

    ' Runs a command in dir with this home; returns what it printed
    Public Function RunIn(ByVal dir As String, ByVal file As String, ParamArray args() As String) As String
        Using p As Process = Process.Start(Info(dir, file, args))
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Function Run(ByVal file As String, ParamArray args() As String) As String
        Return RunIn(Home, file, args)
    End Function

    ' The start command: stubs/iefsaver.sh with args
    Public Sub Start(ParamArray args() As String)
        Dim start As ProcessStartInfo = Info(Home, "bash", {Path.Combine(Root, "stubs", "iefsaver.sh")}.Concat(args).ToArray())
        start.RedirectStandardOutput = False
        start.StandardOutputEncoding = Nothing
        Program = Process.Start(start)
    End Sub

    Public Shared Sub WaitUntil(ByVal done As Func(Of Boolean), ByVal what As String)
        For i As Integer = 1 To 300
            If done() Then Return
            Threading.Thread.Sleep(200)
        Next
        Throw New TimeoutException(what)
    End Sub

    Private Function Windows(ByVal name As String) As String()
        Return Run("xdotool", "search", "--onlyvisible", "--name", name).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function WaitWindow(ByVal name As String) As String
        WaitUntil(Function() Windows(name).Length > 0, name)
        Threading.Thread.Sleep(500)
        Return Windows(name)(0)
    End Function

    Public Function MainWindow() As String
        Return WaitWindow("^IE.* Ver")
    End Function

    ' Waits for a message box of IefSaver, answers it with key (Return: its default button) and waits until it is gone
    Public Sub Answer(ByVal key As String)
        Dim id As String = WaitWindow("^IefSaver$")
        Run("xdotool", "key", key)
        WaitUntil(Function() Not Windows("^IefSaver$").Contains(id), "answered " & key)
    End Sub

    ' Clicks a button of the main window, then names file in the file dialog it opens
    Public Sub ClickAndChoose(ByVal x As Integer, ByVal dialog As String, ByVal file As String)
        Run("xdotool", "mousemove", "--window", MainWindow(), x.ToString(), "40", "click", "1")
        WaitWindow(dialog)
        Run("xdotool", "type", "--delay", "20", file)
        Run("xdotool", "key", "Return")
    End Sub

    Public Sub Export(ByVal ief As String)
        ClickAndChoose(120, "^Save As$", ief)
    End Sub

    Public Sub Import(ByVal ief As String)
        ClickAndChoose(350, "^Open$", ief)
    End Sub

    Public Sub MakeFavorites(ParamArray names() As String)
        For Each name As String In names
            Dim file As String = Path.Combine(Favorites, name)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "URL=http://example.com/" & name)
        Next
    End Sub

    ' The folders and files under dir, one a line, with the text of each file
    Public Shared Function Tree(ByVal dir As String) As String
        Dim entries As New List(Of String)
        For Each entry As String In Directory.GetFileSystemEntries(dir, "*", SearchOption.AllDirectories)
            entries.Add(entry.Substring(dir.Length) & If(IO.File.Exists(entry), " " & IO.File.ReadAllText(entry), ""))
        Next
        entries.Sort(StringComparer.Ordinal)
        Return String.Join(vbLf, entries)
    End Function

    ' Writes the keys and values of a .reg text through the reg.exe stand-in
    Public Sub RegImport(ByVal text As String)
        IO.File.WriteAllText(Path.Combine(Home, "in.reg"), "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & text & vbCrLf)
        Run("mono", Path.Combine(Root, "stubs", "SystemRoot", "system32", "reg.exe"), "import", Path.Combine(Home, "in.reg"))
    End Sub

    ' The .reg text of key and its subkeys, or "" where there is no such key
    Public Function RegExport(Optional ByVal key As String = MenuOrder) As String
        Dim file As String = Path.Combine(Home, "out.reg")
        IO.File.Delete(file)
        Run("mono", Path.Combine(Root, "stubs", "SystemRoot", "system32", "reg.exe"), "export", key, file)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        Directory.Delete(Home, True)
    End Sub

End Class
