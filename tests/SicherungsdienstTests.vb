''' <summary>
''' Exercises the backup form end to end through the shared MySettings.Default, with real files in a
''' temporary folder. Each test gets a fresh instance, so the constructor resets every setting and
''' creates the target folder, and Dispose deletes the whole tree. Helpers build source folders,
''' save settings before the form loads, call private event handlers by reflection and list archive
''' entries. The assertions pin down the behaviour: BackupArt is a bit sum of CheckBox1 (1, daily),
''' CheckBox2 (2, at start) and CheckBox3 (4, interval), and archives are named from the source
''' folder plus Tag.
''' </summary>
Public Class SicherungsdienstTests
    Implements IDisposable

    Private ReadOnly Einstellungen As Global.GalviTec.My.MySettings = Global.GalviTec.My.MySettings.Default
    ''' <summary>
    ''' A new GUID per instance keeps tests from sharing or colliding on files; sources, target and
    ''' archives all live below it.
    ''' </summary>
    Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "Sicherungsdienst_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Ziel As String = Path.Combine(Ordner, "Ziel")
    ''' <summary>
    ''' Archive name suffix that the tests expect the form to produce for today on this machine,
    ''' prefixed with "1.", "2." or a folder-derived name.
    ''' </summary>
    Private ReadOnly Tag As String = "Sicherung_" & Environment.MachineName & "_" & Now.ToShortDateString & ".zip"

    Public Sub New()
        ' Mono's Reset writes the old values back, so each setting gets its default here.
        For Each Eigenschaft As Configuration.SettingsProperty In Einstellungen.Properties
            ' DefaultValue holds the setting's default as text; ChangeType converts it to the
            ' property's type so the indexer receives a value of the right kind.
            Einstellungen(Eigenschaft.Name) = Convert.ChangeType(Eigenschaft.DefaultValue, Eigenschaft.PropertyType)
        Next
        ' Persisting the defaults means a later Reload or new form sees them instead of values a
        ' previous test saved.
        Einstellungen.Save()
        Directory.CreateDirectory(Ziel)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive delete removes sources, target and every archive the test wrote.
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' Creates Ordner/Name with each listed file, writing the file's relative path as its content;
    ''' nested names like "Sub/b.txt" get their folders first. With no files, only the path is
    ''' returned and no folder is created.
    ''' </summary>
    Private Function Quelle(Name As String, ParamArray Dateien As String()) As String
        Dim Pfad = Path.Combine(Ordner, Name)
        For Each Datei In Dateien
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Pfad, Datei)))
            File.WriteAllText(Path.Combine(Pfad, Datei), Datei)
        Next
        Return Pfad
    End Function

    ''' <summary>
    ''' An empty Quelle1 leaves the reset defaults in place to model a first run. Otherwise the
    ''' settings are saved before the form is constructed, because Show raises Load, which reads
    ''' them and can already back up when Art has the start bit.
    ''' </summary>
    Private Function Gestartet(Optional Quelle1 As String = "", Optional Quelle2 As String = "", Optional Art As Integer = 0) As Frm_Sicherungsdienst
        If Quelle1 <> "" Then
            Einstellungen.FlexX_Datenverzeichnis = Quelle1
            Einstellungen.FlexX_Datenverzeichnis2 = Quelle2
            Einstellungen.BackupOrdner = Ziel
            Einstellungen.BackupArt = Art
            Einstellungen.BackupInaktivitaetsMinuten = 30
            Einstellungen.BackupZeit = "07:15"
            Einstellungen.Save()
        End If
        Dim Form As New Frm_Sicherungsdienst
        Form.Show()
        Return Form
    End Function

    Private Sub Ereignis(Form As Frm_Sicherungsdienst, Name As String, Optional e As EventArgs = Nothing)
        ' Handlers are passed the form as sender, following the WinForms signature; a misspelled
        ' name makes GetMethod return Nothing and the call throw.
        GetType(Frm_Sicherungsdienst).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {Form, If(e, EventArgs.Empty)})
    End Sub

    Private Function Eintraege(Archiv As String) As String()
        Using Zip = ZipFile.OpenRead(Path.Combine(Ziel, Archiv))
            ' Backslashes are turned into slashes and the names sorted, so nested entries and
            ' entry order compare the same way in every assertion.
            Return Zip.Entries.Select(Function(Eintrag) Eintrag.FullName.Replace("\", "/")).OrderBy(Function(Name) Name).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub Start_ErsterLaufNimmtProgrammordner_SonstFelderAusEinstellungen()
        Dim Programmordner = Path.GetDirectoryName(Application.ExecutablePath)
        ' On a first run the form is expected to take the executable's folder as its source and to
        ' switch exclusion on, and Reload proves both were saved.
        Using Form = Gestartet()
            Assert.Equal(Programmordner, Form.Textbox_Quellpfad.Text)
            Assert.True(Form.CheckBox_ausschließen.Checked)
        End Using
        Einstellungen.Reload()
        Assert.Equal(Programmordner, Einstellungen.FlexX_Datenverzeichnis)
        Assert.True(Einstellungen.DateienAusschliessen)

        Dim Quelle1 = Quelle("Daten", "a.txt")
        Einstellungen.DateienAusschliessen = False
        ' Art 6 = 2 + 4, so CheckBox2 and CheckBox3 are checked and the start bit makes Load write
        ' "1." & Tag at once.
        Using Form = Gestartet(Quelle1, Path.Combine(Ordner, "Zweit"), 6)
            Assert.Equal("30", Form.TextBox_Inaktivitaet.Text)
            Assert.Equal(Ziel, Form.TextBox_Datenordner.Text)
            Assert.Equal("07:15", Form.DateTimePicker1.Value.ToShortTimeString)
            Assert.Equal({False, True, True}, {Form.CheckBox1.Checked, Form.CheckBox2.Checked, Form.CheckBox3.Checked})
            Assert.False(Form.CheckBox_ausschließen.Checked)
            Assert.Equal(Quelle1, Form.Textbox_Quellpfad.Text)
            Assert.Equal(Path.Combine(Ordner, "Zweit"), Form.Textbox_Quellpfad2.Text)
            Assert.Equal({"a.txt"}, Eintraege("1." & Tag))
        End Using
    End Sub

    <Fact>
    Public Sub SicherungJetzt_ZweiQuellenMitAusschluss_GebenZweiArchive()
        Einstellungen.DateienAusschliessen = True
        ' With exclusion on, the .exe, .dll, .ico and .tmp files stay out and the subfolder file
        ' keeps its relative path.
        Dim Quelle1 = Quelle("Quelle1", "a.txt", "Sub/b.txt", "x.exe", "y.dll", "z.ico", "t.tmp")
        Using Form = Gestartet(Quelle1, Quelle("Quelle2", "c.txt", "d.exe"))
            Form.Btn_sicherung.PerformClick()
            Assert.Equal({"a.txt", "Sub/b.txt"}, Eintraege("1." & Tag))
            Assert.Equal({"c.txt"}, Eintraege("2." & Tag))
        End Using
    End Sub

    <Fact>
    Public Sub SicherungJetzt_ArtAusOrdnername_ZweiterLaufErsetzt_FehlerImBallon()
        Dim Quelle1 = Quelle("HotelEasy", "a.txt", "x.exe")
        Using Form = Gestartet(Quelle1, Quelle("Easy2", "c.txt"))
            Form.Btn_sicherung.PerformClick()
            ' A source folder named HotelEasy gives archives named after it instead of "1.", and
            ' the second source becomes "2.HotelEasy_".
            Assert.Equal({"a.txt", "x.exe"}, Eintraege("HotelEasy_" & Tag))
            Assert.Equal({"c.txt"}, Eintraege("2.HotelEasy_" & Tag))

            File.WriteAllText(Path.Combine(Quelle1, "neu.txt"), "neu")
            Form.JetztDatenSichernToolStripMenuItem.PerformClick()
            ' A second run on the same day replaces the archive, so it now lists neu.txt;
            ' exclusion is off here, so x.exe stays in.
            Assert.Equal({"a.txt", "neu.txt", "x.exe"}, Eintraege("HotelEasy_" & Tag))

            ' Without the target folder the backup fails; the failure must show in the balloon and
            ' leave the form enabled.
            Directory.Delete(Ziel, True)
            Form.Btn_sicherung.PerformClick()
            Assert.Contains("fehlgeschlagen", Form.NotifyIcon1.BalloonTipText)
            Assert.True(Form.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Speichern_SpeichertBitsumme_VerstecktFensterErstMitZiel()
        Dim Quelle1 = Quelle("Daten", "a.txt")
        ' Mono can't minimize a shown window without a window manager, so this form stays
        ' unshown and gets the events that showing, clicking and minimizing raise.
        Using Form As New Frm_Sicherungsdienst
            Ereignis(Form, "Frm_Sicherungsdienst_Load")
            ' The form is never shown, so Load, the close click and Resize are called directly in
            ' the order that showing and minimizing would raise them.
            Form.SicherungenPlanenToolStripMenuItem.PerformClick()
            Assert.True(Form.ShowInTaskbar)
            Form.Textbox_Quellpfad.Text = Quelle1
            Form.TextBox_Inaktivitaet.Text = "45"
            Form.DateTimePicker1.Value = New Date(2026, 1, 1, 6, 30, 0)
            Form.CheckBox1.Checked = True
            Form.CheckBox3.Checked = True
            Ereignis(Form, "Btn_schließen_Click")
            Ereignis(Form, "Frm_Sicherungsdienst_Resize")
            Assert.Equal(FormWindowState.Normal, Form.WindowState)
            ' With no target, closing keeps the window normal and marks the target box
            ' LightSalmon; it goes to the tray only once a target is set.
            Assert.Equal(Color.LightSalmon, Form.TextBox_Datenordner.BackColor)

            Form.TextBox_Datenordner.Text = Ziel
            Ereignis(Form, "Btn_schließen_Click")
            Ereignis(Form, "Frm_Sicherungsdienst_Resize")
            Assert.False(Form.ShowInTaskbar)
            Assert.True(Form.NotifyIcon1.Visible)
        End Using
        ' CheckBox1 plus CheckBox3 gives 1 + 4 = 5.
        Assert.Equal(5, Einstellungen.BackupArt)

        Using Form As New Frm_Sicherungsdienst
            Ereignis(Form, "Frm_Sicherungsdienst_Load")
            ' A form loading saved settings that include a target starts minimized and shows every
            ' saved value.
            Assert.Equal(FormWindowState.Minimized, Form.WindowState)
            Assert.Equal({"45", Ziel, "06:30", Quelle1}, {Form.TextBox_Inaktivitaet.Text, Form.TextBox_Datenordner.Text, Form.DateTimePicker1.Value.ToShortTimeString, Form.Textbox_Quellpfad.Text})
            Assert.Equal({True, False, True}, {Form.CheckBox1.Checked, Form.CheckBox2.Checked, Form.CheckBox3.Checked})
        End Using
    End Sub

    <Fact>
    Public Sub Intervall_BeiNullWirdGesichertUndNeuGezaehlt()
        Einstellungen.DateienAusschliessen = True
        Dim Quelle1 = Quelle("Daten", "a.txt")
        Using Form = Gestartet(Quelle1, "", 4)
            ' Starting at 2, one tick leaves 1 second and no archive; the next reaches zero, backs
            ' up and reloads 30 minutes × 60 = 1800.
            Form.CountDownRegelmaessig = 2
            Ereignis(Form, "Timer1_Tick")
            Assert.Equal("Nächste Sicherung in 1 Sekunden", Form.lbl_counter.Text)
            Assert.False(File.Exists(Path.Combine(Ziel, "1." & Tag)))
            Ereignis(Form, "Timer1_Tick")
            Assert.True(File.Exists(Path.Combine(Ziel, "1." & Tag)))
            Assert.Equal(30 * 60, Form.CountDownRegelmaessig)

            Directory.Delete(Quelle1, True)
            Form.CountDownRegelmaessig = 1
            Ereignis(Form, "Timer1_Tick")
            Assert.Contains("fehlgeschlagen", Form.NotifyIcon1.BalloonTipText)
            ' A failed interval backup reports in the balloon and keeps both the form and the
            ' timer running.
            Assert.True(Form.Enabled And Form.Timer1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Taeglich_ZurZeitWirdGesichert_DannZehnMinutenSperre()
        Using Form = Gestartet(Quelle("Daten", "a.txt"), "", 1)
            Einstellungen.BackupZeit = Now.ToShortTimeString
            Ereignis(Form, "Timer1_Tick")
            Assert.True(File.Exists(Path.Combine(Ziel, "1." & Tag)))
            Ereignis(Form, "Timer1_Tick")
            ' After the daily backup a 600-second lock starts, and one tick later the label shows
            ' 599.
            Assert.Equal("Keine Sicherung für 599 Sekunden", Form.lbl_counter.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Intervallfeld_WirdZahlZwischen10Und1440()
        Using Form = Gestartet()
            ' Non-numeric text becomes 60; numbers are clamped to 10..1440, and the last value
            ' sets the countdown to 1440 × 60 = 86400 seconds.
            For Each Fall In {({"abc", "60"}), ({"5", "10"}), ({"2000", "1440"})}
                Form.TextBox_Inaktivitaet.Text = Fall(0)
                Ereignis(Form, "TextBox_Inaktivitaet_LostFocus")
                Assert.Equal(Fall(1), Form.TextBox_Inaktivitaet.Text)
            Next
            Assert.Equal(1440 * 60, Form.CountDownRegelmaessig)
        End Using
    End Sub

    <Fact>
    Public Sub Trayklick_ZeigtZusammenfassung_BallonklickOeffnetFenster()
        Dim Quelle1 = Quelle("Daten", "a.txt")
        Using Form = Gestartet(Quelle1)
            ' Art 7 = 1 + 2 + 4, so the summary lists the interval, start and daily lines.
            Einstellungen.BackupArt = 7
            Ereignis(Form, "NotifyIcon1_MouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Equal("Quellpfad: " & Quelle1 & vbNewLine & "Zielpfad: " & Ziel & vbNewLine & vbNewLine &
                         "* Sicherung alle 30 Minuten" & vbNewLine &
                         "* Sicherung sofort beim Start des Dienstes" & vbNewLine &
                         "* Sicherung Täglich um 07:15 Uhr" & vbNewLine, Form.NotifyIcon1.BalloonTipText)
            ' Clicking the balloon restores the window and hides the tray icon.
            Ereignis(Form, "NotifyIcon1_BalloonTipClicked")
            Assert.Equal(FormWindowState.Normal, Form.WindowState)
            Assert.False(Form.NotifyIcon1.Visible)
        End Using
    End Sub
End Class
