Imports InfoBox
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json
Imports WK.Libraries.BetterFolderBrowserNS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives formMain as the program builds it, in a temporary working folder.</summary>
Public Class FormMainTests
    Implements IDisposable

    ''' <summary>
    ''' Three pools, one each in Unknown, Started and Stopped. Open writes this as pools.json, which
    ''' the ServerManager stub reads from the working folder when IIS_POOLS is unset, and
    ''' PublishErrorPaths compares the file with it to show the pools were left as they were.
    ''' </summary>
    Private Const Pools As String = "{""DefaultAppPool"":""Unknown"",""ventas"":""Started"",""VentasApi"":""Stopped""}"
    ''' <summary>
    ''' Kept so Dispose can step out of the test folder before deleting it.
    ''' </summary>
    Private ReadOnly home As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' A fresh random folder for each test, since xUnit makes a new instance per test;
    ''' publicados.json, pools.json, sitiosdb.db and aspnet_regiis.log are all read by relative
    ''' path, so they land here.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Text of every message box asked for during the test, in order and never cleared; it is
    ''' locked because the answer hook can run on a worker thread.
    ''' </summary>
    Private ReadOnly shown As New List(Of String)
    ''' <summary>
    ''' Read at each call of the hook, so a test can switch it between publishes, as
    ''' PublishErrorPaths does to decline with Cancel.
    ''' </summary>
    Private answer As InformationBoxResult = InformationBoxResult.OK

    Shared Sub New()
        ' libgdiplus opens and closes the X display as it starts, and WinForms opens it right after;
        ' Xvfb now and then drops a connection opened just as another closes, so start it apart.
        Drawing.Graphics.FromImage(New Drawing.Bitmap(1, 1)).Dispose()
        Thread.Sleep(100)
    End Sub

    ''' <summary>
    ''' Runs before each test: it moves into the test folder, installs a WinForms synchronization
    ''' context so that work posted back to this thread runs when Publish pumps messages, makes
    ''' cross-thread control access throw, and routes every message box to shown.
    ''' </summary>
    Public Sub New()
        Directory.SetCurrentDirectory(Directory.CreateDirectory(work).FullName)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Control.CheckForIllegalCrossThreadCalls = True
        ' The test thread serves as the UI thread; boxes raised elsewhere are tagged, and
        ' PublishWarnsTwiceWhenTheDatabaseCannotBeReached asserts there are none.
        Dim ui = Thread.CurrentThread
        InformationBox.Answer = Function(text, title)
                                    SyncLock shown
                                        shown.Add(If(Thread.CurrentThread Is ui, text, "off the UI thread: " & text))
                                    End SyncLock
                                    Return answer
                                End Function
    End Sub

    ''' <summary>
    ''' Clears both shared hooks so a later test never reaches this instance's lambdas, and leaves
    ''' the test folder before removing it with all its contents.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        InformationBox.Answer = Nothing
        BetterFolderBrowser.Answer = Nothing
        Directory.SetCurrentDirectory(home)
        Directory.Delete(work, True)
    End Sub

    ''' <summary>
    ''' The inputs are written before the form is built, because the form reports on them while it
    ''' loads. Nothing for sites writes no publicados.json, and Nothing for poolsJson leaves
    ''' pools.json as it is, so LoadErrorPaths can delete it first.
    ''' </summary>
    Private Function Open(sites As String, Optional poolsJson As String = Pools) As formMain
        If sites IsNot Nothing Then File.WriteAllText("publicados.json", sites)
        If poolsJson IsNot Nothing Then File.WriteAllText("pools.json", poolsJson)
        Dim form As New formMain()
        form.Show()
        form.tbDestino.Text = Path.Combine(work, "live")
        form.tbBack.Text = Path.Combine(work, "back")
        Return form
    End Function

    ''' <summary>
    ''' Texts of the site buttons in panel order.
    ''' </summary>
    Private Shared Function Buttons(form As formMain) As String()
        Return form.flpSitios.Controls.Cast(Of Control).Select(Function(b) b.Text).ToArray()
    End Function

    ''' <summary>
    ''' A substring match over every message so far; since shown is never cleared, a check can be
    ''' met by a message from an earlier step of the same test.
    ''' </summary>
    Private Function Shows(part As String) As Boolean
        SyncLock shown
            Return shown.Any(Function(text) text.Contains(part))
        End SyncLock
    End Function

    ''' <summary>A live site with old files and a build with files, a subfolder and web.config.</summary>
    Private Sub MakeSite(site As String)
        Directory.CreateDirectory(Live(site, "oldsub"))
        Directory.CreateDirectory(Path.Combine(work, "built", site, "bin"))
        File.WriteAllText(Live(site, "old.txt"), "old")
        File.WriteAllText(Live(site, "oldsub", "a.txt"), "old")
        File.WriteAllText(Live(site, "web.config"), "old config")
        ' The build goes under work/built/<site>, with "new" contents against "old" in the live
        ' site, so each file shows where it came from.
        File.WriteAllText(Path.Combine(work, "built", site, "index.html"), "new")
        File.WriteAllText(Path.Combine(work, "built", site, "bin", "app.dll"), "new")
        File.WriteAllText(Path.Combine(work, "built", site, "web.config"), "new config")
    End Sub

    ''' <summary>Raises a control's event as the user's click or double-click does.</summary>
    Private Shared Sub Raise(control As Control, handler As String)
        ' OnClick and OnDoubleClick are protected members of Control, so they are found by
        ' reflection with NonPublic and Instance; an exception from a handler arrives wrapped in
        ' TargetInvocationException.
        GetType(Control).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' <summary>Clicks the site's button and pumps messages until the publish has ended.</summary>
    Private Shared Sub Publish(form As formMain, site As String)
        ' First throws when no button carries the site's text, so publishing a site the form has
        ' already removed fails here.
        Raise(form.flpSitios.Controls.Cast(Of Button).First(Function(b) b.Text = site), "OnClick")
        Dim limit = DateTime.Now.AddSeconds(30)
        ' form.Tag serves as the busy flag, and CBool(Nothing) is False, so a form whose Tag was
        ' never set counts as finished at once. DoEvents lets posted work run on this thread, and
        ' the 30-second limit turns a hang into a failed assertion.
        While CBool(form.Tag) AndAlso DateTime.Now < limit
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.False(CBool(form.Tag), "the publish did not end")
    End Sub

    ''' <summary>
    ''' Paths under work/live, the folder Open gives the form as its destination.
    ''' </summary>
    Private Function Live(ParamArray parts As String()) As String
        Return Path.Combine({work, "live"}.Concat(parts).ToArray())
    End Function

    ''' <summary>
    ''' Paths under work/back; Back() with no parts gives the backup folder itself.
    ''' </summary>
    Private Function Back(ParamArray parts As String()) As String
        Return Path.Combine({work, "back"}.Concat(parts).ToArray())
    End Function

    ''' <summary>
    ''' States come back as names such as Started, since the stub writes them with
    ''' StringEnumConverter.
    ''' </summary>
    Private Shared Function PoolStates() As Dictionary(Of String, String)
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(File.ReadAllText("pools.json"))
    End Function

    <Fact>
    Public Sub OpensWithOneButtonPerSiteAndItsPoolsSelected()
        ' The part after the colon is not shown on the button: ventas:VENTAS01 appears as ventas.
        ' Only ventas and VentasApi are expected to be selected, both beginning with the site name
        ' in some letter case, and DefaultAppPool is not.
        Dim form = Open("[""ventas:VENTAS01"",""otro""]")

        Assert.Equal({"ventas", "otro"}, Buttons(form))
        Assert.Equal({"DefaultAppPool", "ventas", "VentasApi"}, form.lbPools.Items.Cast(Of String))
        Assert.Equal({"ventas", "VentasApi"}, form.lbPools.SelectedItems.Cast(Of String))
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub LoadErrorPaths()
        ' Each Open leaves its form open, and shown keeps every message, so each later check looks
        ' only for new text.
        Open(Nothing)
        Assert.True(Shows("No se encontro el archivo publicados.json"))

        Open("[]")
        Assert.True(Shows("lista de sitios publicados vacia"))

        ' pools.json is removed and Open is told not to write it, so only the pool list fails: the
        ' site button still appears and the list box stays empty.
        File.Delete("pools.json")
        Dim form = Open("[""ventas""]", Nothing)
        Assert.True(Shows("No se pudo cargar la lista de application pools"))
        Assert.Equal({"ventas"}, Buttons(form))
        Assert.Empty(form.lbPools.Items)
    End Sub

    <Fact>
    Public Sub DoubleClickChoosesTheDestinationAndBackupFolders()
        Dim form = Open("[""ventas""]")
        Dim chosen As String = Nothing
        Dim result = DialogResult.OK
        ' The hook stands in for the picker window and, like the dialog on OK, sets
        ' SelectedFolder, reading chosen at call time so each double-click gets the folder
        ' assigned just before it.
        BetterFolderBrowser.Answer = Function(picker)
                                         picker.SelectedFolder = chosen
                                         Return result
                                     End Function
        chosen = Directory.CreateDirectory(Path.Combine(work, "destino")).FullName
        Raise(form.tbDestino, "OnDoubleClick")
        chosen = Directory.CreateDirectory(Path.Combine(work, "respaldo")).FullName
        Raise(form.tbBack, "OnDoubleClick")
        Assert.Equal(Path.Combine(work, "destino"), form.tbDestino.Text)
        Assert.Equal(Path.Combine(work, "respaldo"), form.tbBack.Text)

        ' The hook still sets SelectedFolder to the respaldo path here, so an unchanged destino
        ' text means the form ignored the pick when the dialog was cancelled.
        result = DialogResult.Cancel
        Raise(form.tbDestino, "OnDoubleClick")
        Assert.Equal(Path.Combine(work, "destino"), form.tbDestino.Text)
    End Sub

    <Fact>
    Public Sub PublishMovesTheBuildInAndTheLiveSiteToTheBackup()
        MakeSite("ventas")
        Dim form = Open("[""ventas"",""otro""]")

        Publish(form, "ventas")

        ' Expected: the build replaces the live site; the old content, oldsub and web.config
        ' included, ends up under back/ventas; the build folder stays but is empty; ventas leaves
        ' publicados.json and the buttons; and the pools go from Unknown, Started, Stopped to
        ' Unknown, Started, Started.
        Assert.Equal("new", File.ReadAllText(Live("ventas", "index.html")))
        Assert.Equal("new", File.ReadAllText(Live("ventas", "bin", "app.dll")))
        Assert.Equal("new config", File.ReadAllText(Live("ventas", "web.config")))
        Assert.False(File.Exists(Live("ventas", "old.txt")))
        Assert.Equal("old", File.ReadAllText(Back("ventas", "old.txt")))
        Assert.Equal("old", File.ReadAllText(Back("ventas", "oldsub", "a.txt")))
        Assert.Equal("old config", File.ReadAllText(Back("ventas", "web.config")))
        Assert.Empty(Directory.EnumerateFileSystemEntries(Path.Combine(work, "built", "ventas")))
        Assert.Equal("[""otro""]", File.ReadAllText("publicados.json"))
        Assert.Equal({"otro"}, Buttons(form))
        Assert.Equal("Unknown", PoolStates()("DefaultAppPool"))
        Assert.Equal("Started", PoolStates()("ventas"))
        Assert.Equal("Started", PoolStates()("VentasApi"))
        Assert.False(Shows("No se pudieron"))
    End Sub

    <Fact>
    Public Sub PublishErrorPaths()
        ' ventas has a live folder but no build, while otro has both.
        Directory.CreateDirectory(Live("ventas"))
        File.WriteAllText(Live("ventas", "old.txt"), "old")
        MakeSite("otro")
        Dim form = Open("[""ventas"",""otro""]")

        ' Declining the confirmation must leave otro's live and built files and both buttons as
        ' they were.
        answer = InformationBoxResult.Cancel
        Publish(form, "otro")
        Assert.True(File.Exists(Live("otro", "old.txt")))
        Assert.True(File.Exists(Path.Combine(work, "built", "otro", "index.html")))
        Assert.Equal({"ventas", "otro"}, Buttons(form))

        answer = InformationBoxResult.OK
        ' With no build for ventas, the user is told, yet ventas is still dropped from
        ' publicados.json and the buttons, while nothing is moved, backed up or changed in
        ' pools.json.
        Publish(form, "ventas")
        Assert.True(Shows("No se encontro el sitio"))
        Assert.Equal("[""otro""]", File.ReadAllText("publicados.json"))
        Assert.Equal({"otro"}, Buttons(form))
        Assert.True(File.Exists(Live("ventas", "old.txt")))
        Assert.False(Directory.Exists(Back("ventas")))
        Assert.Equal(Pools, File.ReadAllText("pools.json"))

        ' A file where the site's backup folder goes: the publish stops with an error, and the
        ' form is usable again.
        Directory.CreateDirectory(Back())
        ' A plain file named like the backup folder back/otro, so that folder cannot be created.
        File.WriteAllText(Back("otro"), "")
        Publish(form, "otro")
        Assert.True(Shows("No se pudo publicar built/otro"))
        ' lbPools enabled again shows the form has left its busy state.
        Assert.True(form.lbPools.Enabled)
        Assert.Equal({"otro"}, Buttons(form))
        Assert.True(File.Exists(Live("otro", "old.txt")))

        ' A backup on another file system, where folders can't be moved: every w3wp process is
        ' killed before the moves are tried again, then the user is warned.
        File.Copy("/bin/sleep", Path.Combine(work, "w3wp"))
        ' A process named w3wp, made by running a copy of sleep for 20 seconds, so it is still
        ' alive when the publish starts; HasExited afterwards shows it was ended.
        Dim w3wp = Process.Start(Path.Combine(work, "w3wp"), "20")
        ' /dev/shm is normally a tmpfs, a different file system from the temp folder. It lies
        ' outside work, so it is deleted by hand.
        form.tbBack.Text = Directory.CreateDirectory(Path.Combine("/dev/shm", Path.GetFileName(work))).FullName
        Publish(form, "otro")
        Directory.Delete(form.tbBack.Text, True)
        Assert.True(w3wp.HasExited)
        Assert.True(Shows("No se pudieron mover todos los archivos"))
    End Sub

    <Fact>
    Public Sub PublishEncryptsConnectionStringsUnlessNoEncriptarIsChecked()
        MakeSite("ventas")
        MakeSite("otro")
        Dim form = Open("[""ventas"",""otro""]")

        Publish(form, "ventas")
        form.cbNoCrypt.Checked = True
        Publish(form, "otro")

        ' Exactly one line is expected, for /ventas, because otro was published with cbNoCrypt
        ' checked.
        Assert.Equal({"-pe connectionStrings -app /ventas -prov DataProtectionConfigurationProvider"}, File.ReadAllLines("aspnet_regiis.log"))
        Assert.False(Shows("se intentó encriptar"))
    End Sub

    Private Shared Function Versions() As Dictionary(Of String, Long)
        ' Reads sitiosdb.db from the working folder, the file the Oracle stub opens for data
        ' source sitiosdb when TNS_ADMIN is unset.
        Using con As New SqliteConnection("Data Source=sitiosdb.db"), cmd As New SqliteCommand("SELECT clave, version_app FROM origenes", con)
            con.Open()
            Using reader = cmd.ExecuteReader()
                Dim result As New Dictionary(Of String, Long)
                While reader.Read()
                    result.Add(reader.GetString(0), reader.GetInt64(1))
                End While
                Return result
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PublishRaisesTheVersionOfTheSitesKeyAboveZero()
        Using con As New SqliteConnection("Data Source=sitiosdb.db")
            con.Open()
            ' The schema script is read from the test's build folder, because the working folder
            ' is now work.
            Using create As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "origenes.sql")), con)
                create.ExecuteNonQuery()
            End Using
            For Each row In {("ventas01", 3), ("OTRO", 7), ("NUEVO", 0)}
                Using insert As New SqliteCommand("INSERT INTO origenes (clave, version_app) VALUES (@clave, @version)", con)
                    insert.Parameters.AddWithValue("@clave", row.Item1)
                    insert.Parameters.AddWithValue("@version", row.Item2)
                    insert.ExecuteNonQuery()
                End Using
            Next
        End Using
        MakeSite("ventas")
        MakeSite("nuevo")
        Dim form = Open("[""ventas:VENTAS01"",""nuevo:NUEVO"",""otro""]")

        Publish(form, "ventas")
        Publish(form, "nuevo")

        ' ventas01 goes from 3 to 4 although the site key is VENTAS01, so the key must match
        ' regardless of case. NUEVO stays 0, as only versions above zero are raised, and OTRO
        ' stays 7 because otro was not published.
        Assert.Equal(New Dictionary(Of String, Long) From {{"ventas01", 4}, {"OTRO", 7}, {"NUEVO", 0}}, Versions())
        Assert.False(Shows("concentrador.origenes"))
    End Sub

    <Fact>
    Public Sub PublishWarnsTwiceWhenTheDatabaseCannotBeReached()
        MakeSite("ventas")
        ' No sitiosdb.db exists here, so the stub connection fails as an unreachable server would.
        ' Two warnings are expected, both on the UI thread, and the site is still removed from the
        ' list.
        Dim form = Open("[""ventas:VENTAS01"",""otro""]")

        Publish(form, "ventas")

        Assert.True(Shows("Error en primer intento de actualizar la version"))
        Assert.True(Shows("No se pudo actualizar la version"))
        Assert.False(Shows("off the UI thread"))
        Assert.Equal({"otro"}, Buttons(form))
    End Sub

    <Fact>
    Public Sub TryToMoveToRetriesAndThrowsTheLastError()
        Dim source As New FileInfo(Path.Combine(work, "a.txt"))
        File.WriteAllText(source.FullName, "a")
        Dim target = Path.Combine(work, "later", "a.txt")
        ' The target folder appears only after about 100 ms, so the first moves fail. Ten tries 50
        ' ms apart allow about 450 ms of pauses, enough for a later try to succeed.
        Dim makeFolder = Tasks.Task.Run(Sub()
                                            Thread.Sleep(100)
                                            Directory.CreateDirectory(Path.Combine(work, "later"))
                                        End Sub)

        source.TryToMoveTo(target, 50, 10)
        Assert.True(File.Exists(target))

        Dim moved As New FileInfo(target)
        ' With no folder named none, all three tries fail and the last error is thrown. ThrowsAny
        ' also accepts subclasses such as DirectoryNotFoundException, and the file stays where it
        ' was.
        Assert.ThrowsAny(Of IOException)(Sub() moved.TryToMoveTo(Path.Combine(work, "none", "a.txt"), 1, 3))
        Assert.True(File.Exists(target))
    End Sub
End Class
