Imports System.Diagnostics
Imports System.IO
Imports Xunit

' The built WInHacha.exe under mono, as a user runs it. Its message box stays open, so each run
' waits, bounded, for the files it should write and then ends the process.
Public Class CliTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "winhacha-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Sub RunUntil(args As String, done As Func(Of Boolean))
        ' Beside the test's own build, not its shadow copy, so its .config and dlls are found.
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WInHacha.exe")
        Using p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False})
            Try
                Dim clock = Stopwatch.StartNew()
                While Not done() AndAlso clock.Elapsed.TotalSeconds < 60
                    Threading.Thread.Sleep(200)
                End While
                Assert.True(done(), "WInHacha " & args)
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SplitThenJoinByManifest()
        Directory.CreateDirectory(dir)
        Dim src = Path.Combine(dir, "video.bin")
        Dim data = New Byte(2600000) {}
        Call New Random(3).NextBytes(data)
        File.WriteAllBytes(src, data)
        Dim partsDir = Path.Combine(dir, "partes")
        Dim manifest = Path.Combine(partsDir, "video.bin.manifest")

        RunUntil($"""{src}"" ""{partsDir}"" 1", Function() File.Exists(manifest) AndAlso Not File.Exists(manifest & ".partial"))
        Assert.Contains("PARTS=3", File.ReadAllLines(manifest))

        Dim joined = Path.Combine(partsDir, "video.bin")
        RunUntil($"-join ""{manifest}""", Function() File.Exists(joined))
        Assert.Equal(data, File.ReadAllBytes(joined))
    End Sub
End Class
