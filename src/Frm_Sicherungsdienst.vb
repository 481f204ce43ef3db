' Runs a backup service that lives in the tray and zips one or two source folders into a target
' folder, either as they are or through a filtered copy in the temp directory. Load copies the
' saved settings into the controls, EinstellungenSpeichern writes the controls back, and
' AendereNotify turns the saved settings into balloon text. A backup starts at load (flag 2), from
' the button or tray menu, or from Timer1 at a daily time (flag 1) or every N minutes (flag 4).
' SicherungDurchfuehren handles the first source and, only if it succeeds, calls
' SicherungDurchfuehren2, which reuses the same temp folder and compares its name with
' ErsterSicherungsname. Resize keeps the window open until a source and a target are set, and
' otherwise hides a minimized window in the tray.
Imports System.IO

Public Class Frm_Sicherungsdienst
    ''' <summary>
    ''' Scratch value shared by both source-folder buttons: it holds the text box content from
    ''' before the dialog, so a cancelled or empty choice can be put back.
    ''' </summary>
    Public OldDatenPfad As String
    ''' <summary>
    ''' Lock-out counter for the daily backup, in timer ticks; while it is above zero the daily time
    ''' check is skipped.
    ''' </summary>
    Public CountDown As Integer = 0
    ''' <summary>
    ''' Ticks left until the next interval backup; it is set to minutes × 60 at load, on leaving the
    ''' minutes box and after each interval backup.
    ''' </summary>
    Public CountDownRegelmaessig As Integer = 0
    ''' <summary>
    ''' Set on the first Load so the start-up work runs only once.
    ''' </summary>
    Private Geladen As Boolean
    ''' <summary>
    ''' Archive name from the latest first-source backup; SicherungDurchfuehren2 compares its own
    ''' name with it to avoid overwriting that archive.
    ''' </summary>
    Private ErsterSicherungsname As String

    Private Sub Farbverlauf_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' One is subtracted so the border rectangle drawn below fits inside the client area.
        Dim myWidth As Integer = DirectCast(sender, Control).Width - 1
        Dim myHeight As Integer = DirectCast(sender, Control).Height - 1
        Dim startX As Integer = 0
        Dim startY As Integer = 0

        ' The gradient's end point lies at twice the width, so the right edge gets only about
        ' halfway from BackColor to white.
        Using Verlauf As New System.Drawing.Drawing2D.LinearGradientBrush(
        New Point(startX, startY),
        New Point(startX + (myWidth * 2), startY),
        DirectCast(sender, Control).BackColor, Color.White), Rahmen As New System.Drawing.Pen(Color.Gray, 1)
            e.Graphics.FillRectangle(Verlauf, startX, startY, myWidth, myHeight)
            e.Graphics.DrawRectangle(Rahmen, New Rectangle(startX, startY, myWidth, myHeight))
        End Using
    End Sub

    Private Sub Btn_schließen_Click(sender As Object, e As EventArgs) Handles Btn_schließen.Click
        ' Saving before minimizing means the Resize handler sees the new source and target when it
        ' decides whether to hide the window in the tray.
        EinstellungenSpeichern()
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub SicherungenPlanenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SicherungenPlanenToolStripMenuItem.Click
        ' Showing the taskbar button and hiding the tray icon reverses what Resize does when it
        ' sends the window to the tray.
        Me.ShowInTaskbar = True
        NotifyIcon1.Visible = False
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClicked
        Me.ShowInTaskbar = True
        NotifyIcon1.Visible = False
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        ' Only the left button rebuilds and shows the summary balloon, so a right click is left to
        ' the tray icon's menu.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            AendereNotify()
            NotifyIcon1.ShowBalloonTip(30000)
        End If


    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick 'Ausgeblendet damit nicht versehentlich das Beenden ausgelöst wird
    End Sub

    Private Sub Frm_Sicherungsdienst_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close asks for confirmation and saves; other close reasons, such as a system
        ' shutdown, skip straight to hiding the tray icon.
        If e.CloseReason = CloseReason.UserClosing Then
            Dim msgResult = MessageBox.Show("Möchten Sie den Sicherungsdienst wirklich beenden?", "Sicherungsdienst beenden",
                                            MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If msgResult = DialogResult.No Then
                ' Cancelling keeps the service running; the tray icon is not touched on this path.
                e.Cancel = True
                Exit Sub
            Else
                EinstellungenSpeichern()
            End If
        End If
        NotifyIcon1.Visible = False
    End Sub
    Private Sub Frm_Sicherungsdienst_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Releasing the OemQuestion key ends the process at once with End, without the close
        ' prompt and without saving settings.
        If e.KeyValue = Keys.OemQuestion Then End
    End Sub

    Private Sub Frm_Sicherungsdienst_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Mono raises Load again whenever ShowInTaskbar recreates the window; the start runs once.
        If Geladen Then Exit Sub
        Geladen = True
        ' Anwendung_läuft counts processes with this module's name, so a second instance sees
        ' itself plus the first and quits before it loads any settings.
        If Anwendung_läuft(System.Diagnostics.Process.GetCurrentProcess.MainModule.ModuleName) Then
            NotifyIcon1.Visible = False
            Application.Exit()
            NotifyIcon1.Visible = False
            End
        End If
        Me.WindowState = FormWindowState.Minimized
        ' BackupZeit is stored as a short time string by EinstellungenSpeichern and parsed back
        ' here, so both steps depend on the same culture's time format.
        TextBox_Inaktivitaet.Text = My.Settings.BackupInaktivitaetsMinuten.ToString
        TextBox_Datenordner.Text = My.Settings.BackupOrdner
        DateTimePicker1.Value = DateTime.Parse(My.Settings.BackupZeit)
        ' BackupArt is a sum of flags (4 = every N minutes, 2 = at start, 1 = daily) and is taken
        ' apart from the largest flag down; for example 5 checks CheckBox3, drops to 1, skips
        ' CheckBox2 and checks CheckBox1.
        Dim Backupart As Integer = My.Settings.BackupArt
        If Backupart >= 4 Then
            CheckBox3.Checked = True
            Backupart -= 4
        End If
        If Backupart >= 2 Then
            CheckBox2.Checked = True
            Backupart -= 2
        End If
        If Backupart >= 1 Then
            CheckBox1.Checked = True
        End If
        CheckBox_ausschließen.Checked = My.Settings.DateienAusschliessen
        ' The interval countdown starts from the saved minutes, e.g. 60 minutes gives 3600 ticks.
        CountDownRegelmaessig = My.Settings.BackupInaktivitaetsMinuten * 60

        Textbox_Quellpfad.Text = My.Settings.FlexX_Datenverzeichnis
        ' With no first source saved, the program's own folder becomes the source, the exclusion
        ' filter is switched on, and both are saved at once so Resize no longer forces the window
        ' open.
        If Textbox_Quellpfad.Text = "" Then
            Textbox_Quellpfad.Text = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
            CheckBox_ausschließen.Checked = True
            My.Settings.DateienAusschliessen = True
            My.Settings.FlexX_Datenverzeichnis = Textbox_Quellpfad.Text
            My.Settings.Save()
        End If
        Textbox_Quellpfad2.Text = My.Settings.FlexX_Datenverzeichnis2
        AendereNotify()
        NotifyIcon1.ShowBalloonTip(30000)
        ' The start-up backup follows the check box just loaded from flag 2, not the setting
        ' itself.
        If CheckBox2.Checked Then SicherungDurchfuehren()
    End Sub

    Private Sub Frm_Sicherungsdienst_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The source is checked first and the target second, so only one missing setting is marked
        ' in salmon at a time while the window is held in the Normal state.
        If My.Settings.FlexX_Datenverzeichnis = "" Then 'es reicht eine einzige Notwendige Einstellung zuerst
            Me.WindowState = FormWindowState.Normal
            Textbox_Quellpfad.BackColor = Color.LightSalmon
        Else
            Textbox_Quellpfad.BackColor = Color.White
            If My.Settings.BackupOrdner = "" Then 'es reicht eine einzige Notwendige Einstellung als nächstes
                Me.WindowState = FormWindowState.Normal
                TextBox_Datenordner.BackColor = Color.LightSalmon
            Else 'jetzt ist alles eingestellt, also minimieren & unsichtbar
                TextBox_Datenordner.BackColor = Color.White
                ' Only a minimized, fully set-up window moves to the tray; a window the user has
                ' restored stays on the taskbar.
                If Me.WindowState = FormWindowState.Minimized Then
                    Me.ShowInTaskbar = False
                    Me.WindowState = FormWindowState.Minimized
                    NotifyIcon1.Visible = True
                    AendereNotify()
                    NotifyIcon1.ShowBalloonTip(30000)
                End If
            End If
        End If

    End Sub

    Private Sub JetztDatenSichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JetztDatenSichernToolStripMenuItem.Click
        Me.ShowInTaskbar = True
        NotifyIcon1.Visible = False
        Me.WindowState = FormWindowState.Normal
        ' PerformClick runs Btn_sicherung_Click, which saves the settings, checks the source and
        ' target, minimizes the window and starts the backup.
        Btn_sicherung.PerformClick()
    End Sub

    Public Function Anwendung_läuft(ByVal Dateiname As String) As Boolean
        Try
            ' The count includes the calling process, so more than one means another instance with
            ' the same executable name is running.
            Return System.Diagnostics.Process.GetProcessesByName _
                (IO.Path.GetFileNameWithoutExtension(Dateiname)).Length > 1
        Catch ex As Exception
            ' Any failure while listing processes is treated as no other instance.
            Anwendung_läuft = False
        End Try
    End Function

    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub Btn_Pfadaendern_Click(sender As Object, e As EventArgs) Handles Btn_Pfadaendern.Click
        Dim OldTextField As String = TextBox_Datenordner.Text
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        ' A cancelled dialog leaves the text as it was; the next line only puts back the old value
        ' if the box has ended up empty.
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then TextBox_Datenordner.Text = FolderBrowserDialog1.SelectedPath
        If TextBox_Datenordner.Text = "" Then TextBox_Datenordner.Text = OldTextField
        ' Target plus "\" is compared against the source plus a trailing backslash, to reject a
        ' target equal to or inside the source. Otherwise each archive would include all earlier
        ' ones. Example: source "C:\Data" and target "C:\Data\Backup" give "C:\Data\Backup\", which
        ' starts with "C:\Data\", while "C:\Data2" does not. With no source set the prefix is empty
        ' and every target is rejected.
        Dim Datenverzeichnis As String = My.Settings.FlexX_Datenverzeichnis
        If Datenverzeichnis <> "" And Microsoft.VisualBasic.Right(Datenverzeichnis, 1) <> "\" Then Datenverzeichnis += "\"
        If Microsoft.VisualBasic.Left(TextBox_Datenordner.Text & "\", Len(Datenverzeichnis)) = Datenverzeichnis Then
            MessageBox.Show("Achtung, Sie sollten keinesfalls die Sicherung in den TorleVia FlexX Datenordner machen, da sich sonst die Datenmenge bei jeder Sicherung potenziert." & vbNewLine & vbNewLine & "Wählen Sie einen anderen Sicherungsordner!",
                            "Ordner nicht zulässig", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TextBox_Datenordner.Text = ""
        End If
        ' A rejected target was blanked above, so its salmon marking stays until a valid folder is
        ' chosen.
        If TextBox_Datenordner.Text <> "" Then TextBox_Datenordner.BackColor = Color.White

    End Sub

    Private Sub Btn_sicherung_Click(sender As Object, e As EventArgs) Handles Btn_sicherung.Click
        EinstellungenSpeichern()
        ' The settings were just written from the controls, so this check uses what is on screen
        ' right now.
        If My.Settings.FlexX_Datenverzeichnis = "" Or My.Settings.BackupOrdner = "" Then
            MessageBox.Show("Sie müssen zuerst Quell- und Zielordner angeben! Ersten Quellordner zuerst befüllen!",
                            "Informationen fehlen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Me.WindowState = FormWindowState.Minimized
        ' The window is minimized first, so Resize can hide it in the tray while the backup shows
        ' its progress balloons.
        SicherungDurchfuehren()
    End Sub

    Public Sub EinstellungenSpeichern()
        ' Putting "0" in front turns an empty box into 0 instead of failing; "15" becomes "015",
        ' which is 15.
        My.Settings.BackupInaktivitaetsMinuten = CInt("0" + TextBox_Inaktivitaet.Text)
        My.Settings.BackupOrdner = TextBox_Datenordner.Text
        My.Settings.BackupZeit = DateTimePicker1.Value.ToShortTimeString
        ' The text box content is stored exactly as shown, so a trailing backslash stored by
        ' Btn_quellpfad_Click may be lost here; the backup code trims the backslash either way.
        My.Settings.FlexX_Datenverzeichnis = Textbox_Quellpfad.Text
        My.Settings.FlexX_Datenverzeichnis2 = Textbox_Quellpfad2.Text
        My.Settings.DateienAusschliessen = CheckBox_ausschließen.Checked
        ' The flags are added up again in the same way Load and AendereNotify take them apart,
        ' e.g. all three boxes give 7.
        Dim Backupart As Integer = 0
        If CheckBox1.Checked = True Then Backupart += 1
        If CheckBox2.Checked = True Then Backupart += 2
        If CheckBox3.Checked = True Then Backupart += 4
        My.Settings.BackupArt = Backupart

        My.Settings.Save()
        ' The balloon text is rebuilt from the settings just saved, so it always shows the stored
        ' state and not unsaved edits.
        AendereNotify()
    End Sub

    Private Sub Btn_quellpfad_Click(sender As Object, e As EventArgs) Handles Btn_quellpfad.Click
        OldDatenPfad = Textbox_Quellpfad.Text
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then Textbox_Quellpfad.Text = FolderBrowserDialog1.SelectedPath
        If Textbox_Quellpfad.Text = "" Then Textbox_Quellpfad.Text = OldDatenPfad
        If Textbox_Quellpfad.Text = "" Then Exit Sub

        ' Paths under four characters, such as a drive root like "C:\" (three characters), are
        ' rejected.
        If Textbox_Quellpfad.Text.Length < 4 Then
            MessageBox.Show("Sie müssen den korrekten Datenordner wählen.",
                            "Datenordner wählen", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' A path ending in any of these four five-character endings counts as a system folder, as
        ' the message says, and is not saved.
        If Microsoft.VisualBasic.Right(Textbox_Quellpfad.Text, 5) = "ndows" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad.Text, 5) = "ramme" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad.Text, 5) = "(x86)" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad.Text, 5) = "Files" Then
            MessageBox.Show("Sie müssen den TorleVia FlexX Datenordner wählen. Systemordner sind nicht möglich.",
                            "Datenordner wählen", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        My.Settings.FlexX_Datenverzeichnis = Textbox_Quellpfad.Text
        ' The source chosen here is stored with a trailing backslash.
        If Microsoft.VisualBasic.Right(My.Settings.FlexX_Datenverzeichnis, 1) <> "\" Then My.Settings.FlexX_Datenverzeichnis += "\"
        ' The first source is saved at once, unlike the other fields, which are only written by
        ' EinstellungenSpeichern.
        My.Settings.Save()
        If Textbox_Quellpfad.Text <> "" Then Textbox_Quellpfad.BackColor = Color.White
        ' A source path containing this keyword, compared in upper case, switches the exclusion
        ' filter on; it is never switched off here.
        If InStr(UCase(Textbox_Quellpfad.Text), "FLEXX") <> 0 Then CheckBox_ausschließen.Checked = True
    End Sub

    Public Sub SicherungDurchfuehren()
        ' Both the first source and the target must be set; an empty value ends the call without a
        ' balloon or disabling the form.
        If My.Settings.FlexX_Datenverzeichnis = "" Then Exit Sub
        If My.Settings.BackupOrdner = "" Then Exit Sub
        NotifyIcon1.Text = "TorleVia Sicherungsdienst sichert gerade ..."
        ' The form stays disabled until each exit path below enables it again, so no input can
        ' start a second backup halfway through.
        Me.Enabled = False
        Dim sicherungsname As String
        ' The archive prefix comes from the first of three keywords found in the lowercased source
        ' path; if none is found the prefix marks the first source. Example: a source containing
        ' the third keyword on machine PC1 gives "Auftrag_Sicherung_PC1_<date>.zip".
        If InStr(LCase(My.Settings.FlexX_Datenverzeichnis), "flexx") <> 0 Then
            sicherungsname = "FlexX_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        ElseIf InStr(LCase(My.Settings.FlexX_Datenverzeichnis), "easy") <> 0 Then
            sicherungsname = "HotelEasy_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        ElseIf InStr(LCase(My.Settings.FlexX_Datenverzeichnis), "auftrag") <> 0 Then
            sicherungsname = "Auftrag_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        Else 'Unbekannter Ordnername
            sicherungsname = "1.Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        End If
        ' A short date with slashes would put folders into the name.
        sicherungsname = sicherungsname.Replace("/", "-")
        ' This is recorded before the backup runs, so SicherungDurchfuehren2 compares with today's
        ' first name even if this run fails.
        ErsterSicherungsname = sicherungsname
        NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " wird durchgeführt ..."
        NotifyIcon1.ShowBalloonTip(30000)
        Dim Quellpfad As String = ""

        If CheckBox_ausschließen.Checked = True Then 'Sicherung in einen temporären Ordner ohne Exe-Dateien 
            Quellpfad = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FlexXSicherung")
            Try
                ' Deleting fails when the folder does not exist yet, and that error is ignored so
                ' a first run goes on to create it.
                System.IO.Directory.Delete(Quellpfad, True)
            Catch ex As Exception
            End Try
            If Not System.IO.Directory.Exists(Quellpfad) Then
                System.IO.Directory.CreateDirectory(Quellpfad)
            End If
            Try
                ' Trimming the backslash makes the root length below the same whether or not the
                ' setting ends in one.
                Dim FileNames As String() = System.IO.Directory.GetFiles(My.Settings.FlexX_Datenverzeichnis.TrimEnd("\"c), "*.*", System.IO.SearchOption.AllDirectories)
                Dim strQuelldatei As String = ""
                Dim strRechtsAlsQuellpfad As String = ""
                Dim strNeuerDateiname As String = ""
                Dim strNeuerPfad As String = ""
                For Each strQuelldatei In FileNames
                    ' The source root and one separator are cut off to get the path relative to
                    ' the source. Example: root "C:\Data" (7 characters) and file
                    ' "C:\Data\Sub\a.txt" (17) keep 17 − 7 − 1 = 9 characters, "Sub\a.txt".
                    strRechtsAlsQuellpfad = Microsoft.VisualBasic.Right(strQuelldatei, Len(strQuelldatei) - Len(My.Settings.FlexX_Datenverzeichnis.TrimEnd("\"c)) - 1)
                    ' The tests look for these pieces anywhere in the full path, not just at its
                    ' end, so "\Hand" also matches any folder or file whose name starts with Hand,
                    ' and ".exe" matches anywhere in the name.
                    If (InStr(strQuelldatei, "\Download\") = 0) And (InStr(strQuelldatei, "\Hand") = 0) And (InStr(strQuelldatei, "\PDF\") = 0) And (InStr(strQuelldatei, "\Mobile\") = 0) And (InStr(strQuelldatei, "\Temp\") = 0) And (InStr(strQuelldatei, ".exe") = 0) And (InStr(strQuelldatei, ".ico") = 0) And (InStr(strQuelldatei, ".tmp") = 0) And (InStr(strQuelldatei, ".dll") = 0) Then 'wenn nicht eine exe, dll, ico - Datei oder bestimmter Ordner
                        strNeuerDateiname = System.IO.Path.GetFileName(strRechtsAlsQuellpfad)
                        ' This is the relative folder with its trailing backslash, e.g. "Sub\"; a
                        ' file directly in the root gives "", and Combine then points at the temp
                        ' root.
                        strNeuerPfad = Microsoft.VisualBasic.Left(strRechtsAlsQuellpfad, Len(strRechtsAlsQuellpfad) - Len(strNeuerDateiname))
                        If Not System.IO.Directory.Exists(System.IO.Path.Combine(Quellpfad, strNeuerPfad)) Then
                            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(Quellpfad, strNeuerPfad))
                        End If
                        FileCopy(strQuelldatei, System.IO.Path.Combine(Quellpfad, strRechtsAlsQuellpfad))
                    End If
                Next
            Catch
                ' Err.Description carries the message from the exception caught here; leaving at
                ' this point also skips the second source.
                NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " fehlgeschlagen!" & vbNewLine & Err.Description
                NotifyIcon1.ShowBalloonTip(30000)
                Me.Enabled = True
                Exit Sub
            End Try


        Else                                                'Sicherung in den Originalordner ohne Ausschluss der exe-Dateien

            Quellpfad = My.Settings.FlexX_Datenverzeichnis
        End If

        Try
            ' includeBaseDirectory False stores entries relative to the source folder; entry names
            ' are encoded with Encoding.GetEncoding(850).
            System.IO.Compression.ZipFile.CreateFromDirectory(Quellpfad, System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname), System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding(850))
        Catch
            ' CreateFromDirectory fails if the archive already exists, for example from a second
            ' backup on the same day under the same name, so the old file is deleted and the
            ' archive is built once more.
            Try
                System.IO.File.Delete(System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname))
                System.IO.Compression.ZipFile.CreateFromDirectory(Quellpfad, System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname), System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding(850))
            Catch
                NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " fehlgeschlagen!" & vbNewLine & Err.Description
                NotifyIcon1.ShowBalloonTip(30000)
                Me.Enabled = True
                Exit Sub
            End Try
        End Try

        NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " abgeschlossen!"
        NotifyIcon1.ShowBalloonTip(30000)
        Me.Enabled = True

        ' The second source is backed up only when the first one succeeded, because every failure
        ' path above leaves before this line.
        SicherungDurchfuehren2()
    End Sub

    Public Sub SicherungDurchfuehren2()
        ' It runs only if a second source and a target are set; otherwise it leaves without
        ' changing the form.
        If My.Settings.FlexX_Datenverzeichnis2 = "" Then Exit Sub
        If My.Settings.BackupOrdner = "" Then Exit Sub
        NotifyIcon1.Text = "TorleVia Sicherungsdienst sichert gerade ..."
        Me.Enabled = False
        Dim sicherungsname As String
        If InStr(LCase(My.Settings.FlexX_Datenverzeichnis2), "flexx") <> 0 Then
            sicherungsname = "FlexX_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        ElseIf InStr(LCase(My.Settings.FlexX_Datenverzeichnis2), "easy") <> 0 Then
            sicherungsname = "HotelEasy_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        ElseIf InStr(LCase(My.Settings.FlexX_Datenverzeichnis2), "auftrag") <> 0 Then
            sicherungsname = "Auftrag_Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        Else 'Unbekannter Ordnername
            ' Without a keyword the prefix marks the second source, so it cannot clash with the
            ' first source's fallback name.
            sicherungsname = "2.Sicherung_" + Environment.MachineName + "_" + Now.ToShortDateString + ".zip"
        End If
        sicherungsname = sicherungsname.Replace("/", "-")
        ' Both sources with the same kind would otherwise write the same archive.
        If sicherungsname = ErsterSicherungsname Then sicherungsname = "2." + sicherungsname
        NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " wird durchgeführt ..."
        NotifyIcon1.ShowBalloonTip(30000)
        Dim Quellpfad As String = ""

        If CheckBox_ausschließen.Checked = True Then 'Sicherung in einen temporären Ordner ohne Exe-Dateien 
            ' This is the same temp folder as the first source uses; the first archive is already
            ' written by now, and the folder is cleared again below.
            Quellpfad = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FlexXSicherung")
            Try
                System.IO.Directory.Delete(Quellpfad, True)
            Catch ex As Exception
            End Try
            If Not System.IO.Directory.Exists(Quellpfad) Then
                System.IO.Directory.CreateDirectory(Quellpfad)
            End If
            Try
                Dim FileNames As String() = System.IO.Directory.GetFiles(My.Settings.FlexX_Datenverzeichnis2.TrimEnd("\"c), "*.*", System.IO.SearchOption.AllDirectories)
                Dim strQuelldatei As String = ""
                Dim strRechtsAlsQuellpfad As String = ""
                Dim strNeuerDateiname As String = ""
                Dim strNeuerPfad As String = ""
                For Each strQuelldatei In FileNames
                    ' The relative path is cut in the same way as for the first source, based on
                    ' the second root with its backslash trimmed.
                    strRechtsAlsQuellpfad = Microsoft.VisualBasic.Right(strQuelldatei, Len(strQuelldatei) - Len(My.Settings.FlexX_Datenverzeichnis2.TrimEnd("\"c)) - 1)
                    If (InStr(strQuelldatei, "\Download\") = 0) And (InStr(strQuelldatei, "\Hand") = 0) And (InStr(strQuelldatei, "\PDF\") = 0) And (InStr(strQuelldatei, "\Mobile\") = 0) And (InStr(strQuelldatei, "\Temp\") = 0) And (InStr(strQuelldatei, ".exe") = 0) And (InStr(strQuelldatei, ".ico") = 0) And (InStr(strQuelldatei, ".tmp") = 0) And (InStr(strQuelldatei, ".dll") = 0) Then 'wenn nicht eine exe, dll, ico - Datei oder bestimmter Ordner
                        strNeuerDateiname = System.IO.Path.GetFileName(strRechtsAlsQuellpfad)
                        strNeuerPfad = Microsoft.VisualBasic.Left(strRechtsAlsQuellpfad, Len(strRechtsAlsQuellpfad) - Len(strNeuerDateiname))
                        If Not System.IO.Directory.Exists(System.IO.Path.Combine(Quellpfad, strNeuerPfad)) Then
                            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(Quellpfad, strNeuerPfad))
                        End If
                        FileCopy(strQuelldatei, System.IO.Path.Combine(Quellpfad, strRechtsAlsQuellpfad))
                    End If
                Next
            Catch
                NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " fehlgeschlagen!" & vbNewLine & Err.Description
                NotifyIcon1.ShowBalloonTip(30000)
                Me.Enabled = True
                Exit Sub
            End Try


        Else                                                'Sicherung in den Originalordner ohne Ausschluss der exe-Dateien

            Quellpfad = My.Settings.FlexX_Datenverzeichnis2
        End If

        Try
            System.IO.Compression.ZipFile.CreateFromDirectory(Quellpfad, System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname), System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding(850))
        Catch
            Try
                ' As for the first source, an archive that already exists is deleted and the
                ' archive is built once more; a second failure ends the run with the error in the
                ' balloon.
                System.IO.File.Delete(System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname))
                System.IO.Compression.ZipFile.CreateFromDirectory(Quellpfad, System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname), System.IO.Compression.CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding(850))
            Catch
                NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " fehlgeschlagen!" & vbNewLine & Err.Description
                NotifyIcon1.ShowBalloonTip(30000)
                Me.Enabled = True
                Exit Sub
            End Try
        End Try

        NotifyIcon1.BalloonTipText = "Sicherung in " & System.IO.Path.Combine(My.Settings.BackupOrdner, sicherungsname) & " abgeschlossen!"
        NotifyIcon1.ShowBalloonTip(30000)
        Me.Enabled = True

    End Sub

    Public Sub AendereNotify()
        ' Only the first source and the target are listed; the second source does not appear in
        ' the summary.
        NotifyIcon1.BalloonTipText = "Quellpfad: " & My.Settings.FlexX_Datenverzeichnis & vbNewLine & "Zielpfad: " & My.Settings.BackupOrdner & vbNewLine & vbNewLine
        Dim Backupart As Integer = My.Settings.BackupArt
        ' The flags are decoded in the same order as in Load, e.g. 3 lists start-up and daily but
        ' no interval line.
        If Backupart >= 4 Then
            NotifyIcon1.BalloonTipText += "* Sicherung alle " & My.Settings.BackupInaktivitaetsMinuten.ToString & " Minuten" & vbNewLine
            Backupart -= 4
        End If
        If Backupart >= 2 Then
            NotifyIcon1.BalloonTipText += "* Sicherung sofort beim Start des Dienstes" & vbNewLine
            Backupart -= 2
        End If
        If Backupart >= 1 Then
            NotifyIcon1.BalloonTipText += "* Sicherung Täglich um " & My.Settings.BackupZeit & " Uhr" & vbNewLine
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The interval mode follows the live check box, not the saved BackupArt.
        If CheckBox3.Checked = True Then
            'Sicherungen alle xy Minuten durchführen
            CountDownRegelmaessig -= 1
            lbl_counter.Text = "Nächste Sicherung in " & CountDownRegelmaessig & " Sekunden"
            ' The timer is stopped while the backup runs and restarted afterwards, and the
            ' countdown is set again from the saved minutes, e.g. 30 minutes gives 1800.
            If CountDownRegelmaessig = 0 Then
                Timer1.Enabled = False
                SicherungDurchfuehren()
                CountDownRegelmaessig = My.Settings.BackupInaktivitaetsMinuten * 60
                Timer1.Enabled = True
            End If
        End If

        ' After a daily backup CountDown holds 600 ticks, and the time check below is skipped
        ' until it reaches zero; the interval branch above writes to the same label first, so this
        ' text takes its place.
        If CountDown > 0 Then
            CountDown -= 1
            lbl_counter.Text = "Keine Sicherung für " & CountDown & " Sekunden"
        Else
            Dim Jetzt As Date = Now
            ' The short time string changes only once a minute, so it matches on every tick during
            ' that minute; the 600-tick lock-out set below stops repeat backups in that window.
            If Jetzt.ToShortTimeString = My.Settings.BackupZeit And CheckBox1.Checked = True Then
                Timer1.Enabled = False
                CountDown = 60 * 10
                SicherungDurchfuehren()
                Timer1.Enabled = True
            End If
        End If

    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged

    End Sub

    Private Sub CheckBox_ausschließen_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_ausschließen.CheckedChanged

    End Sub

    Private Sub TextBox_Inaktivitaet_LostFocus(sender As Object, e As EventArgs) Handles TextBox_Inaktivitaet.LostFocus
        ' Anything that is not numeric becomes 60 minutes before the range checks.
        If Not IsNumeric(TextBox_Inaktivitaet.Text) Then
            TextBox_Inaktivitaet.Text = "60"
        End If
        TextBox_Inaktivitaet.Text = CInt(TextBox_Inaktivitaet.Text).ToString
        ' The value is kept between 10 and 1440 minutes; for example "5" becomes "10", and the
        ' countdown below becomes 600.
        If CInt(TextBox_Inaktivitaet.Text) < 10 Then 'minimum 10 Minuten
            TextBox_Inaktivitaet.Text = "10"
        End If
        If CInt(TextBox_Inaktivitaet.Text) > 1440 Then '24h max.
            TextBox_Inaktivitaet.Text = "1440"
        End If
        ' A new interval restarts the countdown at once, even before the settings are saved.
        CountDownRegelmaessig = CInt(TextBox_Inaktivitaet.Text) * 60
    End Sub

    Private Sub Btn_quellpfad2_Click(sender As Object, e As EventArgs) Handles Btn_quellpfad2.Click
        ' Works like Btn_quellpfad_Click for the second source and uses the same OldDatenPfad
        ' scratch field.
        OldDatenPfad = Textbox_Quellpfad2.Text
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then Textbox_Quellpfad2.Text = FolderBrowserDialog1.SelectedPath
        If Textbox_Quellpfad2.Text = "" Then Textbox_Quellpfad2.Text = OldDatenPfad
        If Textbox_Quellpfad2.Text = "" Then Exit Sub

        If Textbox_Quellpfad2.Text.Length < 4 Then
            MessageBox.Show("Sie müssen den korrekten Datenordner wählen.",
                            "Datenordner wählen", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If Microsoft.VisualBasic.Right(Textbox_Quellpfad2.Text, 5) = "ndows" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad2.Text, 5) = "ramme" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad2.Text, 5) = "(x86)" Or Microsoft.VisualBasic.Right(Textbox_Quellpfad2.Text, 5) = "Files" Then
            MessageBox.Show("Sie müssen den TorleVia FlexX oder Hotel Easy Datenordner wählen. Systemordner sind nicht möglich.",
                            "Datenordner wählen", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        My.Settings.FlexX_Datenverzeichnis2 = Textbox_Quellpfad2.Text
        ' Like the first source, the second is saved with a trailing backslash, which the backup
        ' code trims again.
        If Microsoft.VisualBasic.Right(My.Settings.FlexX_Datenverzeichnis2, 1) <> "\" Then My.Settings.FlexX_Datenverzeichnis2 += "\"
        My.Settings.Save()
        If Textbox_Quellpfad2.Text <> "" Then Textbox_Quellpfad2.BackColor = Color.White
        ' The exclusion check box is shared by both sources, so this keyword in the second path
        ' also turns filtering on for the first.
        If InStr(UCase(Textbox_Quellpfad2.Text), "FLEXX") <> 0 Then CheckBox_ausschließen.Checked = True
    End Sub

End Class
