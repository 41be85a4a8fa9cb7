Imports System.IO
Imports Xunit

Public Class AggiornamentoTest
    <Fact>
    Sub ControlloElencaIMancantiEICambiati()
        Dim sito As String = NuovaCartella()
        Dim radice As String = NuovaRadice()
        ' The site holds five files dated ORA. The root holds only three of them, with older
        ' contents: modulo.txt 40 seconds later than the site copy, guida.txt 20 seconds later,
        ' and indice.txt a day earlier.
        For Each nome As String In {"leggimi.txt", "dolmen.exe", "progra\moduli_base\modulo.txt", "help\guida.txt", "help\indice.txt"}
            Scrivi(sito, nome, "nuovo " & nome, ORA)
        Next
        Scrivi(radice, "progra\moduli_base\modulo.txt", "vecchio", ORA.AddSeconds(40))
        Scrivi(radice, "help\guida.txt", "vecchio", ORA.AddSeconds(20))
        Scrivi(radice, "help\indice.txt", "vecchio", ORA.AddDays(-1))
        ConSito(sito, Sub()
                          Using finestra As AggiornaProgra = ApriFinestra(radice)
                              ' ApriFinestra leaves silenzioso at 1, so this check sets it back to
                              ' 0 and runs with message boxes closed by the helper thread.
                              silenzioso = 0
                              ChiudendoMessaggi(Sub() finestra.aggiornamento(0))
                              ' Four entries are expected. The two files missing from the root are
                              ' listed with a leading backslash because their folder part is
                              ' empty. The day-old indice.txt and the 40-second-later modulo.txt
                              ' are listed too, while guida.txt, only 20 seconds later, is not.
                              ' Sorting ordinally makes the comparison independent of list order.
                              Assert.Equal({"\dolmen.exe", "\leggimi.txt", "help\indice.txt", "progra\moduli_base\modulo.txt"},
                                           finestra.Listb1.Items.Cast(Of String).OrderBy(Function(s) s, StringComparer.Ordinal))
                              Assert.Equal("Numero file da aggiornare : 4", finestra.nf1_c.Text)
                              Assert.True(finestra.trovatomenu_c.Visible)
                              ' aggint.txt under progra must record the same count the label
                              ' shows.
                              Assert.Equal("4", Leggi(radice, "progra\aggint.txt"))
                          End Using
                      End Sub)
    End Sub

    <Fact>
    Sub ScaricamentoScriveIFileConLaLoroOra()
        Dim sito As String = NuovaCartella()
        Dim radice As String = NuovaRadice()
        Scrivi(sito, "leggimi.txt", "radice", ORA)
        Scrivi(sito, "progra\moduli_base\modulo.txt", "modulo", ORA)
        ConSito(sito, Sub()
                          Using finestra As AggiornaProgra = ApriFinestra(radice)
                              ' Argument 1 downloads instead of only listing. The root starts
                              ' empty, so both site files must be created with their contents.
                              ChiudendoMessaggi(Sub() finestra.aggiornamento(1))
                              Assert.Equal("radice", Leggi(radice, "leggimi.txt"))
                              Assert.Equal("modulo", Leggi(radice, "progra\moduli_base\modulo.txt"))
                              ' The downloaded file must carry the site's timestamp rather than
                              ' the time of writing.
                              Assert.Equal(ORA, File.GetLastWriteTime(Path.Combine(radice, "progra", "moduli_base", "modulo.txt")))
                              Assert.Empty(finestra.Listb1.Items)
                              Assert.Equal("0", Leggi(radice, "progra\aggint.txt"))
                              ' A second check finds nothing, because the written files now match
                              ' the site entries.
                              finestra.aggiornamento(0)
                              Assert.Empty(finestra.Listb1.Items)
                          End Using
                      End Sub)
    End Sub

    <Fact>
    Sub VideoCorsoSoloConLaCasella()
        Dim sito As String = NuovaCartella()
        Scrivi(sito, "progra\anagrafica.txt", "a", ORA)
        Scrivi(sito, "videocorso\lezione.txt", "v", ORA)
        ConSito(sito, Sub()
                          Using finestra As AggiornaProgra = ApriFinestra(NuovaRadice())
                              ' Without the videocorso box checked, only the progra file is
                              ' listed; checking it adds the videocorso entry.
                              finestra.aggiornamento(0)
                              Assert.Equal({"progra\anagrafica.txt"}, finestra.Listb1.Items.Cast(Of String))
                              finestra.videocorso_c.Checked = True
                              finestra.aggiornamento(0)
                              Assert.Equal(2, finestra.Listb1.Items.Count)
                          End Using
                      End Sub)
    End Sub

    <Fact>
    Sub SitoIrraggiungibileNonElencaNulla()
        Using finestra As AggiornaProgra = ApriFinestra(NuovaRadice())
            Dim ritorno As Integer
            finestra.aggiornamento(0, ritorno)
            Assert.Equal(0, ritorno)
            Assert.Empty(finestra.Listb1.Items)
        End Using
    End Sub
End Class
