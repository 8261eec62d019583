' Publishes prebuilt IIS sites listed in publicados.json, with one button per pending site. The
' load handler reads the list, fills the app pool box and rebuilds the buttons. A click asks for
' confirmation, then on a background task backs up the live folder, stops the selected pools,
' moves the build into place, restarts the pools, optionally encrypts connection strings and
' raises a version number in an Oracle table. The form's Tag is a busy flag read by the click,
' double-click and closing handlers. After a publish or a missing build, the site is removed from
' the list, the file is rewritten and the form reloads, exiting once the list is empty.
Imports WK.Libraries
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports System.Threading
Imports InfoBox
Imports Microsoft.Web.Administration
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Linq
Imports System.Security.AccessControl
Imports System.Diagnostics
Imports System.Threading.Tasks
Imports Oracle.ManagedDataAccess.Client

''' <summary>
''' Keeps the pending site list and version keys across repeated calls to formMain_Load, which runs
''' at startup and again after every publish attempt.
''' </summary>
Public Class formMain
    ''' <summary>
    ''' Entries read from publicados.json, each either a bare site name or name:key; the part before
    ''' the first colon is the button text and the folder name.
    ''' </summary>
    Dim listasitios As String()
    ''' <summary>
    ''' True until the one-time setup in formMain_Load has run, so default paths, the pool list and
    ''' version keys are filled once and not on every reload.
    ''' </summary>
    Dim inicial = True
    ''' <summary>
    ''' Maps a site name to the text after its first colon, e.g. ventas:VTA gives ventas -&gt; VTA;
    ''' that key, not the site name, is what the Oracle update matches.
    ''' </summary>
    Dim versiones As New Dictionary(Of String, String)
    ''' <summary>
    ''' Returns each IIS application pool name with its current state text, ordered by the sorted
    ''' dictionary's key comparer; pools with empty names are skipped and a repeated name keeps the
    ''' last state seen.
    ''' </summary>
    Public Shared Function GetApplicationPoolNames(Optional mname As String = Nothing) As SortedDictionary(Of String, String)

        Dim mngr As New ServerManager()
        Dim result As New SortedDictionary(Of String, String)
        If String.IsNullOrEmpty(mname) = True Then
            mname = Environment.MachineName
        End If

        ' Disposes the ServerManager when enumeration ends, also when it throws, and the exception
        ' then reaches the caller.
        Using mngr
            For Each app As ApplicationPool In mngr.ApplicationPools
                If String.IsNullOrEmpty(app.Name) = False Then
                    If Not result.ContainsKey(app.Name) Then
                        result.Add(app.Name, String.Empty)
                    End If
                    ' The indexer writes the state for both new and existing names; the
                    ' ContainsKey check only makes sure the key is present first.
                    result.Item(app.Name) = app.State.ToString
                End If
            Next
        End Using
        Return result
    End Function
    Private Sub formMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Tag is the busy flag: False means no publish is running, which lets the folder boxes
            ' open their dialog and lets the form close.
            Tag = False
            ' Relative path, so the file is read from and later rewritten in the current working
            ' directory. A missing file or bad JSON throws into the catch at the end. A JSON null
            ' yields Nothing, which throws on first use and lands there too.
            Dim json = File.ReadAllText("publicados.json", New UTF8Encoding())
            listasitios = JsonConvert.DeserializeObject(Of String())(json)
            If inicial Then
                ' Takes the drive root of the executable, e.g. D:\tools\pub.exe gives D:\ and so
                ' D:\inetpub\back; both boxes can be changed later by double-clicking.
                tbBack.Text = Application.ExecutablePath.Substring(0, 3) & "inetpub\back"
                tbDestino.Text = Application.ExecutablePath.Substring(0, 3) & "inetpub\wwwroot"


                ' A failure to read IIS pools is reported but is not fatal; the list box stays
                ' empty and no pools are stopped or started when publishing.
                Try
                    Dim ap As SortedDictionary(Of String, String) = GetApplicationPoolNames()
                    For Each itm As KeyValuePair(Of String, String) In ap
                        lbPools.Items.Add(itm.Key)
                    Next itm
                Catch
                    InformationBox.Show("No se pudo cargar la lista de application pools de IIS," & vbCrLf & "apague y encienda el pool necesario al publicar",
                              "Error",
                              "", "", InformationBoxInitialization.FromScopeAndParameters,
                              InformationBoxButtons.OK, InformationBoxIcon.Error)

                End Try
    
                ' Only entries with a colon get a version key, and the second piece is kept after
                ' splitting on every colon, so a:b:c maps a to b. Two entries with the same name
                ' before the colon make ToDictionary throw, which the outer catch reports as a
                ' JSON problem before exiting.
                versiones = listasitios.Where(Function(s) s.Contains(":")).Select(Function(s) s.Split(":".ToCharArray)).ToDictionary(Function(v) v(0), Function(v) v(1))
                ' Set only after all setup succeeded; a failed first pass ends in the outer catch,
                ' which exits the program.
                inicial = False
            End If


            ' ToArray takes a snapshot because removing controls while enumerating the live
            ' collection would break the enumerator. Unhooking the handler and disposing clears
            ' the previous pass's buttons before they are rebuilt.
            For Each btn As Button In flpSitios.Controls.Cast(Of Button).ToArray()
                RemoveHandler btn.Click, AddressOf btSitio_click
                flpSitios.Controls.Remove(btn)
                btn.Parent = Nothing
                btn.Dispose()

            Next btn
            flpSitios.Controls.Clear()
            flpSitios.Refresh()
            Me.Refresh()

            ' Reached after the last pending site is published or dropped, since each click
            ' removes its entry and reloads.
            If (listasitios.Length = 0) Then
                InformationBox.Show("lista de sitios publicados vacia, " & vbCrLf & "o ya se han publicado todos los sitios. Saliendo",
                                    "Aviso",
                                    "", "", InformationBoxInitialization.FromScopeAndParameters,
                                    InformationBoxButtons.OK, InformationBoxIcon.None)

                Application.Exit()
                ' Application.Exit returns to this code, so Exit Sub keeps the button loop from
                ' running on the empty list.
                Exit Sub
            End If

            Dim btnt As Button

            For Each sit As String In listasitios
                btnt = New System.Windows.Forms.Button()
                ' Same split as the version map: only the text before the first colon names the
                ' button, the built folder and the destination folder.
                Dim nombre As String = sit.Split(":".ToCharArray)(0)
                btnt.Text = nombre
                btnt.Parent = flpSitios
                btnt.AutoSize = True
                AddHandler btnt.Click, AddressOf btSitio_click
                flpSitios.Controls.Add(btnt)


                'seleccion de app pools involucrados
                For i As Integer = 0 To lbPools.Items.Count - 1
                    ' Case-insensitive substring match, so site ventas selects both VentasPool and
                    ' ventas_api. Nothing here clears earlier selections, so pools picked on
                    ' previous reloads or by hand keep their selection.
                    If lbPools.Items(i).ToString.ToLowerInvariant.Contains(nombre.ToLowerInvariant) Then
                        lbPools.SelectedIndices.Add(i)
                    End If
                Next
            Next

            flpSitios.Refresh()
            Me.Refresh()

        Catch ex As Exception
            ' Every exception in this handler ends up here, not only file or JSON errors, and the
            ' program exits after the message.
            InformationBox.Show("No se encontro el archivo publicados.json o Tiene JSON invalido " & ex.Message & vbLf & ex.StackTrace,
                                  "Error",
                                  "", "", InformationBoxInitialization.FromScopeAndParameters,
                                  InformationBoxButtons.OK, InformationBoxIcon.Error)
            Application.Exit()
        End Try


    End Sub
    ''' <summary>
    ''' Turns inheritance back on for a moved file or folder: a move keeps the access rules the item
    ''' had at its old place, and clearing protection lets it take the rules of its new parent.
    ''' </summary>
    Private Shared Sub resetPerms(dest As String)

        Dim ax As FileSecurity
        Try
            ax = File.GetAccessControl(dest)
        Catch ex As PlatformNotSupportedException
            ' No ACLs on this platform, so there is no inheritance to turn back on.
            Exit Sub
        End Try
        ' isProtected False allows inherited rules; the second argument only matters when
        ' protecting, and explicit rules already on the item remain.
        ax.SetAccessRuleProtection(False, False)

        'Apply new rules
        File.SetAccessControl(dest, ax)

    End Sub
    ''' <summary>
    ''' Kills every w3wp worker process on the machine, not only those of the selected pools, and
    ''' returns one message per process that could not be killed; an empty list means all were
    ''' killed or none were running.
    ''' </summary>
    Private Function killw3wp() As List(Of String)
        Dim result As New List(Of String)
        For Each proc As Process In Process.GetProcessesByName("w3wp")
            Try
                proc.Kill()
                ' Waits for each process to end so the file locks it held are released before the
                ' caller retries its move.
                proc.WaitForExit()
                Thread.Sleep(50)
            Catch ex As Exception
                result.Add($"Error matando proceso {proc.ProcessName} PID: {proc.Id} {vbCrLf}{ex.Message}{vbCrLf}{ex.StackTrace}")
            End Try
        Next

        Return result
    End Function
    ''' <summary>
    ''' Handles both path boxes and does nothing while a publish runs. The dialog starts at the
    ''' box's current path and writes the chosen folder back only on OK.
    ''' </summary>
    Private Sub tbDestino_DoubleClick(sender As TextBox, e As EventArgs) Handles tbDestino.DoubleClick, tbBack.DoubleClick
        If Not Tag Then

            If sender.Equals(tbDestino) Then
                bfd.Title = "Escoger carpeta donde se van a publicar los sitios "
            Else
                bfd.Title = "Escoger carpeta donde se guardara respaldo de los sitios"
            End If
            bfd.RootFolder = sender.Text

            If bfd.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                sender.Text = bfd.SelectedFolder
            End If

        End If
    End Sub

    Private Sub formMain_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' Blocks closing while Tag is True, that is between disabling controls in btSitio_click
        ' and resetting the flag after the work ends.
        If Tag = True Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Publishes one site. After confirmation and a check of the built folder, a background task
    ''' empties the backup, stops pools, moves the live site into the backup and the new build into
    ''' place, restarts pools, drops the site from the list, encrypts connection strings and raises
    ''' the version. Control then returns to the UI thread to re-enable controls and reload.
    ''' </summary>
    Private Async Sub btSitio_click(sender As Button, e As EventArgs)

        Dim sitio As String = sender.Text
        ' Paths derive from the button text, e.g. ventas with the default boxes gives
        ' C:\inetpub\back\ventas, C:\inetpub\wwwroot\ventas and built\ventas relative to the
        ' working directory.
        Dim back As String = Path.Combine(tbBack.Text, sender.Text)
        Dim dest As String = Path.Combine(tbDestino.Text, sender.Text)
        Dim pubb As String = Path.Combine("built", sender.Text)
        ' Counts files and folders of the live site that still failed to move after the fourth
        ' attempt.
        Dim fallados As Long = 0
        ' Stays False in this method, so the If Not coprespaldo block, which holds backup, pool
        ' handling and publish, runs on every publish.
        Dim coprespaldo As Boolean = False

        ' Nothing happens unless OK is chosen; the message shows the three resolved paths.
        Dim result = InformationBox.Show($"Se publicara: {pubb}.{vbCrLf}a {dest}.{vbCrLf}Con respaldo si ya existe en {back}.",
                               "Información",
                               "", "", InformationBoxInitialization.FromScopeAndParameters,
                               InformationBoxButtons.OKCancel, InformationBoxIcon.Question)

        If result = InformationBoxResult.OK Then
                Dim dinfo As DirectoryInfo

                lbPools.Enabled = False
                cbNoCrypt.Enabled = False
                For Each cntrol As Control In flpSitios.Controls()
                    cntrol.Enabled = False
                Next

                ' Set after the controls are disabled and reset only on the two exits below, so
                ' the form cannot be closed mid-publish.
                Tag = True

                ' A missing or empty build counts as done: the entry is removed and saved, and the
                ' reload creates new enabled buttons, which is why the disabled site buttons are
                ' not re-enabled here.
                If (Not Directory.Exists(pubb)) OrElse (Not Directory.EnumerateFileSystemEntries(pubb).Any) Then
                    InformationBox.Show($"No se encontro el sitio {pubb} o está vacio",
                              "Error",
                              "", "", InformationBoxInitialization.FromScopeAndParameters,
                              InformationBoxButtons.OK, InformationBoxIcon.Error)
                    ' Compares the trimmed, lower-cased name before the colon with the lower-cased
                    ' button text; the button text itself is not trimmed.
                    listasitios = listasitios.Where(Function(s) s.Split(":".ToCharArray)(0).Trim.ToLowerInvariant <> sender.Text.ToLowerInvariant).ToArray
                    File.WriteAllText("publicados.json", JsonConvert.SerializeObject(listasitios))
                    lbPools.Enabled = True
                    cbNoCrypt.Enabled = True
                    Tag = False
                    formMain_Load(Me, New EventArgs)
                    Exit Sub
                End If

                Try
                ' All file and IIS work runs off the UI thread. Every control access inside goes
                ' through Me.Invoke, which also makes message boxes hold the work until the user
                ' clicks.
                Await Task.Run(
                    Sub()
                        If Not coprespaldo Then

                            Me.Invoke(Sub() lbProg.Text = "Limpiando Backup")
                            Me.Invoke(Sub() pbProg.Value = 0)
                            ' Empties the backup folder instead of replacing it, so it holds only
                            ' this publish's copy; a file that cannot be deleted throws out of the
                            ' task.
                            If Directory.Exists(back) Then

                                dinfo = New DirectoryInfo(back)
                                For Each fi As FileInfo In dinfo.GetFiles()
                                    fi.Delete()
                                Next
                                For Each di As DirectoryInfo In dinfo.GetDirectories()
                                    di.Delete(True)
                                Next
                            Else
                                Directory.CreateDirectory(back)
                            End If

                        'Matar el/los App pools correspondientes
                        Using mngr As New ServerManager()

                        ' Selected pool names are read on the UI thread and copied into an array
                        ' before the loop.
                        For Each pname As String In Me.Invoke(Function() lbPools.SelectedItems.Cast(Of String).ToArray())
                            Dim ap As ApplicationPool = mngr.ApplicationPools(pname)
                            Try

                                ' Any error reading the state or stopping is swallowed, so a pool
                                ' that will not stop does not prevent the move.
                                If ap.State = ObjectState.Started Then
                                    ap.Stop()
                                ElseIf ap.State = ObjectState.Unknown Then
                                    ' A pool in Unknown state gets half a second before the stop
                                    ' is tried; Stopping or Stopped pools are left as they are.
                                    Thread.Sleep(500)
                                    ap.Stop()
                                End If
                            Catch
                            End Try
                        Next

                        If Directory.Exists(dest) Then


                            'copiar la actual a backup
                            Dim problemas As List(Of String) = New List(Of String)
                            Me.Invoke(Sub() lbProg.Text = "moviendo a backup")
                            Me.Invoke(Sub() pbProg.Value = 10)
                            dinfo = New DirectoryInfo(dest)
                            For Each fi As FileInfo In dinfo.GetFiles()
                                ' web.config stays in the live folder, and so do entries matching
                                ' the reportes and Historia patterns; VB Like treats * as any run
                                ' of characters, backslashes included.
                                If (fi.Name.ToLowerInvariant = "web.config" OrElse fi.FullName Like "*\reportes\*.rpt" OrElse fi.FullName Like "*\Historia\*\*") = False Then
                                    Try
                                        ' Up to four attempts with a rising first argument, 10,
                                        ' 50, 100 and then 250. Each failure kills all w3wp
                                        ' processes and lists any that survived before the next
                                        ' try, and only the fourth failure counts in fallados.
                                        fi.TryToMoveTo(Path.Combine(back, fi.Name), 10, 10)
                                    Catch
                                        problemas = killw3wp()
                                        If problemas?.Count > 0 Then

                                            Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                        End If
                                        Try
                                            fi.TryToMoveTo(Path.Combine(back, fi.Name), 50, 10)
                                        Catch
                                            problemas = killw3wp()
                                            If problemas?.Count > 0 Then

                                                Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                            End If

                                                Try
                                                    fi.TryToMoveTo(Path.Combine(back, fi.Name), 100, 10)
                                                Catch
                                                    problemas = killw3wp()
                                                    If problemas?.Count > 0 Then

                                                        Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                                End If

                                                    Try
                                                        fi.TryToMoveTo(Path.Combine(back, fi.Name), 250, 10)
                                                    Catch
                                                        fallados += 1
                                                    End Try
                                                End Try
                                            End Try
                                        End Try
                                    Else
                                    If (fi.FullName Like "*\reportes\*.rpt") = False AndAlso (fi.FullName Like "*\Historia\*\*") = False Then
                                        ' web.config is copied, not moved, so the live one stays
                                        ' for the Replace during publish; the backup was just
                                        ' emptied, so CopyTo without overwrite does not collide.
                                        fi.CopyTo(Path.Combine(back, fi.Name))
                                    End If
                                End If
                            Next
                            Me.Invoke(Sub() lbProg.Text = "moviendo a backup")
                            Me.Invoke(Sub() pbProg.Value = 20)
                            ' Subfolders follow the same four-attempt escalation as files;
                            ' reportes and Historia folders stay in place with their contents, and
                            ' the TrimEnd only affects the reportes check.
                            For Each di As DirectoryInfo In dinfo.GetDirectories()
                                Try
                                    If (di.FullName.TrimEnd("\".ToCharArray) Like "*\reportes") = False AndAlso (di.FullName Like "*\Historia") = False Then
                                        di.TryToMoveTo(Path.Combine(back, di.Name), 10, 10)
                                    End If
                                Catch
                                    problemas = killw3wp()
                                    If problemas?.Count > 0 Then

                                        Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                End If

                                Try
                                        di.TryToMoveTo(Path.Combine(back, di.Name), 50, 10)
                                    Catch
                                        problemas = killw3wp()
                                        If problemas?.Count > 0 Then

                                            Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                        End If
                                        Try
                                            di.TryToMoveTo(Path.Combine(back, di.Name), 100, 10)
                                        Catch
                                            problemas = killw3wp()
                                            If problemas?.Count > 0 Then

                                                Me.Invoke(Sub() InformationBox.Show($"No se pudieron matar todas las instancias de w3wp.exe.
            haga click en Aceptar para continuar.
            Detalles: {String.Join(vbLf, problemas)}",
                                                          "Error",
                                                          "", "", InformationBoxInitialization.FromScopeAndParameters,
                                                          InformationBoxButtons.OK, InformationBoxIcon.Error))
                                        End If

                                            Try
                                                di.TryToMoveTo(Path.Combine(back, di.Name), 250, 10)
                                            Catch
                                                fallados += 1
                                            End Try
                                        End Try
                                    End Try
                                End Try

                            Next
                        Else
                            ' First publish of this site: there is nothing to back up, so only the
                            ' target folder is created.
                            Directory.CreateDirectory(dest)
                        End If
                        Me.Invoke(Sub() lbProg.Text = "moviendo a backup")
                        Me.Invoke(Sub() pbProg.Value = 40)
                        ' The warning holds the task until OK, which gives time to move the
                        ' leftover items by hand before the new build is moved in.
                        If fallados > 0 Then
                            Me.Invoke(Sub() InformationBox.Show($"No se pudieron mover todos los archivos de:
            {dest} a {back} 
            mueva los archivos faltantes y haga click en Aceptar para continuar",
                                        "Alerta",
                                        "", "", InformationBoxInitialization.FromScopeAndParameters,
                                        InformationBoxButtons.OK, InformationBoxIcon.Warning))
                        End If

                        Try
                            Me.Invoke(Sub() lbProg.Text = "publicando")
                            dinfo = New DirectoryInfo(pubb)

                            ' Items are moved out of the built folder, so the built copy is
                            ' consumed by a successful publish.
                            For Each fi As FileInfo In dinfo.GetFiles()
                                If fi.Name.ToLowerInvariant = "web.config" AndAlso File.Exists(Path.Combine(dest, fi.Name)) Then
                                    ' The kept web.config is overwritten in place by the built one
                                    ' with FileInfo.Replace and no backup file; every other file
                                    ' is moved.
                                    fi.Replace(Path.Combine(dest, fi.Name), Nothing)
                                Else
                                    fi.TryToMoveTo(Path.Combine(dest, fi.Name), 50, 10)
                                End If
                                ' Each moved top-level item, and then the site folder itself, gets
                                ' inheritance turned back on so it picks up the destination's
                                ' permissions.
                                resetPerms(Path.Combine(dest, fi.Name))
                            Next
                            Me.Invoke(Sub() pbProg.Value = 55)
                            For Each di As DirectoryInfo In dinfo.GetDirectories()
                                di.TryToMoveTo(Path.Combine(dest, di.Name), 50, 10)
                                resetPerms(Path.Combine(dest, di.Name))
                            Next
                            Me.Invoke(Sub() pbProg.Value = 95)
                            resetPerms(dest)
                            Me.Invoke(Sub() pbProg.Value = 100)
                            Me.Invoke(Sub() lbProg.Text = "progreso")
                        Catch
                            ' One failing file or folder stops both loops, so every item after it
                            ' stays in the built folder; the warning asks the user to finish by
                            ' hand.
                            Me.Invoke(Sub() InformationBox.Show($"No se pudieron publicar todos los archivos de:
            {pubb} a {dest} 
            mueva los archivos faltantes y haga click en Aceptar para continuar",
                                        "Alerta",
                                        "", "", InformationBoxInitialization.FromScopeAndParameters,
                                        InformationBoxButtons.OK, InformationBoxIcon.Warning))
                    End Try
                    'return pools
                    For Each pname As String In Me.Invoke(Function() lbPools.SelectedItems.Cast(Of String).ToArray())
                        ' Restarts each selected pool that is not running, whether or not the stop
                        ' above succeeded, and swallows errors as before.
                        Dim ap As ApplicationPool = mngr.ApplicationPools(pname)
                        Try
                            If ap.State <> ObjectState.Started Then
                                ap.Start()
                            End If
                        Catch
                        End Try
                    Next
                    Me.Invoke(Sub() pbProg.Value = 100)
                    End Using
                End If

                ' Still inside the task and reached even when the publish loop failed, so a partly
                ' moved site is still removed from the pending list and the file; only an error
                ' that escapes the task skips this.
                listasitios = listasitios.Where(Function(s) s.Split(":".ToCharArray)(0).Trim.ToLowerInvariant <> sender.Text.ToLowerInvariant).ToArray
                File.WriteAllText("publicados.json", JsonConvert.SerializeObject(listasitios))
            ' Encrypts the connectionStrings section of the web.config for the application at
            ' virtual path /sitio with the DPAPI-based provider, unless the no-encrypt box is
            ' checked.
            Dim regiis As String = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\aspnet_regiis.exe"
            Dim regArgs As String = $"-pe ""connectionStrings"" -app ""/{sitio}"" -prov ""DataProtectionConfigurationProvider"""
            Dim scmd As String = $"{regiis} {regArgs}"
            Try
                Dim noencrypt As Boolean
                ' The checkbox is read through Invoke because this code runs on the task's thread.
                Me.Invoke(
                 Sub()
                     noencrypt = cbNoCrypt.CheckState = CheckState.Checked
                 End Sub
                )

                If Not noencrypt Then
                Dim cmd As New System.Diagnostics.Process
                Dim cmdSInfo As New System.Diagnostics.ProcessStartInfo
                cmdSInfo.WindowStyle = ProcessWindowStyle.Hidden
                cmdSInfo.FileName = regiis
                cmdSInfo.Arguments = regArgs
                cmd.StartInfo = cmdSInfo
                cmd.Start()
                ' Waits at most three seconds and does not check the exit code; only a failure to
                ' start the process reaches the warning below.
                cmd.WaitForExit(3000)
            End If


            Catch ex As Exception
                Me.Invoke(Sub() InformationBox.Show($"se intentó encriptar las conecciones en web.config, comando:
            {scmd}
            favor de verificar, correr, datos adicionales: {ex.Message}",
                                      "Alerta",
                                      "", "", InformationBoxInitialization.FromScopeAndParameters,
                                      InformationBoxButtons.OK, InformationBoxIcon.Warning))
            End Try
            ' sitio is the untrimmed button text and must match the part before ":" exactly, including
            ' case, for the version to be raised.
            If versiones.ContainsKey(sitio) Then
                ' Opens a non-pooled connection by alias and reads the highest version_app for
                ' rows whose clave equals the version key, ignoring case. It adds one to every
                ' such row only when that maximum is above zero. E.g. key VTA with version 3
                ' becomes 4, while no matching row gives -1 and a version of 0 stays 0.
                Try
                    Dim ocsb = New OracleConnectionStringBuilder()
                    ocsb.DataSource = "sitiosdb"
                    ocsb.UserID = "concentrador"
                    ocsb.Password = "<db-password>"
                    ocsb.Pooling = False
                    Using con As New OracleConnection(ocsb.ConnectionString)
                        con.Open()
                        Using sup As New OracleCommand("
SELECT NVL (MAX (version_app), -1)
  FROM origenes
 WHERE LOWER (clave) = LOWER ( :sitio)", con)

                            Using upd As New OracleCommand("
UPDATE origenes SET version_app = version_app + 1
WHERE LOWER(clave) = LOWER(:sitio)", con)
                                sup.Parameters.Add(":sitio", versiones(sitio))
                                Using oda As New OracleDataAdapter(sup)
                                    Using dt As New DataTable
                                        oda.Fill(dt)
                                        If dt.Rows(0)(0) > 0 Then
                                            upd.Parameters.Add(":sitio", versiones(sitio))
                                            upd.ExecuteNonQuery()
                                        End If
                                    End Using
                                End Using
                            End Using
                        End Using
                        con.Close()
                    End Using
                Catch ex As Exception
                    Try
                        ' Any failure of the first attempt, a bad alias included, leads to a
                        ' second try with a full connect descriptor. Its query defaults to 0
                        ' instead of -1, which gives the same no-update result for a missing row.
                        Me.Invoke(Sub() InformationBox.Show($"Error en primer intento de actualizar la version de la aplicacion
{sitio} en la tabla concentrador.origenes {ex.Message}
se intentara con cadena hardcoded",
                                  "Advertencia",
                                  "", "", InformationBoxInitialization.FromScopeAndParameters,
                                  InformationBoxButtons.OK, InformationBoxIcon.Warning))
                        Dim ocsb = New OracleConnectionStringBuilder()
                        ocsb.DataSource = "(DESCRIPTION =
    (ADDRESS_LIST =
      (ADDRESS = (PROTOCOL = tcp)(HOST = 10.18.226.220)(PORT = 1521))
      (ADDRESS = (PROTOCOL = tcp)(HOST = 10.18.226.232)(PORT = 1521))
      (ADDRESS = (PROTOCOL = tcp)(HOST = 10.18.226.226)(PORT = 1521))      
    )
    (CONNECT_DATA =
      (SERVICE_NAME = dbprim.sitios.example)
    )
  )"
                        ocsb.UserID = "concentrador"
                        ocsb.Password = "<db-password>"
                        ocsb.Pooling = False
                        Using con As New OracleConnection(ocsb.ConnectionString)
                            con.Open()
                            Using sup As New OracleCommand("
SELECT NVL (MAX (version_app), 0)
  FROM origenes
 WHERE LOWER (clave) = LOWER ( :sitio)", con)

                                Using upd As New OracleCommand("
UPDATE origenes SET version_app = version_app + 1
WHERE LOWER(clave) = LOWER(:sitio)", con)
                                    sup.Parameters.Add(":sitio", versiones(sitio))
                                    Using oda As New OracleDataAdapter(sup)
                                        Using dt As New DataTable
                                            oda.Fill(dt)
                                            If dt.Rows(0)(0) > 0 Then
                                                upd.Parameters.Add(":sitio", versiones(sitio))
                                                upd.ExecuteNonQuery()
                                            End If
                                        End Using
                                    End Using
                                End Using
                            End Using
                            con.Close()
                        End Using

                    Catch ex1 As Exception
                        ' Both attempts failed; the files are published and only the version stays
                        ' unchanged.
                        Me.Invoke(Sub() InformationBox.Show($"No se pudo actualizar la version de la aplicacion
{sitio} en la tabla concentrador.origenes {ex1.Message}
Puede si asi lo desea Actualizarla Manualmente",
                                      "Alerta",
                                      "", "", InformationBoxInitialization.FromScopeAndParameters,
                                      InformationBoxButtons.OK, InformationBoxIcon.Warning))

                    End Try

                End Try
            End If

                    End Sub)
                Catch ex As Exception
                    ' An error that nothing in the work handles, such as a file in the backup that
                    ' cannot be deleted, stops the publish here; the controls are enabled again below.
                    InformationBox.Show($"No se pudo publicar {pubb} a {dest}: {ex.Message}",
                              "Error",
                              "", "", InformationBoxInitialization.FromScopeAndParameters,
                              InformationBoxButtons.OK, InformationBoxIcon.Error)
                End Try

                ' Back on the UI thread after the Await, so controls are touched directly; this
                ' runs after success and after the error message alike.
                lbPools.Enabled = True
                cbNoCrypt.Enabled = True
                For Each cntrol As Control In flpSitios.Controls()
                    cntrol.Enabled = True
                Next

                Tag = False
                ' Rebuilds the buttons from the reduced list, and exits the program if the list is
                ' now empty.
                formMain_Load(Me, New EventArgs)
            End If


    End Sub

    Private Sub lbdest_Click(sender As Object, e As EventArgs) Handles lbdest.Click

    End Sub

    Private Sub tbDestino_TextChanged(sender As Object, e As EventArgs) Handles tbDestino.TextChanged

    End Sub
End Class
