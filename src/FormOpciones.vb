' Loads the saved output folder, chunk size in MiB and file prefix, filling defaults where they
' are missing. Load shows these values in the controls. Changing the size refreshes a byte-count
' label. Save creates the folder before storing the settings and closing the form.
Imports System.IO

Public Class FormOpciones
    Private Sub FormOpciones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If String.IsNullOrEmpty(My.Settings.OutDir) Then
            My.Settings.OutDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Partes")
        End If

        If My.Settings.ChunkMB <= 0 Then
            My.Settings.ChunkMB = 50
        End If

        If My.Settings.Prefix Is Nothing Then
            My.Settings.Prefix = ""
        End If

        ' The bounds are set before Value is assigned, because NumericUpDown rejects any Value
        ' outside Minimum..Maximum.
        nudMB.Minimum = 1
        nudMB.Maximum = 4096

        txtOutDir.Text = My.Settings.OutDir
        nudMB.Value = My.Settings.ChunkMB
        txtPrefix.Text = My.Settings.Prefix

        ActualizarLabelInfo()
    End Sub

    Private Sub nudMB_ValueChanged(sender As Object, e As EventArgs) Handles nudMB.ValueChanged
        ActualizarLabelInfo()
    End Sub

    Private Sub btnExaminar_Click(sender As Object, e As EventArgs) Handles btnExaminar.Click
        Using dlg As New FolderBrowserDialog()
            If dlg.ShowDialog() = DialogResult.OK Then
                txtOutDir.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Dim outdir = txtOutDir.Text.Trim()
        ' An empty box falls back to Desktop\Partes, and variables such as %TEMP% are expanded.
        If outdir = "" Then outdir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Partes")
        outdir = Environment.ExpandEnvironmentVariables(outdir)

        Try
            ' This succeeds when the folder already exists. On failure the form stays open and the
            ' settings are left untouched.
            Directory.CreateDirectory(outdir)
        Catch ex As Exception
            MessageBox.Show("No se puede usar esa carpeta: " & ex.Message, "Opciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        My.Settings.OutDir = outdir
        My.Settings.ChunkMB = Convert.ToInt32(nudMB.Value)
        My.Settings.Prefix = txtPrefix.Text
        My.Settings.Save()

        ' Cerrar el form de opciones
        Me.Close()
    End Sub

    Private Sub ActualizarLabelInfo()
        Dim mb = Convert.ToInt32(nudMB.Value)
        ' The 1024L literals force Long arithmetic. For example, 50 gives 52,428,800, and 4096
        ' gives 4,294,967,296, which exceeds Integer.
        Dim bytes As Long = mb * 1024L * 1024L
        lblInfo.Text = mb.ToString() & " MiB = " & bytes.ToString("N0") & " bytes"
    End Sub

End Class
