' Splits a file into fixed-size parts, each optionally GZIP-compressed, and later joins them back
' while checking SHA-256 hashes. During a split, PartirArchivoAsync appends one line per finished
' part to a ".manifest.partial" journal, so an interrupted run can resume at the next part. When
' the split ends, it writes a ".manifest" holding the original name, size, whole-file hash,
' compression mode and part list, then deletes the journal. UnirArchivosAsync finds that manifest,
' checks each part's size and hash, and streams the parts (decompressed if needed) into a
' ".joined" file. It then compares the whole-file hash and renames the result to a free name. Both
' operations share the retry helpers, ToHex and a throttle that paces cumulative bytes against a
' stopwatch.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.IO.Compression ' GZip
Imports System.Security.Cryptography

''' <summary>
''' The module has no fields; each call creates its own buffers, hashers and stopwatch.
''' </summary>
Friend Module Splitter

    ' ============================
    ' Utilidades
    ' ============================
    Private Function ToHex(bytes As Byte()) As String
        ' Produces lowercase hex, two characters per byte, so a 32-byte SHA-256 digest becomes 64
        ' characters; the join compares these strings ordinally, so manifest hashes have to be in
        ' this same lowercase form.
        Dim sb As New StringBuilder(bytes.Length * 2)
        For Each b In bytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Opens the file for appending and wraps it in a UTF-8 writer, retrying on IOException (for
    ''' example a sharing conflict) up to 20 attempts 150 ms apart. The 20th failure, or any failure
    ''' once cancellation is requested, is rethrown. FileShare.ReadWrite lets ReadAllLinesWithRetry
    ''' read the file while this writer is open. The caller must dispose the returned writer, which
    ''' also closes the stream.
    ''' </summary>
    Private Function OpenWriterAppendWithRetry(path As String, ct As Threading.CancellationToken) As StreamWriter
        Dim attempts As Integer = 0
        Do
            Try
                Dim fs As New FileStream(path,
                                         FileMode.Append,
                                         FileAccess.Write,
                                         FileShare.ReadWrite,
                                         bufferSize:=4096,
                                         useAsync:=True)
                Return New StreamWriter(fs, Encoding.UTF8)
            Catch ex As IOException
                attempts += 1
                ' The token is only checked after a failure; a successful open returns even if
                ' cancellation was requested.
                If attempts >= 20 OrElse ct.IsCancellationRequested Then Throw
                Threading.Thread.Sleep(150)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Reads every line into an array, using the same retry policy as the writer.
    ''' FileShare.ReadWrite is needed because the split rereads its journal at the end while the
    ''' append writer is still open. The list is rebuilt on each attempt, so a retry never returns
    ''' lines twice. An empty file yields an empty array.
    ''' </summary>
    Private Function ReadAllLinesWithRetry(path As String, enc As Encoding, ct As Threading.CancellationToken) As String()
        Dim attempts As Integer = 0
        Do
            Try
                Dim list As New List(Of String)
                Using fs As New FileStream(path,
                                           FileMode.Open,
                                           FileAccess.Read,
                                           FileShare.ReadWrite,
                                           bufferSize:=4096,
                                           useAsync:=True)
                    Using sr As New StreamReader(fs, enc, detectEncodingFromByteOrderMarks:=True)
                        While Not sr.EndOfStream
                            Dim line = sr.ReadLine()
                            list.Add(line)
                        End While
                    End Using
                End Using
                Return list.ToArray()
            Catch ex As IOException
                attempts += 1
                If attempts >= 20 OrElse ct.IsCancellationRequested Then Throw
                Threading.Thread.Sleep(150)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Returns dir plus the desired name if no file has that name; otherwise it inserts " (1)", "
    ''' (2)" and so on before the extension. For example, with "data.bin" and "data (1).bin"
    ''' present, the result is "data (2).bin".
    ''' </summary>
    Private Function GetUniquePath(dir As String, desiredFileName As String) As String
        Dim baseName = Path.GetFileNameWithoutExtension(desiredFileName)
        Dim ext = Path.GetExtension(desiredFileName)
        If String.IsNullOrEmpty(ext) Then ext = ""
        Dim candidate = Path.Combine(dir, baseName & ext)
        Dim i As Integer = 1
        While File.Exists(candidate)
            candidate = Path.Combine(dir, baseName & " (" & i.ToString() & ")" & ext)
            i += 1
        End While
        Return candidate
    End Function

    ' Control de tasa (bps global). En bytes por segundo acumulados.
    Private Async Function ThrottleDelayAsync(totalBytes As Long, bps As Long, sw As Stopwatch, ct As Threading.CancellationToken) As Task
        ' Waits just long enough that the cumulative bytes do not exceed bps times elapsed
        ' seconds. For example, 3,000,000 bytes at 1,000,000 B/s after 1.2 s gives req 3 s, so the
        ' wait is 1.8 s. A zero or negative rate disables throttling.
        If bps <= 0 Then Return
        ' Elapsed is floored at one second, which allows a burst at the start: 500,000 bytes at
        ' 1,000,000 B/s after 0.3 s gives req 0.5 s against 1.0 s, so there is no wait.
        Dim elapsed = Math.Max(1.0, sw.Elapsed.TotalSeconds)
        Dim req = totalBytes / Math.Max(1.0, bps)
        Dim wait = req - elapsed
        If wait > 0 Then Await Task.Delay(TimeSpan.FromSeconds(wait), ct).ConfigureAwait(False)
    End Function

    ' ============================
    ' PARTIR ARCHIVO (con compresión opcional y límite de subida)
    ' ============================
    Public Async Function PartirArchivoAsync(src As String,
                                             chunkSize As Long,
                                             outDir As String,
                                             prefix As String,
                                             Optional progress As IProgress(Of Integer) = Nothing,
                                             Optional status As IProgress(Of String) = Nothing,
                                             Optional ct As Threading.CancellationToken = Nothing,
                                             Optional compress As Boolean = False,
                                             Optional throttleBytesPerSec As Long = 0) As Task
        ' Each part holds chunkSize raw source bytes, stored as-is or as its own GZIP stream, so a
        ' compressed part on disk is usually smaller. A non-positive size is rejected before any
        ' directory or file is touched.
        If chunkSize <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(chunkSize), "El tamaño de parte debe ser > 0.")
        Directory.CreateDirectory(outDir)

        ' Part names use the prefix, but the journal and manifest names always come from the
        ' source name: for source "data.bin" they are "data.bin.manifest.partial" and
        ' "data.bin.manifest".
        Dim basePrefix = If(String.IsNullOrEmpty(prefix), Path.GetFileName(src), prefix)
        Dim manifestPath = Path.Combine(outDir, Path.GetFileName(src) & ".manifest.partial")
        Dim finalManifest = Path.Combine(outDir, Path.GetFileName(src) & ".manifest")

        ' ¿El manifiesto indica que el dueño es comprimido? (si reanudamos con otra opción, manda lo del manifiesto)
        Dim comprMode As String = If(compress, "GZIP", "NONE")
        ' If a journal exists, its first COMP= line overrides the compress argument, so a resumed
        ' run keeps the mode the earlier run started with.
        If File.Exists(manifestPath) Then
            For Each line In ReadAllLinesWithRetry(manifestPath, Encoding.UTF8, ct)
                If line.StartsWith("COMP=") Then
                    comprMode = line.Split("="c)(1)
                    Exit For
                End If
            Next
        End If

        ' Reanudar: contar partes ya escritas.
        Dim existingParts As Integer = 0
        ' Counts the PART: lines in the journal. Each such line is appended only after its part
        ' was fully written, reread, hashed and flushed, so the count equals the number of
        ' finished parts.
        If File.Exists(manifestPath) Then
            For Each l In ReadAllLinesWithRetry(manifestPath, Encoding.UTF8, ct)
                If l.StartsWith("PART:") Then existingParts += 1
            Next
        End If

        ' Parts are numbered from 1; with three finished parts, the next one written is part 4.
        Dim partIndex As Integer = If(existingParts = 0, 1, existingParts + 1)

        Dim buffer(1024 * 1024 - 1) As Byte ' 1 MB reutilizable
        Using fs As New FileStream(src, FileMode.Open, FileAccess.Read, FileShare.Read, buffer.Length, useAsync:=True),
              hFile As SHA256 = SHA256.Create()

            Dim totalSize As Long = fs.Length
            ' The resume position assumes the same chunkSize as the earlier run: three finished 10
            ' MB parts give an offset of 30 MB, capped at the file length. A part that was only
            ' partly written is recreated, because FileMode.Create truncates it.
            Dim resumeOffset As Long = Math.Min(totalSize, (partIndex - 1) * chunkSize)
            fs.Position = resumeOffset

            status?.Report(If(resumeOffset > 0, "Reanudando…", "Partiendo archivo…"))

            ' Si estamos reanudando, recalculamos SHA del archivo TODO antes del resumeOffset
            If resumeOffset > 0 Then
                ' The whole-file hash must cover every source byte in order, so on resume the
                ' skipped prefix is read into hFile before any new part data. Without this step,
                ' FILE_SHA256 would describe only the tail of the file.
                Dim tmpBuf(buffer.Length - 1) As Byte
                fs.Position = 0
                Dim remaining = resumeOffset
                While remaining > 0
                    ct.ThrowIfCancellationRequested()
                    Dim toRead = CInt(Math.Min(tmpBuf.Length, remaining))
                    Dim n = Await fs.ReadAsync(tmpBuf, 0, toRead, ct).ConfigureAwait(False)
                    If n = 0 Then Exit While
                    hFile.TransformBlock(tmpBuf, 0, n, Nothing, 0)
                    remaining -= n
                End While
                ' The hashing pass moved the stream forward, so it is set back to resumeOffset
                ' before parts are written.
                fs.Position = resumeOffset
            End If

            ' Whether the header is needed is decided before opening, because opening in Append
            ' mode creates the file; this makes COMP= the journal's first line.
            Dim needHeader = Not File.Exists(manifestPath)

            Using manifest = OpenWriterAppendWithRetry(manifestPath, ct)
                If needHeader Then
                    manifest.WriteLine("COMP=" & comprMode)
                    manifest.Flush()
                    Try
                        Dim attrs = File.GetAttributes(manifestPath)
                        ' Marks the journal as temporary and not content-indexed; a failure to set
                        ' these attributes is ignored.
                        File.SetAttributes(manifestPath, attrs Or FileAttributes.Temporary Or FileAttributes.NotContentIndexed)
                    Catch
                    End Try
                End If

                ' The stopwatch and counter start fresh on every call, so after a resume the
                ' throttle paces only this run's bytes.
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Dim totalSent As Long = 0

                ' Runs once per part until the source is consumed. If all parts were already
                ' finished, resumeOffset equals the size, no part is written, and only the final
                ' manifest is rebuilt.
                While fs.Position < totalSize
                    ct.ThrowIfCancellationRequested()

                    ' The "000" format pads to at least three digits (part001 to part999); part
                    ' 1000 gets four digits.
                    Dim partName = basePrefix & ".part" & partIndex.ToString("000")
                    Dim outPath = Path.Combine(outDir, partName)

                    Using hPart As SHA256 = SHA256.Create()

                        ' Escribir bloque para esta parte
                        Dim bytesForPart As Long = chunkSize
                        Using outFs As New FileStream(outPath, FileMode.Create, FileAccess.Write, FileShare.Read, bufferSize:=buffer.Length, useAsync:=True)
                            ' This is an exact, case-sensitive comparison, so any journal value
                            ' other than "GZIP" stores the parts uncompressed.
                            If comprMode = "GZIP" Then
                                ' Each part gets its own GZIP stream, closed before outFs, so
                                ' every part decompresses independently. leaveOpen keeps outFs
                                ' usable until the compressor has written its trailer.
                                Using gz As New GZipStream(outFs, CompressionLevel.Fastest, leaveOpen:=True)
                                    While bytesForPart > 0
                                        ct.ThrowIfCancellationRequested()
                                        Dim toRead = CInt(Math.Min(buffer.Length, bytesForPart))
                                        Dim n = Await fs.ReadAsync(buffer, 0, toRead, ct).ConfigureAwait(False)
                                        ' This loop ends on a zero-length read at the end of the
                                        ' source, so the last part may hold fewer than chunkSize
                                        ' bytes.
                                        If n = 0 Then Exit While
                                        ' hFile always receives uncompressed source bytes, in
                                        ' source order, whatever the mode.
                                        hFile.TransformBlock(buffer, 0, n, Nothing, 0)
                                        Await gz.WriteAsync(buffer, 0, n, ct).ConfigureAwait(False)
                                        bytesForPart -= n
                                        totalSent += n
                                        ' Progress is the source position as a percentage of its
                                        ' length: 25 MB read of 100 MB reports 25. Math.Max avoids
                                        ' dividing by zero for an empty source.
                                        progress?.Report(CInt(Math.Min(100, (fs.Position * 100.0) / Math.Max(1L, totalSize))))
                                        Await ThrottleDelayAsync(totalSent, throttleBytesPerSec, sw, ct).ConfigureAwait(False)
                                    End While
                                End Using
                            Else
                                ' The uncompressed branch also stops as soon as the source
                                ' position reaches the source length.
                                While bytesForPart > 0 AndAlso fs.Position < fs.Length
                                    ct.ThrowIfCancellationRequested()
                                    Dim toRead = CInt(Math.Min(buffer.Length, bytesForPart))
                                    Dim n = Await fs.ReadAsync(buffer, 0, toRead, ct).ConfigureAwait(False)
                                    If n = 0 Then Exit While
                                    hFile.TransformBlock(buffer, 0, n, Nothing, 0)
                                    Await outFs.WriteAsync(buffer, 0, n, ct).ConfigureAwait(False)
                                    bytesForPart -= n
                                    totalSent += n
                                    progress?.Report(CInt(Math.Min(100, (fs.Position * 100.0) / Math.Max(1L, totalSize))))
                                    Await ThrottleDelayAsync(totalSent, throttleBytesPerSec, sw, ct).ConfigureAwait(False)
                                End While
                            End If
                        End Using

                        ' The size recorded is the on-disk length, which is the compressed size in
                        ' GZIP mode; the join checks each part file against this value.
                        Dim partSize = New FileInfo(outPath).Length

                        ' Hashear la parte ya escrita (para reanudación robusta).
                        Using hfs As New FileStream(outPath, FileMode.Open, FileAccess.Read, FileShare.Read,
                                                    bufferSize:=buffer.Length, useAsync:=True)
                            ' The part is reread after its writer closed, so the recorded hash
                            ' covers the bytes actually stored. These reread bytes are also added
                            ' to totalSent, so the throttle paces this read as well as the
                            ' writing.
                            While True
                                ct.ThrowIfCancellationRequested()
                                Dim r = Await hfs.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                                If r = 0 Then Exit While
                                hPart.TransformBlock(buffer, 0, r, Nothing, 0)
                                totalSent += r
                                Await ThrottleDelayAsync(totalSent, throttleBytesPerSec, sw, ct).ConfigureAwait(False)
                            End While
                            ' hPart.Hash is only available after this finalising call.
                            hPart.TransformFinalBlock(Array.Empty(Of Byte), 0, 0)
                        End Using

                        ' Escribir PART al manifest
                        manifest.WriteLine("PART:" & Path.GetFileName(outPath) & "|" & ToHex(hPart.Hash) & "|" & partSize.ToString())
                        ' The PART line just written has the form name|hexhash|size. Flushing it
                        ' at once means that, if the run stops after this point, the next run
                        ' counts this part as finished.
                        manifest.Flush()
                    End Using

                    partIndex += 1
                End While

                ' Finalises the whole-file digest after the last source byte; hFile receives
                ' nothing after this.
                hFile.TransformFinalBlock(Array.Empty(Of Byte), 0, 0)

                ' Manifest FINAL (bytewise) en la misma carpeta
                Dim allLines = ReadAllLinesWithRetry(manifestPath, Encoding.UTF8, ct)
                ' The final manifest is rebuilt from the journal so that parts from earlier runs
                ' and this run appear together, in journal order. It holds ORIG, SIZE, FILE_SHA256
                ' and COMP, then PARTS=n, then n lines of name|hash|size without the "PART:"
                ' prefix. The join stops reading keys at PARTS=, so the other keys must come
                ' before it.
                Dim sb As New StringBuilder()
                sb.AppendLine("ORIG=" & Path.GetFileName(src))
                sb.AppendLine("SIZE=" & fs.Length.ToString())
                sb.AppendLine("FILE_SHA256=" & ToHex(hFile.Hash))
                sb.AppendLine("COMP=" & comprMode)
                Dim partsList As New List(Of String)
                For Each l In allLines
                    If l.StartsWith("PART:") Then partsList.Add(l.Substring(5))
                Next
                sb.AppendLine("PARTS=" & partsList.Count.ToString())
                For Each p In partsList
                    sb.AppendLine(p)
                Next
                ' The manifest is written to a .tmp file first and then moved into place, so the
                ' .manifest never holds a partly written text.
                Dim tempManifestPath = Path.Combine(outDir, Path.GetFileName(src) & ".manifest.tmp")
                File.WriteAllText(tempManifestPath, sb.ToString(), Encoding.UTF8)

                If File.Exists(finalManifest) Then
                    Try
                        ' File.Replace swaps the temp file in; if it throws, the old manifest is
                        ' deleted and the temp file is moved instead.
                        File.Replace(tempManifestPath, finalManifest, Nothing)
                    Catch
                        File.Delete(finalManifest)
                        File.Move(tempManifestPath, finalManifest)
                    End Try
                Else
                    File.Move(tempManifestPath, finalManifest)
                End If
            End Using
        End Using

        ' The journal is deleted only after its writer closed and the final manifest is in place;
        ' a failed deletion is ignored.
        If File.Exists(manifestPath) Then
            Try : File.Delete(manifestPath) : Catch : End Try
        End If

        progress?.Report(100)
        status?.Report("Partición completada.")
    End Function

    ' ============================
    ' UNIR ARCHIVO (con descompresión GZIP si corresponde)
    ' ============================
    Public Async Function UnirArchivosAsync(firstPart As String,
                                            Optional progress As IProgress(Of Integer) = Nothing,
                                            Optional status As IProgress(Of String) = Nothing,
                                            Optional ct As Threading.CancellationToken = Nothing,
                                            Optional throttleBytesPerSec As Long = 0) As Task(Of String)

        ' Parts and the output file are resolved in the directory of the chosen file, which may be
        ' either the manifest itself or any part listed in one.
        Dim inputDir As String = Path.GetDirectoryName(firstPart)
        Dim manifestPath As String = Nothing

        ' Resolver manifest de forma robusta:
        '  - si eligieron .manifest -> úsalo
        '  - si eligieron una parte NNN -> encontrar cualquier .manifest que la incluya
        If firstPart.EndsWith(".manifest", StringComparison.OrdinalIgnoreCase) Then
            ' A path ending in ".manifest" (in any case) is used directly, without checking which
            ' parts it lists.
            manifestPath = firstPart
        Else
            Dim candidateName As String = Path.GetFileName(firstPart)
            ' Each top-level *.manifest is read up to its PARTS= line. Then at most that many
            ' following lines are compared, by their first |-separated field, with the chosen
            ' part's name, ignoring case. The first manifest that lists the part is used.
            Dim manifests As String() = Directory.GetFiles(inputDir, "*.manifest", SearchOption.TopDirectoryOnly)

            Dim found As Boolean = False
            For Each mp As String In manifests
                Try
                    Using mfs As New FileStream(mp, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 4096, useAsync:=True)
                        Using msr As New StreamReader(mfs, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                            Dim parts As Integer = 0
                            While Not msr.EndOfStream
                                Dim l As String = msr.ReadLine()
                                If l IsNot Nothing AndAlso l.StartsWith("PARTS=") Then
                                    ' If the count cannot be parsed, parts stays 0, so that
                                    ' manifest cannot match.
                                    Integer.TryParse(l.Split("="c)(1), parts)
                                    For i As Integer = 1 To parts
                                        Dim pl As String = msr.ReadLine()
                                        If pl Is Nothing Then Exit While
                                        Dim nm As String = pl.Split("|"c)(0)
                                        If String.Compare(nm, candidateName, StringComparison.OrdinalIgnoreCase) = 0 Then
                                            manifestPath = mp
                                            found = True
                                            Exit While
                                        End If
                                    Next
                                    ' After the PARTS block, scanning of this manifest ends
                                    ' whether or not it matched.
                                    Exit While
                                End If
                            End While
                        End Using
                    End Using
                Catch
                    ' ignorar manifiestos corruptos
                End Try
                If found Then Exit For
            Next

            If Not found Then
                Throw New FileNotFoundException("No se encontró el manifest. Elige el .manifest o la .part001 ubicada con sus partes.")
            End If
        End If

        ' ----- Parseo del manifest -----
        Dim manifestLines() As String = File.ReadAllLines(manifestPath, Encoding.UTF8)
        ' A missing ORIG later falls back to the manifest name, and a missing COMP means NONE.
        Dim originalName As String = ""
        Dim expectedHash As String = ""
        Dim comprMode As String = "NONE"
        Dim partsCount As Integer = 0
        Dim partsLine As Integer = -1
        ' Keys are read only up to the first PARTS= line; the next partsCount lines are taken as
        ' part entries, in order.
        For i As Integer = 0 To manifestLines.Length - 1
            If manifestLines(i).StartsWith("ORIG=") Then originalName = manifestLines(i).Split("="c)(1)
            If manifestLines(i).StartsWith("FILE_SHA256=") Then expectedHash = manifestLines(i).Split("="c)(1)
            ' COMP is upper-cased here, so "gzip" also selects decompression.
            If manifestLines(i).StartsWith("COMP=") Then comprMode = manifestLines(i).Split("="c)(1).ToUpperInvariant()
            If manifestLines(i).StartsWith("PARTS=") Then
                partsCount = Integer.Parse(manifestLines(i).Split("="c)(1))
                partsLine = i + 1
                Exit For
            End If
        Next
        If partsLine < 0 Then Throw New Exception("Manifest inválido: falta PARTS.")

        Dim partLines As New List(Of String)
        For i As Integer = 0 To partsCount - 1
            partLines.Add(manifestLines(partsLine + i))
        Next

        Dim partFiles(partsCount - 1) As String
        Dim totalSize As Long = 0
        For i As Integer = 0 To partsCount - 1
            Dim parts() As String = partLines(i).Split("|"c)
            Dim name As String = parts(0)
            ' Rejects names that contain any directory component, and also "." and "..", so every
            ' part resolves directly inside inputDir. For example, "..\x.part001" differs from its
            ' GetFileName and is refused.
            If String.IsNullOrEmpty(name) OrElse
               Not String.Equals(name, Path.GetFileName(name), StringComparison.Ordinal) OrElse
               name = "." OrElse name = ".." Then
                Throw New Exception("Manifest inválido: nombre de parte no válido: " & name)
            End If
            partFiles(i) = Path.Combine(inputDir, name)
            ' totalSize sums the recorded part sizes, which are compressed sizes in GZIP mode. It
            ' is the expected .joined length in NONE mode and the progress denominator in both
            ' modes.
            totalSize += Long.Parse(parts(2))
        Next

        ' Every listed part must exist before any output is created.
        For Each pf In partFiles
            If Not File.Exists(pf) Then Throw New FileNotFoundException("Falta la parte: " & Path.GetFileName(pf))
        Next

        ' Archivo destino temporal (.joined)
        Dim joinedPath As String = Path.Combine(inputDir, Path.GetFileNameWithoutExtension(manifestPath) & ".joined")

        ' Determinar si reanudamos
        Dim buffer(1024 * 1024 - 1) As Byte
        ' hFile must receive every output byte in final file order: first any existing .joined
        ' content, then each newly written block.
        Using hFile As SHA256 = SHA256.Create()

            status?.Report("Uniendo partes…")

            ' An existing .joined file means an earlier join stopped partway; only NONE mode
            ' continues it.
            Dim joinMode As FileMode = If(File.Exists(joinedPath), FileMode.Append, FileMode.Create)

            Dim resumeFromPart As Integer = 0
            Dim resumeFromOffsetInPart As Long = 0

            If joinMode = FileMode.Append Then
                ' Reanudar: contar hash global de lo ya escrito
                Dim joinedExistingLen As Long = New FileInfo(joinedPath).Length

                Dim isGzip As Boolean = (comprMode = "GZIP")
                If isGzip Then
                    ' La reanudación en caliente con GZIP es compleja; por seguridad, JOIN desde el inicio.
                    Try : File.Delete(joinedPath) : Catch : End Try
                    ' The recorded sizes are compressed sizes and do not locate a position in
                    ' decompressed output, so the join starts again from part one in Create mode.
                    joinMode = FileMode.Create
                    status?.Report("Se reinicia la unión (COMP=GZIP).")
                Else
                    ' NONE: seguimos exactamente donde quedó el .joined y recalculamos SHA de esa porción
                    If joinedExistingLen > totalSize Then Throw New Exception("El archivo temporal .joined es mayor que el tamaño esperado.")

                    ' Calcular hasta qué parte ya se escribió por completo
                    Dim accum As Long = 0
                    ' This maps the .joined length to a part and an offset. With parts of 100, 100
                    ' and 50 bytes and 150 bytes already joined, the join resumes in part index 1
                    ' at offset 50. When all bytes are already joined, no part is left to append.
                    resumeFromPart = partFiles.Length
                    ' Uses the same recorded sizes as totalSize. An exact part boundary, such as
                    ' 200 bytes joined out of parts of 100, 100 and 50, resumes at index 2 with
                    ' offset 0.
                    For i As Integer = 0 To partFiles.Length - 1
                        Dim thisSz As Long = Long.Parse(partLines(i).Split("|"c)(2))
                        If accum + thisSz > joinedExistingLen Then
                            resumeFromPart = i
                            resumeFromOffsetInPart = joinedExistingLen - accum
                            Exit For
                        End If
                        accum += thisSz
                    Next

                    ' Rehashes all existing .joined bytes so that hFile continues where the
                    ' appended data resumes. The existing content itself is not compared with the
                    ' parts.
                    Using jfs As New FileStream(joinedPath, FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize:=buffer.Length, useAsync:=True)
                        While True
                            ct.ThrowIfCancellationRequested()
                            Dim n = Await jfs.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                            If n = 0 Then Exit While
                            hFile.TransformBlock(buffer, 0, n, Nothing, 0)
                        End While
                    End Using
                End If
            End If

            ' Abrir destino en modo correcto
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' In append mode the counter starts at the existing length, so progress and throttling
            ' continue from there: 150 of 250 bytes reports 60.
            Dim requestedSoFar As Long = If(joinMode = FileMode.Append AndAlso comprMode = "NONE", New FileInfo(joinedPath).Length, 0L)
            ' Create truncates the file, while Append writes at its end, which matches
            ' resumeFromPart and its offset.
            Using outFs As New FileStream(joinedPath, joinMode, FileAccess.Write, FileShare.Read, bufferSize:=buffer.Length, useAsync:=True)

                ' Recorremos partes y volcamos según COMP
                For i As Integer = resumeFromPart To partFiles.Length - 1
                    ' When every byte is already joined, resumeFromPart equals the part count and
                    ' no iteration runs.
                    ct.ThrowIfCancellationRequested()

                    Dim pFields() As String = partLines(i).Split("|"c)
                    Dim pHashExp As String = pFields(1)
                    Dim pSize As Long = Long.Parse(pFields(2))

                    ' Validar hash de esta parte (rápido; leemos y hasheamos)
                    Using partHasher As SHA256 = SHA256.Create()
                        ' Each part is hashed in full even when the join resumes in the middle of
                        ' it; the part is reopened afterwards for copying.
                        Using pfs As New FileStream(partFiles(i), FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize:=buffer.Length, useAsync:=True)
                            ' The size is checked against the manifest before hashing, so a
                            ' truncated or padded part fails immediately.
                            If pfs.Length <> pSize Then Throw New Exception("Tamaño no coincide: " & Path.GetFileName(partFiles(i)))
                            While True
                                ct.ThrowIfCancellationRequested()
                                Dim r = Await pfs.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                                If r = 0 Then Exit While
                                partHasher.TransformBlock(buffer, 0, r, Nothing, 0)
                            End While
                            partHasher.TransformFinalBlock(New Byte() {}, 0, 0)
                        End Using
                        ' A mismatch stops the join and leaves the .joined file in place for a
                        ' later call.
                        If ToHex(partHasher.Hash) <> pHashExp Then
                            Throw New Exception("Hash inválido en " & Path.GetFileName(partFiles(i)))
                        End If
                    End Using

                    ' Volcar respetando compresión
                    Using pfs As New FileStream(partFiles(i), FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize:=buffer.Length, useAsync:=True)
                        If comprMode = "GZIP" Then
                            ' Each part is decompressed as its own GZIP stream, matching how the
                            ' split wrote it; pfs is closed by its own Using.
                            Using gz As New GZipStream(pfs, CompressionMode.Decompress, leaveOpen:=True)
                                While True
                                    ct.ThrowIfCancellationRequested()
                                    Dim r = Await gz.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                                    If r = 0 Then Exit While
                                    Await outFs.WriteAsync(buffer, 0, r, ct).ConfigureAwait(False)
                                    ' The decompressed bytes are hashed, so hFile reproduces the
                                    ' original data that FILE_SHA256 describes.
                                    hFile.TransformBlock(buffer, 0, r, Nothing, 0)
                                    requestedSoFar += r
                                    progress?.Report(CInt(Math.Min(100, (requestedSoFar * 100.0) / Math.Max(1L, totalSize))))
                                    Await ThrottleDelayAsync(requestedSoFar, throttleBytesPerSec, sw, ct).ConfigureAwait(False)
                                End While
                            End Using
                        Else
                            ' NONE: si estamos reanudando en esta parte, saltarse hasta el offset
                            If i = resumeFromPart AndAlso resumeFromOffsetInPart > 0 Then
                                ' Skips only the bytes that the existing .joined file already
                                ' holds for this part; later parts are copied from their start.
                                pfs.Position = resumeFromOffsetInPart
                            End If

                            While True
                                ct.ThrowIfCancellationRequested()
                                Dim r = Await pfs.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                                If r = 0 Then Exit While
                                Await outFs.WriteAsync(buffer, 0, r, ct).ConfigureAwait(False)
                                hFile.TransformBlock(buffer, 0, r, Nothing, 0)
                                requestedSoFar += r
                                progress?.Report(CInt(Math.Min(100, (requestedSoFar * 100.0) / Math.Max(1L, totalSize))))
                                Await ThrottleDelayAsync(requestedSoFar, throttleBytesPerSec, sw, ct).ConfigureAwait(False)
                            End While
                        End If
                    End Using
                Next
            End Using

            hFile.TransformFinalBlock(New Byte() {}, 0, 0)

            ' Compares the hex strings ordinally; on mismatch the exception leaves the .joined
            ' file on disk.
            If ToHex(hFile.Hash) <> expectedHash Then
                Throw New Exception("Hash global no coincide. Archivo corrupto.")
            End If

            ' Renombre seguro del final
            Dim finalNameBase As String = If(String.IsNullOrEmpty(originalName),
                                             Path.GetFileNameWithoutExtension(manifestPath),
                                             originalName)
            ' The final name comes from ORIG, or else from the manifest name without ".manifest".
            ' GetUniquePath adds " (n)" instead of overwriting an existing file.
            Dim finalPath As String = GetUniquePath(inputDir, finalNameBase)

            ' This case-insensitive comparison skips the move when the joined file already has the
            ' final path.
            If Not String.Equals(joinedPath, finalPath, StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' If Move throws, the file is copied without overwriting and the temp file is
                    ' deleted; a failed delete is ignored.
                    File.Move(joinedPath, finalPath)
                Catch
                    ' Si ya existiera uno con ese nombre (no debería por GetUniquePath), caemos a copiar/borrar
                    File.Copy(joinedPath, finalPath, overwrite:=False)
                    Try : File.Delete(joinedPath) : Catch : End Try
                End Try
            End If
            progress?.Report(100)
            status?.Report("Unión completada y verificada.")
            ' Returns the path of the joined, hash-verified file.
            Return finalPath
        End Using

    End Function

End Module
