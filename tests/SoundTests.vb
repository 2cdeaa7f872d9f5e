''' <summary>
''' Builds .uax packages holding one Sound export whose data is a generated WAV, runs the program on
''' them, and checks the extracted files. Wav makes a 44-byte header plus 800 16-bit samples (1600
''' bytes). MakeSound puts an export named Beep under a group Fx. Its data is an empty property
''' list, the name WAV, an extra 32-bit zero only from version 63 on, then the compact length and
''' the WAV bytes. Packages of version 62 and 69 must both give a Beep.wav identical to Wav(), in a
''' folder named after each package file. The Ogg test links oggenc beside the program if it is
''' absent. It runs the export twice, then checks the OggS signature and that no temp files remain.
''' </summary>
Public Class SoundTests
    ''' <summary>
    ''' A RIFF WAV file: 8 kHz mono 16-bit, a tenth of a second of a 440 Hz tone.
    ''' </summary>
    Private Shared Function Wav() As Byte()
        Dim b As New Buf
        b.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
        b.I(36 + 1600)
        b.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        b.I(16).Write(CShort(1))
        b.Write(CShort(1))
        b.I(8000, 16000).Write(CShort(2))
        b.Write(CShort(16))
        b.Write(Text.Encoding.ASCII.GetBytes("data"))
        b.I(1600)
        For k = 0 To 799
            b.Write(CShort(8000 * Math.Sin(k * 2 * Math.PI * 440 / 8000)))
        Next
        Return b.Bytes()
    End Function

    Private Shared Function MakeSound(ByVal file As String, ByVal version As Integer) As String
        Dim pw As New PkgWriter(version)
        Dim core = pw.Import("Core", "Package", 0, "Engine")
        Dim group = pw.Export(pw.Import("Core", "Class", core, "Package"), "Fx", Nothing)
        Dim b As New Buf(pw)
        b.None().Nm("WAV")
        If version >= 63 Then b.I(0)
        b.CI(Wav().Length).Write(Wav())
        pw.Export(pw.Import("Core", "Class", core, "Sound"), "Beep", b, group)
        Return pw.Save(file)
    End Function

    <Fact>
    Public Sub WavIsTheStoredDataInBothLayouts()
        Dim dir = PkgWriter.TempDir()
        Dim output = PkgWriter.Run(MakeSound(Path.Combine(dir, "Old.uax"), 62), MakeSound(Path.Combine(dir, "New.uax"), 69))
        Assert.Contains("Exporting Sound'New.Fx.Beep'...", output)
        Assert.Equal(Wav(), File.ReadAllBytes(Path.Combine(dir, "Old/Sounds/Fx/Beep.wav")))
        Assert.Equal(Wav(), File.ReadAllBytes(Path.Combine(dir, "New/Sounds/Fx/Beep.wav")))
    End Sub

    <Fact>
    Public Sub OggThroughOggenc()
        Dim link = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "oggenc.exe")
        If Not File.Exists(link) Then Process.Start("ln", "-s /usr/bin/oggenc " & link).WaitForExit()
        Dim dir = PkgWriter.TempDir()
        Dim pkg = MakeSound(Path.Combine(dir, "Snd.uax"), 69)
        PkgWriter.Run("-ogg", pkg)
        ' A second run replaces the .ogg of the first.
        Assert.Contains("Finished.", PkgWriter.Run("-ogg", pkg))
        Dim ogg = File.ReadAllBytes(Path.Combine(dir, "Snd/Sounds/Fx/Beep.ogg"))
        Assert.Equal("OggS", Text.Encoding.ASCII.GetString(ogg, 0, 4))
        Assert.Empty(Directory.GetFiles(dir, "temp*"))
    End Sub
End Class
