Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a fresh instance per test, so each test gets its own temp folder and random source
''' file from the constructor and loses them in Dispose.
''' </summary>
Public Class SplitterTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "winhacha-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly partsDir As String = Path.Combine(dir, "partes")
    Private ReadOnly src As String = Path.Combine(dir, "data.bin")
    Private ReadOnly data As Byte()

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Upper bound 3499 gives 3500 bytes; split at 1000 bytes that makes parts of 1000, 1000,
        ' 1000 and 500, the sizes checked below. The fixed seed keeps the bytes the same on every
        ' run.
        data = New Byte(3499) {}
        Dim rnd As New Random(7)
        rnd.NextBytes(data)
        File.WriteAllBytes(src, data)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Part numbers are padded to three digits, so Part(2) is data.bin.part002, the name that the
    ''' join errors quote.
    ''' </summary>
    Private Function Part(n As Integer) As String
        Return Path.Combine(partsDir, "data.bin.part" & n.ToString("000"))
    End Function

    ' Cancels its token from inside the split, as Cancelar does, once progress reaches 50 %.
    Private Class CancelAtHalf
        Implements IProgress(Of Integer)
        Public ReadOnly Cts As New CancellationTokenSource()
        Public Sub Report(value As Integer) Implements IProgress(Of Integer).Report
            If value >= 50 Then Cts.Cancel()
        End Sub
    End Class

    <Theory>
    <InlineData(".manifest")>
    <InlineData(".part001")>
    Public Async Function SplitThenJoinGivesBackTheSameBytes(chosen As String) As Task
        Await WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "")

        Dim manifest = File.ReadAllLines(Path.Combine(partsDir, "data.bin.manifest"))
        ' The lines after PARTS=4 list one part each as fields split on '|': field 0 is the part's
        ' file name and field 2 is its size in bytes.
        Dim partsAt = Array.IndexOf(manifest, "PARTS=4")
        Assert.True(partsAt >= 0)
        Dim sizes = {1000, 1000, 1000, 500}
        For i = 1 To 4
            Assert.Equal(sizes(i - 1), CInt(New FileInfo(Part(i)).Length))
            Dim fields = manifest(partsAt + i).Split("|"c)
            Assert.Equal(Path.GetFileName(Part(i)), fields(0))
            Assert.Equal(sizes(i - 1).ToString(), fields(2))
        Next
        ' The split must stop at four parts.
        Assert.False(File.Exists(Part(5)))

        ' Joining from either the manifest or the first part must find the same set and write
        ' data.bin beside the parts.
        Dim outPath = Await WInHacha.Splitter.UnirArchivosAsync(Path.Combine(partsDir, "data.bin" & chosen))
        Assert.Equal(Path.Combine(partsDir, "data.bin"), outPath)
        Assert.Equal(data, File.ReadAllBytes(outPath))
    End Function

    <Fact>
    Public Async Function InterruptedSplitResumesFromPartialManifest() As Task
        Dim stopper As New CancelAtHalf()
        ' The same object serves as progress and token source, so the split is cancelled from
        ' within its own progress report.
        Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(
            Function() WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "", stopper, Nothing, stopper.Cts.Token))
        Dim partialLines = File.ReadAllLines(Path.Combine(partsDir, "data.bin.manifest.partial"))
        ' One PART: line in the .partial file and no final manifest show where the split stopped.
        Assert.Single(partialLines.Where(Function(l) l.StartsWith("PART:")))
        Assert.False(File.Exists(Path.Combine(partsDir, "data.bin.manifest")))

        ' The same call without a token picks up from the .partial file, and the .partial file is
        ' gone once the split finishes.
        Await WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "")
        Assert.False(File.Exists(Path.Combine(partsDir, "data.bin.manifest.partial")))
        Dim outPath = Await WInHacha.Splitter.UnirArchivosAsync(Path.Combine(partsDir, "data.bin.manifest"))
        Assert.Equal(data, File.ReadAllBytes(outPath))
    End Function

    ' A leftover .joined file, cut midway or already whole, is taken up where it stopped.
    <Theory>
    <InlineData(1500)>
    <InlineData(3500)>
    Public Async Function JoinResumesFromALeftoverJoinedFile(leftover As Integer) As Task
        Await WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "")
        ' A leftover of 1500 bytes stops midway through the second part; 3500 is the whole file,
        ' so nothing remains to append.
        File.WriteAllBytes(Path.Combine(partsDir, "data.bin.joined"), data.Take(leftover).ToArray())

        Dim outPath = Await WInHacha.Splitter.UnirArchivosAsync(Path.Combine(partsDir, "data.bin.manifest"))
        Assert.Equal(data, File.ReadAllBytes(outPath))
    End Function

    <Theory>
    <InlineData("damaged", "Hash inválido en data.bin.part002")>
    <InlineData("missing", "Falta la parte: data.bin.part002")>
    Public Async Function JoinRefusesABadPart(fault As String, expected As String) As Task
        Await WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "")
        If fault = "damaged" Then
            Dim bytes = File.ReadAllBytes(Part(2))
            ' XOR with &HFF flips every bit of one byte, so the part keeps its 1000-byte length
            ' and only the hash can catch the change.
            bytes(10) = CByte(bytes(10) Xor &HFF)
            File.WriteAllBytes(Part(2), bytes)
        Else
            File.Delete(Part(2))
        End If

        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(
            Function() WInHacha.Splitter.UnirArchivosAsync(Path.Combine(partsDir, "data.bin.manifest")))
        Assert.Equal(expected, ex.Message)
        ' A failed join leaves no output file behind.
        Assert.False(File.Exists(Path.Combine(partsDir, "data.bin")))
    End Function

    <Fact>
    Public Async Function JoinNeverOverwritesAnExistingFile() As Task
        Await WInHacha.Splitter.PartirArchivoAsync(src, 1000, partsDir, "")
        File.WriteAllText(Path.Combine(partsDir, "data.bin"), "mine")

        Dim outPath = Await WInHacha.Splitter.UnirArchivosAsync(Path.Combine(partsDir, "data.bin.manifest"))
        ' Because the user's file already holds the name data.bin, the output gets a " (1)" suffix
        ' before the extension.
        Assert.Equal(Path.Combine(partsDir, "data (1).bin"), outPath)
        Assert.Equal("mine", File.ReadAllText(Path.Combine(partsDir, "data.bin")))
        Assert.Equal(data, File.ReadAllBytes(outPath))
    End Function
End Class
