' Hosts a file splitter and joiner in one window that also works as a command-line front end. Load
' first resolves and saves the output folder and binds progress reporters to the progress bar and
' status label. It then reads the command-line arguments: a help, join or split request hides the
' window and posts the work through BeginInvoke, and any other case loads the RTF help text. In
' the window, a dropped file is remembered and split when Partir is clicked, while Unir asks for a
' manifest or first part. Both kinds of run await Splitter methods with the shared reporters and a
' fresh CancellationTokenSource, which the Cancel button signals, while the CLI runners print
' through WriteCli and close the form when done.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows

Public Class FormMain


''' <summary>
''' Path of the last file dropped on the form. The empty string means nothing has been dropped yet,
''' which btnPartir_Click checks before splitting.
''' </summary>
Private dropFile As String = ""
''' <summary>
''' Created in Load and shared by every split and join, from the GUI or the CLI, so they must exist
''' before any Splitter call.
''' </summary>
Private progressPercent As IProgress(Of Integer)
Private progressStatus As IProgress(Of String)
''' <summary>
''' Replaced with a new source at the start of each operation, and btnCancelar_Click cancels
''' whichever one is current. It stays Nothing until the first run.
''' </summary>
Private cts As System.Threading.CancellationTokenSource
''' <summary>
''' Mono raises Load again when ShowInTaskbar recreates the handle; Load's body runs once per form.
''' </summary>
Private loaded As Boolean

<DllImport("kernel32.dll", EntryPoint:="AttachConsole", CharSet:=CharSet.Auto, SetLastError:=True)> _
Private Shared Function AttachConsole(ByVal processId As Integer) As Boolean
End Function
''' <summary>
''' Passing -1 to AttachConsole asks to attach to the console of the parent process, such as the
''' shell that launched the exe.
''' </summary>
Private Const ATTACH_PARENT_PROCESS As Integer = -1

''' <summary>
''' The Boolean returned by AttachConsole is not inspected, so the message-box fallback is taken
''' only when one of these calls throws.
''' </summary>
Private Sub WriteCli(ByVal text As String)
    Try
        AttachConsole(ATTACH_PARENT_PROCESS) ' usa consola de cmd/PowerShell si existe
        ' Sets UTF-8 encoding so that accented characters in the Spanish messages are written as
        ' UTF-8 bytes.
        Console.OutputEncoding = Encoding.UTF8
        Console.WriteLine(text)
    Catch
        MessageBox.Show(text, "WinHacha", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Try
End Sub

Private Function GetCliUsageText() As String
    Return "Uso:" & Environment.NewLine & _
           "  WinHacha.exe <origen> <destino> <tamParteMiB>" & Environment.NewLine & _
           "  WinHacha.exe -join <manifest|part001>" & Environment.NewLine & _
           Environment.NewLine & _
           "Ejemplos:" & Environment.NewLine & _
           "  WinHacha.exe ""C:\tmp\video.mkv"" ""D:\Partes"" 50" & Environment.NewLine & _
           "  WinHacha.exe -join ""D:\Partes\video.manifest"""
End Function

''' <summary>
''' Makes the window invisible (no taskbar button, minimized, fully transparent) before printing
''' usage. Callers post this through BeginInvoke, so the Close happens after Load has returned.
''' </summary>
Private Sub ShowCliUsageAndClose()
    ' Oculta la ventana del formulario porque sólo vamos a escribir en la consola
    Me.ShowInTaskbar = False
    Me.WindowState = FormWindowState.Minimized
    Me.Opacity = 0
    WriteCli(GetCliUsageText())
    Me.Close()
End Sub

' Abre links pulsados en el RichTextBox con el navegador por defecto
Private Sub RichTextBox1_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
    Try
        ' UseShellExecute hands the link text to the shell, which opens it with its default
        ' handler. Any failure is swallowed, so a bad link simply does nothing.
        Process.Start(New ProcessStartInfo() With {.FileName = e.LinkText, .UseShellExecute = True})
    Catch
    End Try
End Sub

Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If loaded Then Exit Sub
    loaded = True
    ' Asegurar carpeta de salida válida
    Dim outDir As String = My.Settings.OutDir
    ' A blank setting falls back to a Partes folder on the desktop. Environment variables are
    ' expanded afterwards, so a stored value such as %USERPROFILE%\Partes resolves here.
    If String.IsNullOrWhiteSpace(outDir) Then
        outDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Partes")
    End If
    outDir = Environment.ExpandEnvironmentVariables(outDir)

    ' Three levels of fallback: the requested folder, then LocalApplicationData\WinHacha\Partes
    ' when access is denied, then a folder the user picks for any other error.
    Try
        Directory.CreateDirectory(outDir)
    Catch ex As UnauthorizedAccessException
        ' Fallback al perfil del usuario
        Dim fallback As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WinHacha\Partes")
        Directory.CreateDirectory(fallback)
        MessageBox.Show($"Sin permisos para '{outDir}'. Usaré: {fallback}")
        outDir = fallback
    Catch ex As Exception
        ' Último recurso: pedir la carpeta al usuario
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Elige carpeta de salida para las partes"
            If dlg.ShowDialog() = DialogResult.OK Then
                outDir = dlg.SelectedPath
                Directory.CreateDirectory(outDir)
            Else
                ' If the user cancels the picker, the original exception is rethrown out of Load
                ' and nothing below runs.
                Throw
            End If
        End Using
    End Try

    ' Writes back the resolved, already expanded path, so later runs and Splitter calls use the
    ' folder that was actually created.
    My.Settings.OutDir = outDir
    My.Settings.Save()

    ' Habilitar drag&drop
    Me.AllowDrop = True

    ' Progress binding a la UI
    progressPercent = New Progress(Of Integer)(Sub(p)
                                                  ProgressBar1.Value = Math.Max(0, Math.Min(100, p))
                                              End Sub)
    progressStatus = New Progress(Of String)(Sub(msg)
                                                lblEstado.Text = msg
                                            End Sub)

    ProgressBar1.Value = 0
    lblEstado.Text = "Listo."

    btnCancelar.Enabled = False

    ' Modo CLI
    Dim args = Environment.GetCommandLineArgs()
    If args IsNot Nothing AndAlso args.Length >= 2 Then
        ' Lower-casing the flag lets -JOIN, /J and --Help match as well.
        Dim flag = args(1).ToLowerInvariant()

        If flag = "-h" OrElse flag = "--help" OrElse flag = "/?" OrElse flag = "/help" Then
            ' Posted rather than called directly, so the form closes only after Load finishes and
            ' the message loop is running.
            Me.BeginInvoke(Sub()
                               ShowCliUsageAndClose()
                           End Sub)
            Exit Sub
        End If

        If flag = "-join" OrElse flag = "/join" OrElse flag = "-j" OrElse flag = "/j" Then
            ' A join needs a path in args(2). Running "WinHacha.exe -join" with nothing after it
            ' prints the usage text instead.
            If args.Length >= 3 Then
                ' Unir desde CLI: winhacha.exe -join "restored.img.manifest"
                Me.ShowInTaskbar = False
                Me.WindowState = FormWindowState.Minimized
                Me.Opacity = 0
                Me.BeginInvoke(Sub()
                                   RunJoinCLI(args(2)) ' async
                               End Sub)
            Else
                Me.BeginInvoke(Sub()
                                   ShowCliUsageAndClose()
                               End Sub)
            End If
            Exit Sub
        End If
        
        ' Any other first argument is treated as a split only when there are three user arguments.
        ' For example, "WinHacha.exe a.img D:\Partes" has Length 3 and falls through to the normal
        ' window.
        If args.Length >= 4 Then
            ' Partir desde CLI:  winhacha.exe "C:\input.img" "D:\Partes" 50
            Dim src = args(1)
            Dim dest = args(2)
            Dim sizeMiB As Integer = 0
            ' A size with no digits, such as "abc", prints the usage text instead of splitting.
            If Not ParseMB(args(3), sizeMiB) Then
                Me.BeginInvoke(Sub()
                                   ShowCliUsageAndClose()
                               End Sub)
                Exit Sub
            End If

            ' Oculta la UI: no queremos mostrar Form porque estamos solo trabajando en la consola
            Me.ShowInTaskbar = False
            Me.WindowState = FormWindowState.Minimized
            Me.Opacity = 0
            ' Lanza la partición
            Me.BeginInvoke(Sub() RunSplitCLI(src, dest, sizeMiB))

            Exit Sub
        End If
    End If


    ' RTF ignores the CR and LF characters placed between these lines, so the empty strings add
    ' nothing visible and paragraphs come only from \par. Paths use \\ because a single backslash
    ' starts an RTF control word, and "" is the VB escape for one quote.
    Dim helpContent = {
            "{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 Segoe UI;}}",
            "\viewkind4\uc1\pard\sa120\qj\f0\fs28\b Win Hacha — Ayuda\par\b0",
            "\fs20",
            "\b ¿Qué es?\b0\par",
            "Win Hacha es una herramienta para \b partir\b0  archivos grandes en partes más pequeñas y \b unirlas\b0  después, verificando su integridad con \b SHA-256\b0 . Funciona con interfaz gráfica (drag & drop) y en \b línea de comandos\b0 .\par",
            "",
            "\b Funciones principales\b0\par",
            "- \b Partir:\b0  divide el archivo en trozos de tamaño fijo (MiB).\par",
            "- \b Unir:\b0  reconstruye el archivo desde el \i .manifest\i0  o la primera parte \i .part001\i0 .\par",
            "- \b Verificación:\b0  hash SHA-256 por parte y del archivo completo.\par",
            "- \b Reanudación:\b0  continúa si se interrumpe (usa archivos temporales).\par",
            "- \b UI fluida:\b0  no se congela; muestra progreso y permite cancelar.\par",
            "",
            "\b Interfaz gráfica (uso rápido)\b0\par",
            "\b Partir:\b0  arrastra un archivo y pulsa \i Partir\i0 . En \i Opciones\i0  ajustas tamaño por parte (MiB), carpeta de salida y prefijo. Se crean \i .part001, .part002, ...\i0  y un \i .manifest\i0 .\par",
            "\b Unir:\b0  pulsa \i Unir\i0  y elige el \i .manifest\i0  o la \i .part001\i0 . Verifica y reconstruye el archivo con su nombre original (evita sobrescribir creando ""Nombre (1).ext"", etc.).\par",
            "",
            "\b Línea de comandos\b0\par",
            "Sintaxis:\par",
            "  \i WinHacha.exe ""<origen>"" ""<carpeta_destino>"" <tamaño_parte_MiB>\i0\par",
            "  \i WinHacha.exe -join ""<ruta_a_manifest_o_part001>""\i0\par",
            "  \i WinHacha.exe -h\i0  | \i --help\i0  | \i /?\i0  (muestra esta ayuda)\par",
            "Ejemplos:\par",
            "- Partir en trozos de 50 MiB:\par",
            "  \i WinHacha.exe ""C:\\Data\\video.mkv"" ""%USERPROFILE%\\Desktop\\Partes"" 50\i0\par",
            "- Unir con el manifest:\par",
            "  \i WinHacha.exe -join ""%USERPROFILE%\\Desktop\\Partes\\video.mkv.manifest""\i0\par",
            "- Unir con la primera parte:\par",
            "  \i WinHacha.exe -join ""%USERPROFILE%\\Desktop\\Partes\\video.mkv.part001""\i0\par",
            "Notas:\par",
            "- En modo CLI la ventana se oculta y la salida va a la consola (si existe).\par",
            "- Acepta rutas con comillas y variables de entorno (p.ej. %USERPROFILE%).\par",
            "",
            "\b Archivos que genera\b0\par",
            "- \i *.part001, *.part002, ...\i0   -> trozos del archivo.\par",
            "- \i *.manifest\i0   -> índice (nombre original, tamaño total, hash global, lista de partes: nombre|hash|bytes).\par",
            "- \i *.manifest.partial\i0   -> (temporal) estado al partir; permite reanudar.\par",
            "- \i *.joined\i0   -> (temporal) resultado parcial al unir; permite reanudar cuando \i COMP=NONE\i0 .\par",
            "",
            "\b Reanudación y cancelación\b0\par",
            "- \b Partir:\b0  si se interrumpe, reintentas y continúa (usa \i .manifest.partial\i0 ).\par",
            "- \b Unir:\b0  si existe \i <nombre>.joined\i0 , continúa desde ahí cuando \i COMP=NONE\i0  (con GZIP reinicia por seguridad).\par",
            "- \b Cancelar:\b0  detiene la operación de forma segura.\par",
            "",
            "\b Dónde queda el resultado\b0\par",
            "- \b Partir:\b0  partes y \i .manifest\i0  en la carpeta de salida configurada.\par",
            "- \b Unir:\b0  el archivo final junto a las partes, con el nombre original.\par",
            "",
            "\b Consejos y límites\b0\par",
            "- USB/FAT32: usa partes \i < 4096 MiB\i0 .\par",
            "- Envío por correo: 20–25 MiB por parte suele funcionar bien.\par",
            "- Copias locales grandes: 100–500 MiB por parte es un buen equilibrio.\par",
            "- Evita carpetas sincronizadas (OneDrive/Dropbox) durante el proceso.\par",
            "",
            "\b Mensajes frecuentes\b0\par",
            "- ""No se encontró el manifest"": selecciona el \i .manifest\i0  o la \i .part001\i0  correctos, en la misma carpeta.\par",
            "- ""Hash inválido en <parte>"": una parte está dañada/incompleta; vuelve a copiarla.\par",
            "- ""Hash global no coincide"": conjunto corrupto; revisa que todas las partes pertenezcan al mismo lote.\par",
            "- ""Acceso denegado"" al crear carpeta: elige otra ruta (p.ej. dentro de %LocalAppData%).\par",
            "",
            "\b Requisitos\b0\par",
            "- Windows con .NET Framework compatible.\par",
            "- Espacio libre suficiente y permisos de lectura/escritura.\par",
            "",
            "\pard\sa200\qj\b Autor y licencia\b0\par",
            "Autor: \b Autor Ejemplo\b0  — @autor_ejemplo — https://autor.example\par",
            "Licencia: \b Creative Commons\b0  (consulta términos en \i https://autor.example\i0 ).\par",
            "}"
    }
    Dim helpRtf = String.Join(vbCrLf, helpContent)

   
    RichTextBox1.ReadOnly = True
    ' DetectUrls turns URL text into links that raise LinkClicked, which the handler above opens.
    RichTextBox1.DetectUrls = True
    RichTextBox1.Rtf = helpRtf

End Sub

Private Sub FormMain_DragEnter(sender As Object, e As DragEventArgs) Handles MyBase.DragEnter
    ' Only file drops get the Copy effect. Other data keeps the default None effect, so the drop
    ' is refused.
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
End Sub

Private Sub FormMain_DragDrop(sender As Object, e As DragEventArgs) Handles MyBase.DragDrop
    ' Only the first of several dropped files is kept.
    Dim files = CType(e.Data.GetData(DataFormats.FileDrop), String())
    If files IsNot Nothing AndAlso files.Length > 0 Then
        dropFile = files(0)
        Dim fi As New FileInfo(dropFile)
        ' Volver a leer settings al vuelo (por si cambió)
        Dim chunkBytes As Long = My.Settings.ChunkMB * 1024L * 1024L
        ' For example, a 120 MiB file with 50 MiB parts gives 2.4, rounded up to 3 parts. This
        ' count is only shown to the user; the split re-reads ChunkMB when Partir is clicked.
        Dim totalParts As Integer = Math.Ceiling(fi.Length / chunkBytes)

        lblEstado.Text = $"Archivo: {fi.Name} — {fi.Length:N0} bytes — {vbCrLf}-> {totalParts} partes de {My.Settings.ChunkMB} MiB"
    End If
End Sub

Private Sub btnOpciones_Click(sender As Object, e As EventArgs) Handles btnOpciones.Click
    ' The options dialog edits settings that are read again when needed, so changes apply to the
    ' next drop, split or CLI run.
    Using dlg As New FormOpciones()
        dlg.ShowDialog()
    End Using
End Sub

Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
    Try
        If cts IsNot Nothing Then
            ' Signals the token that was passed to the running Splitter call, and switches back to
            ' the static icon at once. The awaiting handlers report the cancellation in their
            ' OperationCanceledException branches.
            cts.Cancel()
            PictureBox1.Visible = True
            PictureBox3.Visible = False
        End If
    Catch
        PictureBox1.Visible = True
    End Try
End Sub

' Helper para habilitar/deshabilitar
Private Sub ToggleBusy(busy As Boolean)
    ' Cancel is enabled exactly when the other buttons are disabled, so the window can start only
    ' one operation at a time.
    btnPartir.Enabled = Not busy
    btnUnir.Enabled = Not busy
    btnOpciones.Enabled = Not busy
    btnCancelar.Enabled = busy
End Sub

' Extrae dígitos de un string y los parsea a Integer (>0). Devuelve True si OK.
Private Function ParseMB(ByVal text As String, ByRef value As Integer) As Boolean
    Dim sb As New StringBuilder()
    For Each ch As Char In text
        If Char.IsDigit(ch) Then sb.Append(ch)
    Next
    If sb.Length = 0 Then Return False
    Try
        value = Integer.Parse(sb.ToString())
        Return value > 0
    Catch
        Return False
    End Try
End Function

' Partir
Private Async Sub btnPartir_Click(sender As Object, e As EventArgs) Handles btnPartir.Click
    If String.IsNullOrEmpty(dropFile) Then
        MessageBox.Show("Arrastra un archivo primero.", "Win Hacha para Windows")
        Exit Sub
    End If
    Try
        ' Mostrar estado de hacha animada
        PictureBox1.Visible = False
        PictureBox3.Visible = True

        ToggleBusy(True)
        ProgressBar1.Value = 0
        ' Uses a new source for each run, because a source that was cancelled earlier stays
        ' cancelled.
        cts = New System.Threading.CancellationTokenSource()


        ' Relee settings actuales
        Dim chunkBytes As Long = My.Settings.ChunkMB * 1024L * 1024L

        ' Writes to the OutDir that Load saved and uses the configured prefix. The shared
        ' reporters update the bar and label while the split runs.
        Await Splitter.PartirArchivoAsync(dropFile, chunkBytes, My.Settings.OutDir, My.Settings.Prefix, progressPercent, progressStatus, cts.Token, False, 0L)

        PictureBox1.Visible = True
        PictureBox3.Visible = False
        MessageBox.Show("Partición completada.", "Win Hacha")
        Lestado.Text = $"Estado > Partición completada correctamente"
        PictureBox1.Visible = True
        Me.Refresh()
    Catch ex As OperationCanceledException
        lblEstado.Text = "Cancelado. Puedes reanudar más tarde."
        Lestado.Text = $"Estado > Cancelado. Puedes reanudar más tarde"
        PictureBox1.Visible = True
        PictureBox3.Visible = False

    Catch ex As Exception
        MessageBox.Show("Error al partir: " & ex.Message)
        lblEstado.Text = "Error."
        Lestado.Text = $"Estado > Error al partir"
        PictureBox1.Visible = True
        PictureBox3.Visible = False
    Finally
        ' Re-enables the buttons on success, cancellation or error alike.
        ToggleBusy(False)
        PictureBox1.Visible = True
        PictureBox3.Visible = False
    End Try
End Sub

' Unir
Private Async Sub btnUnir_Click(sender As Object, e As EventArgs) Handles btnUnir.Click
    ' The dialog stays in a Using block around the whole awaited join, so it is disposed only
    ' after the join finishes or fails.
    Using ofd As New OpenFileDialog()
        ofd.Filter = "Manifiesto o primera parte|*.manifest;*.part001|Manifiesto (*.manifest)|*.manifest|Primera parte (*.part001)|*.part001|Todos|*.*"
        If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub
        Try
            ToggleBusy(True)
            ProgressBar1.Value = 0
            cts = New System.Threading.CancellationTokenSource()
            ' The join returns the path of the rebuilt file, which is shown once the join
            ' succeeds.
            Dim outPath As String = Await Splitter.UnirArchivosAsync(ofd.FileName, progressPercent, progressStatus, cts.Token, 0L)
            MessageBox.Show("Unión verificada: " & outPath, "Win Hacha")
        Catch ex As OperationCanceledException
            lblEstado.Text = "Cancelado. Puedes reanudar más tarde."
            Lestado.Text = $"Estado > Cancelado. Puedes reanudar más tarde"
        Catch ex As Exception
            MessageBox.Show("Error al unir: " & ex.Message)
            lblEstado.Text = "Error."
            Lestado.Text = $"Estado > Error al unir"
        Finally
            ToggleBusy(False)
        End Try
    End Using
End Sub

Private Sub ProgressBar1_Click(sender As Object, e As EventArgs) Handles ProgressBar1.Click

End Sub

Private Async Sub RunSplitCLI(ByVal src As String, ByVal dest As String, ByVal sizeMiB As Integer)
    ' Environment variables are expanded, the source is checked, then the destination is created,
    ' and each failure prints an error and closes. Exit Sub inside this Try still runs the
    ' Finally.
    Try
        src = Environment.ExpandEnvironmentVariables(src)
        dest = Environment.ExpandEnvironmentVariables(dest)
        If Not File.Exists(src) Then
            WriteCli("ERROR: No existe el archivo origen:" & Environment.NewLine & src)
            Me.Close() : Exit Sub
        End If
        Try
            Directory.CreateDirectory(dest)
        Catch ex As Exception
            WriteCli("ERROR: No se puede crear/acceder a la carpeta destino:" & Environment.NewLine & dest & Environment.NewLine & ex.Message)
            Me.Close() : Exit Sub
        End Try
        ToggleBusy(True)
        ProgressBar1.Value = 0
        cts = New System.Threading.CancellationTokenSource()

        ' Tamaño de parte en bytes
        Dim chunkBytes As Long = sizeMiB * 1024L * 1024L
        ' The destination comes from the command line, but the prefix comes from settings. For
        ' example, a size of 50 gives 52,428,800 bytes per part.
        Await Splitter.PartirArchivoAsync(src, chunkBytes, dest, My.Settings.Prefix, progressPercent, progressStatus, cts.Token, False, 0L)
        WriteCli("Partición completada." & Environment.NewLine & "Origen: " & src & Environment.NewLine & "Salida: " & dest)
    Catch ex As Exception
        WriteCli("ERROR al partir (CLI): " & ex.Message)
    Finally
        ToggleBusy(False)
        ' Closes the hidden form in every case, which ends the CLI run whether it succeeded or
        ' failed.
        Me.Close()
    End Try
End Sub

Private Async Sub RunJoinCLI(ByVal path As String)
    Try
        ' Works like the split runner: environment variables are expanded, the file must exist,
        ' and the result or error goes to the console before the form closes.
        path = Environment.ExpandEnvironmentVariables(path)
        If Not File.Exists(path) Then
            WriteCli("ERROR: No existe el archivo:" & Environment.NewLine & path)
            Me.Close() : Exit Sub
        End If
        ToggleBusy(True)
        ProgressBar1.Value = 0
        cts = New System.Threading.CancellationTokenSource()

        Dim outPath As String = Await Splitter.UnirArchivosAsync(path, progressPercent, progressStatus, cts.Token, 0L)
        WriteCli("Unión verificada: " & outPath)
    Catch ex As Exception
        WriteCli("ERROR al unir (CLI): " & ex.Message)
    Finally
        ToggleBusy(False)
        Me.Close()
    End Try
End Sub

End Class
