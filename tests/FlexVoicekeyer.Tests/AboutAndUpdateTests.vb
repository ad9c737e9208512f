Imports System.IO
Imports NAudio.Wave

''' <summary>The About dialog, the update check and the peak normalizer's rules.</summary>
Public Class AboutAndUpdateTests
    <Fact>
    Public Sub AboutRefusesAWrongKeyAndCancelStoresNothing()
        ' The About dialog is a window, so it runs on the UI thread. The stored callsign is
        ' blanked first so the final assert can tell that Cancel wrote nothing.
        RunUi(Sub()
                  Dim conf As New GlobalConfig()
                  conf.SetValue("General", "KeyCallsign", "")
                  Using dialog As New about()
                      dialog.Show()
                      ' The dialog's first control is a table holding the labels, the callsign
                      ' box, the key box, and a flow panel with the buttons.
                      Dim table = dialog.Controls(0)
                      Dim labels = table.Controls.OfType(Of Label)().ToList()
                      Assert.Equal("Flex Voicekeyer V 1.0.0", labels(0).Text)
                      Dim boxes = table.Controls.OfType(Of TextBox)().ToList()
                      boxes(0).Text = "DL1ABC"
                      boxes(1).Text = "0BADC0DE"
                      Dim buttons = table.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().ToList()
                      buttons.Single(Function(b) b.Text = "OK").PerformClick()
                      ' A refused key leaves DialogResult at None, so the dialog stays open. Tag
                      ' stays empty and the error appears in one of the labels.
                      Assert.Equal(DialogResult.None, dialog.DialogResult)
                      Assert.Null(dialog.Tag)
                      Assert.Contains(labels, Function(l) l.Text = "The key is not valid for this callsign.")
                      buttons.Single(Function(b) b.Text = "Cancel").PerformClick()
                      Assert.Equal(DialogResult.Cancel, dialog.DialogResult)
                  End Using
                  ' A fresh GlobalConfig reads what was persisted, so an empty value shows Cancel
                  ' stored no callsign.
                  Assert.Equal("", New GlobalConfig().GetValue("General", "KeyCallsign"))
              End Sub)
    End Sub

    <Fact>
    Public Sub DonationKeysAreRefusedUnlessTheyMatch()
        Dim donation As New DonationService()
        Assert.False(donation.ValidateKey("DL1ABC", "", "Flex Voicekeyer"))
        Assert.False(donation.ValidateKey("DL1ABC", "0BADC0DE", "Flex Voicekeyer"))
        ' A missing callsign is not refused with False; the call throws NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Sub() donation.ValidateKey(Nothing, "0BADC0DE", "Flex Voicekeyer"))
    End Sub

    <Fact>
    Public Sub VersionsCompareByNumericParts()
        ' The updater is a window, so it is made on the windows' thread like every other.
        RunUi(Sub()
                  Dim updater As New Updater()
                  ' Parts compare as numbers, and a missing part counts as 0. So "1.2" equals
                  ' "1.2.0", and "1.10" beats "1.9", unlike a text comparison. A non-numeric part
                  ' such as "1-beta" throws FormatException.
                  Assert.Equal(0, updater.CompareVersions("1.2", "1.2.0"))
                  Assert.Equal(1, updater.CompareVersions("1.10", "1.9"))
                  Assert.Equal(-1, updater.CompareVersions("1.0.0", "1.0.1"))
                  Assert.Throws(Of FormatException)(Sub() updater.CompareVersions("1.0.0", "1.1-beta"))
              End Sub)
    End Sub

    <Fact>
    Public Sub UpdateCheckReportsAnUnreachableAddress()
        RunUi(Sub()
                  Using dialogs As New Dialogs()
                      Dim check = New Updater().CheckVersionAsync()
                      ' The check runs asynchronously and may take up to 30 s. It must end with
                      ' exactly one message carrying the German error prefix.
                      Assert.True(WaitFor(Function() check.IsCompleted, 30000))
                      Assert.StartsWith("Fehler beim Überprüfen der Version: ", Assert.Single(dialogs.Messages))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub PeakGoesToMinus3dBFSCappedAt12dBAndInvalidSamplesAreRefused()
        ' The gain brings the peak to -3 dBFS: for 0.5 it is 10^(-3/20)/0.5 ≈ 0.708/0.5 ≈ 1.416. A
        ' peak of 0.01 would need ≈ 70.8 and is capped at 10^(12/20) ≈ 3.98. A zero peak keeps
        ' gain 1, while negative or NaN peaks throw.
        Assert.Equal(CSng(10 ^ (-3.0 / 20) / 0.5), PeakNormalizer.GainForPeak(0.5F), 4)
        Assert.Equal(CSng(10 ^ (12.0 / 20)), PeakNormalizer.GainForPeak(0.01F), 4)
        Assert.Equal(1.0F, PeakNormalizer.GainForPeak(0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PeakNormalizer.GainForPeak(-0.1F))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PeakNormalizer.GainForPeak(Single.NaN))

        Dim broken = Path.Combine(Root, "broken.wav")
        Using writer As New WaveFileWriter(broken, WaveFormat.CreateIeeeFloatWaveFormat(48000, 1))
            ' The NaN sample is what the normalizing pass must refuse.
            writer.WriteSamples({0.1F, Single.NaN, 0.2F}, 0, 3)
        End Using
        Using reader As New AudioFileReader(broken)
            ' Without normalization the same reader comes back unchecked, so the NaN goes
            ' unnoticed.
            Assert.Same(reader, PeakNormalizer.Prepare(reader, False))
            ' Starting at 4, the reader must end at position 0 even though the normalizing scan
            ' throws on the NaN.
            reader.Position = 4
            Assert.Throws(Of InvalidDataException)(Sub() PeakNormalizer.Prepare(reader, True))
            Assert.Equal(0, reader.Position)
        End Using
    End Sub
End Class
