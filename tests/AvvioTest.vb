Imports System.IO
Imports Xunit

Public Class AvvioTest
    ' With the site reachable, a window that opened would run the silent check and write aggint.txt.
    <Theory>
    <InlineData("manuali", Nothing)>
    <InlineData("", "1")>
    Sub AvvioSilenzioso(cartellaMancante As String, aggint As String)
        Dim sito As String = NuovaCartella()
        Scrivi(sito, "progra\anagrafica.txt", "a", ORA)
        ' With manuali missing, the program must end before any check runs, so no aggint.txt
        ' appears (Nothing). With every folder present, the silent check finds the one missing
        ' site file and writes "1".
        ConSito(sito, Sub()
                          Dim radice As String = NuovaRadice(cartellaMancante)
                          ' The extra argument makes the launch silent, so no window interaction
                          ' is needed and the process should exit on its own.
                          Using programma As Process = AvviaProgramma(radice, "silenzioso=1|")
                              Assert.True(programma.WaitForExit(60000))
                          End Using
                          ' Nothing stands for an absent aggint.txt, matching the first case.
                          Assert.Equal(aggint, If(File.Exists(Path.Combine(radice, "progra", "aggint.txt")), Leggi(radice, "progra\aggint.txt"), Nothing))
                      End Sub)
    End Sub

    <Fact>
    Sub AutoaggiornamentoScriveSoloIlTmpETermina()
        Dim sito As String = NuovaCartella()
        ' The site offers a new agginternet.exe alongside an ordinary progra file.
        Scrivi(sito, "agginternet.exe", "nuovo", ORA)
        Scrivi(sito, "progra\anagrafica.txt", "a", ORA)
        ConSito(sito, Sub()
                          Dim radice As String = NuovaRadice()
                          Using programma As Process = AvviaProgramma(radice)
                              ' Clicks Scarica Aggiornamenti, then OK on the message that follows.
                              Process.Start("timeout", "60 sh -c ""W=$(xdotool search --sync --name PRIVERIO | head -1); sleep 1; " &
                                            "xdotool mousemove --window $W 280 42 click 1; xdotool search --sync --name 'AGGIORNAMENTI DOLMEN'; sleep 1; xdotool key Return""").WaitForExit()
                              ' After the click and the OK, the program must end by itself.
                              Assert.True(programma.WaitForExit(30000))
                          End Using
                          ' The new executable is expected only as a .tmp beside the root. Neither
                          ' the executable nor the progra file is written.
                          Assert.Equal("nuovo", Leggi(radice, "agginternet.exe.tmp"))
                          Assert.False(File.Exists(Path.Combine(radice, "agginternet.exe")))
                          Assert.False(File.Exists(Path.Combine(radice, "progra", "anagrafica.txt")))
                      End Sub)
    End Sub
End Class
