''' <summary>
''' Runs MidiFromAIF.exe under mono as its users do, in a folder of its own, on AIFF files that the
''' tests write.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' The path climbs from the test output folder to the program's Debug build, so that build must
    ''' exist before the tests run.
    ''' </summary>
    Private ReadOnly Exe As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/MidiFromAIF.exe"))
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder and sees
    ''' no files from other tests.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateTempSubdirectory().FullName
    ' a whole MIDI file: header and one track holding only its end
    Private Shared ReadOnly Midi As Byte() = {77, 84, 104, 100, 0, 0, 0, 6, 0, 0, 0, 1, 0, 96,
                                               77, 84, 114, 107, 0, 0, 0, 4, 0, 255, 47, 0}

    ''' <summary>
    ''' Deletes the folder recursively, together with every MIDI file the program wrote into it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Dir, True)
    End Sub

    ' Standard input is closed, so the program's wait for a key ends.
    Private Function Run(lang As String, ParamArray args() As String) As String
        ' Relative names in the arguments resolve against this folder, and extracted files land
        ' beside their sources there.
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = Dir, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        info.ArgumentList.Add(Exe)
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        ' Each run sets LANG so the language of the program's messages follows it.
        info.Environment("LANG") = lang
        Using p = Process.Start(info)
            p.StandardInput.Close()
            ' Output is read to the end before waiting, so a full output pipe cannot block the
            ' child while the test waits for it to exit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Every run must exit with code 0, including runs that report errors.
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    ' ID, big-endian size, data and a pad byte after an odd size
    Private Shared Function Chunk(id As String, data As Byte()) As Byte()
        ' BitConverter gives the length in little-endian order on usual hosts, and reversing it
        ' yields the big-endian size. The pad array has upper bound -1 (empty) for even lengths
        ' and 0 (one byte) for odd ones. For example, 3 bytes of data become an ID, 00 00 00 03,
        ' the data and one pad byte, 12 bytes in all.
        Return Text.Encoding.ASCII.GetBytes(id).Concat(BitConverter.GetBytes(data.Length).Reverse()).
            Concat(data).Concat(New Byte(data.Length Mod 2 - 1) {}).ToArray()
    End Function

    ''' <summary>
    ''' The type ID and all chunks become the data of a single FORM chunk.
    ''' </summary>
    Private Sub WriteAif(name As String, type As String, ParamArray chunks()() As Byte)
        IO.File.WriteAllBytes(IO.Path.Combine(Dir, name),
            Chunk("FORM", Text.Encoding.ASCII.GetBytes(type).Concat(chunks.SelectMany(Function(c) c)).ToArray()))
    End Sub

    Private Function Saved(name As String) As Byte()
        Return IO.File.ReadAllBytes(IO.Path.Combine(Dir, name))
    End Function

    <Fact>
    Public Sub Usage_ShownForNoArgumentOrHelpOption_InGermanUnderGermanCulture()
        ' The three cases are no arguments, the short option and the long option.
        For Each args In New String()() {New String() {}, New String() {"/h"}, New String() {"--help"}}
            Assert.Contains("Usage:" & vbCrLf, Run("en_US.UTF-8", args))
        Next
        Assert.Contains("Anwendung:", Run("de_DE.UTF-8"))
        ' only a whole option counts
        Assert.DoesNotContain("Usage:", Run("en_US.UTF-8", "h"))
    End Sub

    <Fact>
    Public Sub Extract_SavesFirstMidChunkBesideFile_WithoutOverwriting()
        ' The odd-length NAME chunk checks that the reader skips pad bytes, and the later two-byte
        ' .mid chunk must be ignored.
        WriteAif("song.aif", "AIFF", Chunk("COMM", New Byte(17) {}), Chunk("NAME", {65, 66, 67}),
                 Chunk(".mid", Midi), Chunk("SSND", New Byte(7) {}), Chunk(".mid", {1, 2}))

        Assert.Contains("Extracted: " & IO.Path.Combine(Dir, "song.mid"), Run("en_US.UTF-8", "song.aif"))
        Assert.Equal(Midi, Saved("song.mid"))
        ' On the second run song.mid already exists, so the copy takes the next free name.
        Run("en_US.UTF-8", "song.aif")
        Assert.Equal(Midi, Saved("song (1).mid"))
        Assert.Equal(Midi, Saved("song.mid"))
    End Sub

    <Fact>
    Public Sub CommandLine_TakesSpacedNamesCommaListsAndWildcards()
        IO.Directory.CreateDirectory(IO.Path.Combine(Dir, "w"))
        For Each name In {"my song.aiff", "a.aif", "B.AIF", "w/1.aif", "w/2.aif"}
            WriteAif(name, "AIFF", Chunk(".mid", Midi))
        Next

        ' a.aif appears both inside the comma list and as its own argument.
        Run("en_US.UTF-8", "my song.aiff", "a.aif,B.AIF", "w/*.aif", "a.aif")
        ' the extension is replaced only in lower case, and a name given twice is taken once
        For Each name In {"my song.mid", "a.mid", "B.AIF.mid", "w/1.mid", "w/2.mid"}
            Assert.Equal(Midi, Saved(name))
        Next
        ' A second extraction of a.aif would have produced this file.
        Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "a (1).mid")))
    End Sub

    <Theory>
    <InlineData("en_US.UTF-8", "x.aif", "x.aif is not an aif(f) file", "Press any key")>
    <InlineData("en_US.UTF-8", "aifc.aif", "aifc.aif is not an aif(f) file", "Press any key")>
    <InlineData("en_US.UTF-8", "nomidi.aif", "nomidi.aif: no Midi chunk found", "Press any key")>
    <InlineData("en_US.UTF-8", "none.aif", "none.aif: File not found", "Press any key")>
    <InlineData("en_US.UTF-8", "nodir/x.aif", "nodir/x.aif: File not found", "Press any key")>
    <InlineData("de_DE.UTF-8", "none.aif", "none.aif: Datei nicht gefunden", "Weiter mit")>
    Public Sub Errors_AreReportedBeforeWaitingForAKey(lang As String, name As String, message As String, pressAnyKey As String)
        ' This file is plain text, not a FORM file.
        IO.File.WriteAllText(IO.Path.Combine(Dir, "x.aif"), "no sound")
        WriteAif("aifc.aif", "AIFC", Chunk(".mid", Midi))
        WriteAif("nomidi.aif", "AIFF", Chunk("COMM", New Byte(17) {}))

        Dim output = Run(lang, name)
        Assert.Contains(message, output)
        ' The search starts at the message, so the prompt must follow it.
        Assert.Contains(pressAnyKey, output.Substring(output.IndexOf(message)))
    End Sub
End Class
