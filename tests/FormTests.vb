Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class FormTests

    ' Raises the form's DragDrop without showing it: Load would read the test host's command line.
    Private Class DroppedOn
        Inherits WInHacha.FormMain
        ''' <summary>
        ''' Builds a FileDrop DataObject holding the one path and calls the protected OnDragDrop
        ''' directly, so the form's DragDrop handling runs with no window shown.
        ''' </summary>
        Public Sub Drop(file As String)
            Dim data As New DataObject(DataFormats.FileDrop, New String() {file})
            OnDragDrop(New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        End Sub
    End Class

    <Fact>
    Public Sub DroppedFileShowsItsSizeAndPartCount()
        Dim file = Path.GetTempFileName()
        Try
            ' The array's upper bound is 3145728, so the file holds 3145729 bytes, one past 3 MiB;
            ' with ChunkMB = 1 that is three full parts and a one-byte part, hence 4 partes.
            IO.File.WriteAllBytes(file, New Byte(3 * 1024 * 1024) {})
            ' My.Settings is shared across tests, and the assembly-wide DisableTestParallelization
            ' in SplitterTests keeps other tests from changing it meanwhile.
            WInHacha.My.Settings.ChunkMB = 1
            Using form As New DroppedOn()
                form.Drop(file)
                Assert.Contains($"{Path.GetFileName(file)} — {3145729:N0} bytes", form.lblEstado.Text)
                Assert.Contains("-> 4 partes de 1 MiB", form.lblEstado.Text)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub OpcionesSavesItsFields()
        Dim outDir = Path.Combine(Path.GetTempPath(), "winhacha-" & Guid.NewGuid().ToString("N"), "salida")
        Try
            Using dlg As New WInHacha.FormOpciones()
                ' The form is shown first because PerformClick only raises Click on a button that
                ' can be selected, and a hidden form's button cannot be.
                dlg.Show()
                dlg.txtOutDir.Text = outDir
                dlg.nudMB.Value = 25
                dlg.txtPrefix.Text = "copia"
                dlg.btnGuardar.PerformClick()
                Assert.False(dlg.Visible)
            End Using
            Assert.True(Directory.Exists(outDir))
            Assert.Equal(outDir, WInHacha.My.Settings.OutDir)
            Assert.Equal(25, WInHacha.My.Settings.ChunkMB)
            Assert.Equal("copia", WInHacha.My.Settings.Prefix)
        Finally
            ' Deletes the unique winhacha- folder so the salida folder inside it goes too.
            Directory.Delete(Path.GetDirectoryName(outDir), True)
        End Try
    End Sub
End Class
