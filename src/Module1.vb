''' <summary>
''' Extracts the embedded ".mid" chunk from AIFF files named on the command line and writes it
''' beside each source as a .mid file. Main splits the command line into quoted and unquoted names,
''' expands each into a directory plus wildcard pattern, then walks each matching file's chunks
''' using readUInt32 to decode the big-endian sizes. Every failure path sets the module-level pause
''' flag, which makes Main wait for a key before exiting. Usage prints help in the language chosen
''' by currentLanguage and ends the process, so calls to it never return.
''' </summary>
Module Module1

    ''' <summary>
    ''' Index 0 holds the English text and index 1 the German text, matching the values
    ''' currentLanguage can take.
    ''' </summary>
    Dim UsageText() = {
        vbCrLf & "MidiFromAIF extracts the first Midi chunk from an aif(f) soundfile" & vbCrLf &
        "and saves it to a mid-file of the same name in the same directory." & vbCrLf &
        "Freeware/Open Source: Everybody may freely use or copy the program." & vbCrLf &
        "Source: midifromaif.example - Author: Max Sample" & vbCrLf & vbCrLf &
        "Usage:" & vbCrLf &
        "Either drag one or more aif(f) files onto the program/icon or" & vbCrLf &
        "call at the command line: midifromaif <aif(f) file> [<aif(f) file>] [...]" & vbCrLf &
        "File names containing spaces or comma need to be ""enclosed"" this way." & vbCrLf,
        vbCrLf & "MidiFromAIF extrahiert den ersten Midi-Chunk aus einer Aif(f)-Datei" & vbCrLf &
        "und speichert ihn als Mid-Datei desselben Namens im selben Verzeichnis." & vbCrLf &
        "Freeware/Open Source: Jeder darf das Programm nutzen und kopieren." & vbCrLf &
        "Quelle: midifromaif.example - Autor: Max Sample" & vbCrLf & vbCrLf &
        "Anwendung:" & vbCrLf &
        "Entweder mit der Maus Aif(f)-Dateien auf das Programmsymbol ziehen oder" & vbCrLf &
        "Kommandozeilen-Aufruf: midifromaif <Aif(f)-Datei> [<Aif(f)-Datei>] [...]" & vbCrLf &
        "Dateinamen, die Leerzeichen oder Komma enthalten, sind so ""einzufassen""." & vbCrLf}
    ''' <summary>
    ''' Set by every error or warning path in Main; a run where every file succeeds exits without
    ''' waiting.
    ''' </summary>
    Dim pause As Boolean = False
    ''' <summary>
    ''' True is -1 in VB, so negating it yields index 1 (German) and any other language
    ''' yields 0 (English).
    ''' </summary>
    Dim currentLanguage = -(System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName = "de")
    ' little-endian (Intel) or big-endian (ARM) memory-architecture
    Dim littleEndian = BitConverter.IsLittleEndian

    Public Sub Main()
        ' Instantiate a resource set for the current culture.
        Dim resourceSet = My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.CurrentCulture, createIfNotExists:=False, tryParents:=True)

        Dim cmd = Command.Trim()
        ' Surrounding each flag with # makes the match whole-word: "-h" finds "#-h#", but "h"
        ' alone does not match. Usage ends the process, so nothing below runs.
        If cmd = "" Or "#/h#/help#-h#-help#--help#".Contains("#" & cmd.ToLower() & "#") Then Usage()

        ' use a Regex to split the commandline at non-quoted spaces
        Dim reQuoted = New System.Text.RegularExpressions.Regex(""".[^""]+""")
        Dim reSpaces = New System.Text.RegularExpressions.Regex("[ ,]+")
        ' Quoted names are collected first, with their quotes trimmed, so the spaces and commas
        ' inside them survive the split.
        Dim files = (From it In reQuoted.Matches(cmd).OfType(Of System.Text.RegularExpressions.Match)() _
             Select it.Value.Trim(""""c)).ToList()
        ' Quoted parts are removed before splitting on runs of spaces or commas, with at most 1000
        ' pieces. Empty pieces at the ends are dropped on the next line.
        files.AddRange(reSpaces.Split(reQuoted.Replace(cmd, ""), 1000))
        ' Distinct removes only identical spellings, so the same file written two different ways
        ' is processed twice.
        Dim filenames = (From f In files Where f.Length <> 0).Distinct.ToArray()
        If filenames.Length = 0 Then Usage()

        For Each name In filenames
            Dim dir As String
            Dim pat = name.Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar,
                                 IO.Path.VolumeSeparatorChar).Last()
            ' For "C:\music\*.aif", pat is "*.aif" and dir is "C:\music\". For a bare "song.aif",
            ' the directory is ".".
            If pat = name Then dir = "." Else dir = Left(name, name.Length - pat.Length)
            ' A missing directory yields an empty array and is reported as not found.
            Dim names = If(My.Computer.FileSystem.DirectoryExists(dir), My.Computer.FileSystem.GetFiles(dir, FileIO.SearchOption.SearchTopLevelOnly, pat).ToArray(), {})
            If names.Length = 0 Then
                System.Console.WriteLine(name & ": " & My.Resources.FileNotFound)
                pause = True
            Else
                For Each file In names
                    Dim reader As IO.BinaryReader
                    Try
                        reader = New IO.BinaryReader(
                            New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read), System.Text.Encoding.ASCII)
                    Catch ex As Exception
                        System.Console.WriteLine(file & ": " & My.Resources.Err & " (" & vbCrLf & ex.Message & ")" & vbCrLf)
                        pause = True
                        Continue For
                    End Try
                    If New String(reader.ReadChars(4)) <> "FORM" Then
                        System.Console.WriteLine(file & " " & My.Resources.noAIF & vbCrLf)
                        pause = True
                        reader.Close()
                        Continue For
                    End If

                    Dim size = readUInt32(reader)
                    ' The size field counts the bytes after the 8-byte header, so this gives the
                    ' file's end offset, plus one pad byte when odd. For example, 100 becomes 108
                    ' and 101 becomes 110.
                    size = CUInt(size + IIf(size And 1, 9, 8))
                    ' Only the "AIFF" form type is accepted; any other form type gets the noAIF
                    ' message.
                    If New String(reader.ReadChars(4)) <> "AIFF" Then
                        System.Console.WriteLine(file & " " & My.Resources.noAIF & vbCrLf)
                        pause = True
                        reader.Close()
                        Continue For
                    End If

                    Dim chunkName As String = ""
                    ' The loop stops at the end offset from above, or once a ".mid" chunk has been
                    ' read.
                    While reader.BaseStream.Position < size And chunkName <> ".mid"
                        chunkName = New String(reader.ReadChars(4))
                        Dim chunkSize = readUInt32(reader)
                        If chunkName = ".mid" Then
                            Dim data = reader.ReadBytes(chunkSize)
                            Dim ext = IO.Path.GetExtension(file)
                            Dim baseName As String
                            ' The comparison is case-sensitive, so "x.AIF" keeps its extension and
                            ' becomes "x.AIF.mid".
                            If ext = ".aiff" Or ext = ".aif" Then
                                baseName = IO.Path.Combine(IO.Path.GetDirectoryName(file), IO.Path.GetFileNameWithoutExtension(file))
                            Else
                                baseName = file
                            End If
                            Dim i = 0
                            Dim filename As String
                            Do
                                ' Tries "song.mid", then "song (1).mid", "song (2).mid" and so on,
                                ' until a name does not exist yet.
                                filename = baseName & IIf(i = 0, "", " (" & i & ")") & ".mid"
                                i += 1
                            Loop While FileIO.FileSystem.FileExists(filename)
                            Try
                                ' The target name was just checked to be absent, so appending
                                ' creates a new file.
                                My.Computer.FileSystem.WriteAllBytes(filename, data, append:=True)
                                System.Console.WriteLine(My.Resources.extracted & ": " & filename & vbCrLf)
                            Catch ex As Exception
                                System.Console.WriteLine(filename & ": " & My.Resources.Err & " (" & ex.Message & ")")
                                pause = True
                            End Try
                            ' chunkName stays ".mid", so a write failure is reported only by the
                            ' Catch above, not as a missing MIDI chunk.
                            Exit While
                        Else
                            ' Skips the chunk body plus its pad byte when the size is odd; a size
                            ' of 7 advances 8 bytes.
                            reader.BaseStream.Position += chunkSize + (chunkSize And 1)
                        End If
                    End While
                    reader.Close()
                    If chunkName <> ".mid" Then
                        System.Console.WriteLine(file & ": " & My.Resources.noMIDI & vbCrLf)
                        pause = True
                    End If
                Next
            End If
        Next

        ' Keeps the messages on screen until a key is pressed.
        If pause Then
            System.Console.WriteLine(vbCrLf & My.Resources.PressAnyKey)
            System.Console.ReadKey(False)
        End If
    End Sub

    Public Function readUInt32(binreader As IO.BinaryReader) As UInt32
        If littleEndian Then
            ' AIFF stores sizes big-endian, so the bytes are reversed on little-endian hosts: 00
            ' 00 01 02 becomes 258.
            Return System.BitConverter.ToUInt32(binreader.ReadBytes(4).Reverse.ToArray, 0)
        Else
            Return System.BitConverter.ToUInt32(binreader.ReadBytes(4), 0)
        End If
    End Function

    Public Sub Usage()
        ' currentLanguage is 0 or 1, selecting the English or German text.
        System.Console.WriteLine(UsageText(currentLanguage))
        End
    End Sub
End Module
