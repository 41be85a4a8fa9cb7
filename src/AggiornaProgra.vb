''' <summary>
''' Compares the update list published on the network with the files under the local root folder,
''' and either reports or downloads the entries that differ. The buttons and the silent Load path
''' call aggiornamento, which fetches the list into the temp folder and has letturafilelista_ fill
''' the filnet array. It then hands the array to reportutente, which marks outdated entries in daup.
''' If the updater executable itself is outdated, only that file is handled. Otherwise each marked
''' file is listed and, in download mode, fetched through scaricafile_. The pending count is written
''' to aggint.txt.
''' </summary>
Public Class AggiornaProgra

    ''' <summary>
    ''' Check-only run: chefare 0 makes reportutente count and show the outdated files without
    ''' downloading anything.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Cursor.Current = Cursors.WaitCursor
        aggiornamento(0)
        Cursor.Current = Cursors.Default
    End Sub


    ''' <summary>
    ''' chefare 0 only reports and 1 downloads. ritorno starts at 1, and the method stops once the
    ''' list download leaves it at 0; reportutente takes it ByVal, so its later changes never come
    ''' back here.
    ''' </summary>
    Sub aggiornamento(ByVal chefare As Integer, Optional ByRef ritorno As Integer = 1)
        Dim filnet(DIM001) As String
        Dim nomfillis As String = dirtmploc & "\" & NFLIST
        ritorno = 1
        Dim nronet As Integer

        ' Removing an earlier copy first means a failed download cannot leave an old list to be
        ' parsed.
        If Dir(nomfillis) <> "" Then Kill(nomfillis)
        scaricadarete(dirvernet & "/" & NFLIST, nomfillis, ritorno)

        If ritorno = 0 Then Exit Sub
        ' letturafilelista_ writes into the elements of filnet and sets nronet to the count of
        ' non-empty entries packed at the front.
        If letturafilelista_(nomfillis, nronet, filnet) = False Then Exit Sub
        reportutente(nronet, filnet, chefare, ritorno)
    End Sub


    ''' <summary>
    ''' Works in two passes: the first marks outdated entries in daup and looks for the updater, and
    ''' the second lists or downloads the marked ones.
    ''' </summary>
    Sub reportutente(ByVal nronet As Integer, ByVal filnet() As String, ByVal chefare As Integer, Optional ByVal ritorno As Integer = 1)
        Dim dim1net As Integer = 0
        Dim dir1net As String = ""
        Dim data1net As String = ""
        Dim ora1net As String = ""
        Dim nf1net As String = ""
        Dim dim1loc As Integer = 0
        Dim ora1loc As String = ""
        Dim data1loc As String = ""
        Dim dir1loc As String = ""
        Dim filloc As String = ""
        Dim sec1net As Integer
        Dim sec1loc As Integer
        Dim dasc As Integer = 0
        Dim daup() As Integer
        Dim kbdalib As Integer = 0
        Dim kbdavid As Double = 0
        Dim link As String = ""
        Dim aggint As Integer = -1
        Dim trovatopri As Integer = 0
        ' daup shares its indexes with filnet; 1 marks an entry as to be downloaded.
        ReDim daup(DIM001)
        ritorno = 1

        ' Clears the warning label and the list so each run starts from an empty display.
        trovatomenu_c.Visible = False
        Listb1.Items.Clear()
        Listb1.Refresh()

        For e As Integer = 0 To nronet - 1
            daup(e) = 0

            'leggo i dati del file da scaricare
            If datifilnet_(filnet(e), dir1net, dim1net, data1net, ora1net, sec1net, nf1net) = False Then Exit Sub

            'cerco il file direttamente nela cartella di root del programma in uso
            If dir1net <> "" Then
                filloc = dirootloc & "\" & dir1net & "\" & nf1net
            Else
                filloc = dirootloc & "\" & nf1net
            End If

            'se il file è presente verifica se vano aggiornato
            If Dir(filloc) <> "" Then
                Dim infofi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(filloc)
                ' When the local file is missing, data1loc and sec1loc keep the previous entry's
                ' values, but dasc 0 forces the mark anyway.
                If datifilloc_(dirootloc, infofi, dir1loc, dim1loc, data1loc, ora1loc, sec1loc, filloc) = False Then Exit Sub
                dasc = 1
            Else
                dasc = 0
            End If

            'se data versione e/o dimensioni file sono differenti marca il file come da ascaricare
            If data1net <> data1loc Or Math.Abs(sec1net - sec1loc) > DIFFMAX Or dasc = 0 Then
                daup(e) = 1

                'individua se ci sono (prima di terminare i controlli) i due programmi principali che sono installati direttamente in dolmen4_3
                'Dolmen.exe Agginternet.exe
                If InStr(LCase(filnet(e)), "dolmen.exe") > 0 Then
                    trovatopri = 1
                End If
                ' Only the first matching index is kept, so a later duplicate entry is ignored.
                If aggint = -1 And InStr(LCase(filnet(e)), "agginternet.exe") > 0 Then
                    aggint = e
                End If

                ' Counts every marked file, including the updater, and sums the sizes given in the
                ' list.
                kbdalib += 1
                kbdavid += dim1net
            End If
        Next e

        'se presente il file agginternet.exe, procedo solo con l'aggiornamento di esso, in quanto il resto degli aggiornamenti avviene in automatico all'avvio del programma aggiornato
        If aggint <> -1 Then
            'report all'utente
            If chefare = 0 Then
                If silenzioso = 0 Then MsgBox("Per procedere occorre aggiornare questo programma: " & vbCr &
                                              "premi <Scarica Aggiornamenti> ed esegui nuvamente <A> (Aggiornamenti Internet).",
                                              MsgBoxStyle.Information, TITOLOPROG)
            Else
                'aggiornamento
                If scaricafile_(filnet(aggint)) = True Then
                    ' After the updater downloads successfully, the count drops by one and is
                    ' saved, and the program then ends with End, so the other marked files wait
                    ' for the next run.
                    kbdalib -= 1
                    scriviAggintPerMenu(kbdalib)
                    MsgBox("Aggiornamento effettuato." & vbCr &
                           "Eseguire nuvamente <A> (Aggiornamenti Internet)", MsgBoxStyle.Information, TITOLOPROG)
                    End
                End If
            End If
        Else
            ' Counters restart because the second pass counts only the files it actually reaches;
            ' in download mode a failed download stops the loop early.
            kbdalib = 0
            kbdavid = 0#

            For e As Integer = 0 To nronet - 1
                If daup(e) = 1 Then
                    If datifilnet_(filnet(e), dir1net, dim1net, data1net, ora1net, sec1net, nf1net) = False Then Exit Sub
                    Listb1.Items.Add(dir1net & "\" & nf1net)
                    Listb1.SelectedIndex = Listb1.Items.Count - 1
                    Listb1.Refresh()
                    If chefare = 1 Then
                        ' If controllaCartelle leaves ritorno at 0, the method exits before
                        ' aggiornamento's file is written at the end.
                        controllaCartelle(dirootloc, dirootloc & "\" & CartellaVera_(dir1net) & "\" & nf1net, 0, 1, ritorno)
                        If ritorno = 0 Then Exit Sub
                        ' On a failed download the loop stops, so the counters cover only the
                        ' files handled so far.
                        If scaricafile_(filnet(e)) = False Then Exit For
                    End If
                    kbdalib += 1
                    kbdavid = kbdavid + dim1net
                End If
            Next e

            If chefare = 0 Then
                If silenzioso = 0 Then
                    link = "Numero file da aggiornare : " & kbdalib & vbCr &
                            "Dimensioni in byte : " & kbdavid
                    ' The warning label and text appear when the main program file was among the
                    ' marked entries.
                    If trovatopri = 1 Then
                        trovatomenu_c.Visible = True
                        link = link & vbCr & vbCr &
                               "ATTENZIONE: questo aggiornamento comprende il menu principale, occorre chiuderlo prima di procedere."
                    End If

                    MsgBox(link, MsgBoxStyle.Information, TITOLOPROG)
                    nf1_c.Text = "Numero file da aggiornare : " & kbdalib
                    kb1_c.Text = "Dimensioni in byte (non compressi)    : " & kbdavid
                End If
            Else
                ' After downloading, kbdalib is zeroed, so the file written below records 0.
                MsgBox("Numero file aggiornati : " & kbdalib & vbCr & "Dimensioni in byte : " & kbdavid, MsgBoxStyle.Information, TITOLOPROG)
                Listb1.Items.Clear()
                nf1_c.Text = "Numero file da aggiornare : 0"
                kb1_c.Text = "Dimensioni file (byte)    : 0"
                kbdalib = 0
            End If
        End If

        ' Runs in check mode too, so aggint.txt then holds the number of pending files.
        scriviAggintPerMenu(kbdalib)
    End Sub

    ''' <summary>
    ''' OpenMode.Output replaces any earlier aggint.txt, so it holds only the latest number.
    ''' </summary>
    Sub scriviAggintPerMenu(nf As Integer)
        Dim ff As Integer = FreeFile()
        FileOpen(ff, dirproloc & "\aggint.txt", OpenMode.Output)
        WriteLine(ff, nf)
        FileClose(ff)
    End Sub

    Function scaricafile_(ByVal filnet As String) As Boolean
        Dim ritdl As Integer
        Dim sec1net As Integer = 0
        Dim data1net As String = ""
        Dim nf1net As String = ""
        Dim dim1net As Integer = 0
        Dim nf1locver As String = ""
        Dim dir1 As String = ""
        Dim dtmodfiloc As Date
        Dim ora1net As String = ""
        datifilnet_(filnet, dir1, dim1net, data1net, ora1net, sec1net, nf1net)
        ' The updater arrives under a .tmp name, so the running program's own executable is never
        ' overwritten.
        If LCase(nf1net) = "agginternet.exe" Then nf1locver = nf1net & ".tmp" Else nf1locver = nf1net

        dir1 = dirootloc & "\" & dir1

        ' These checks reject entries whose full path would fall outside the root or temp folder,
        ' for instance through "..\" segments.
        If Not PercorsoInterno_(dirootloc, dir1 & "\" & nf1locver) Then Return False
        If Not PercorsoInterno_(dirtmploc, dirtmploc & "\" & filnet) Then Return False
        If Not PercorsoInterno_(dirtmploc, dirtmploc & "\" & nf1locver) Then Return False

        If Dir(dirtmploc & "\" & filnet) <> "" Then Kill(dirtmploc & "\" & filnet)
        scaricadarete(dirootnet & "/" & filnet, dirtmploc & "\" & filnet, ritdl)
        If ritdl = 0 Then Return False

        If Dir(dirtmploc & "\" & nf1locver) <> "" Then Kill(dirtmploc & "\" & nf1locver)

        ' Any existing local copy is first saved to the temp folder, then deleted so the archive
        ' can be unpacked in its place.
        If Dir(dir1 & "\" & nf1locver) <> "" Then
            FileCopy(dir1 & "\" & nf1locver, dirtmploc & "\" & nf1locver)
            ' The error trap covers only the Kill; a locked file, such as a running program, jumps
            ' to errore.
            On Error GoTo errore
            Kill(dir1 & "\" & nf1locver)
            On Error GoTo 0
        End If

        ZipDecomprimiFile(dirtmploc & "\" & filnet, dir1 & "\" & nf1locver)
        ' data1net holds the year in characters 1-4, the month in 5-6 and the day in 7-8, and
        ' ora1net holds hours, minutes and seconds as two characters each.
        dtmodfiloc = New Date(CInt(Mid(data1net, 1, 4)), CInt(Mid(data1net, 5, 2)), CInt(Mid(data1net, 7, 2)), CInt(Mid(ora1net, 1, 2)), CInt(Mid(ora1net, 3, 2)), CInt(Mid(ora1net, 5, 2)))
        ' Gives the new file the listed date and time, which are the values reportutente compares
        ' on later runs.
        System.IO.File.SetLastWriteTime(dir1 & "\" & nf1locver, dtmodfiloc)
        ' Only the downloaded archive is removed; the saved copy of the old file stays in the temp
        ' folder.
        Kill(dirtmploc & "\" & filnet)
        Return True

errore:
        MsgBox("Errore nella copia del programma : " & nf1locver & vbCr &
                "E' molto probabile che sia in esecuzione!" & vbCr &
               "Chiudere l'applicazione e riprovare.", MsgBoxStyle.Exclamation, TITOLOPROG)
        Return False
    End Function

    Private Function PercorsoInterno_(ByVal base As String, ByVal percorso As String) As Boolean
        Try
            ' The root is given exactly one trailing separator, so a base of C:\root accepts
            ' C:\root\x but not C:\root2\x.
            Dim radice As String = System.IO.Path.GetFullPath(base & "\").TrimEnd("\"c, "/"c) & System.IO.Path.DirectorySeparatorChar
            Dim pieno As String = System.IO.Path.GetFullPath(percorso)
            Return pieno.StartsWith(radice, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills filnet by slot number, so entries may arrive in any order and leave gaps.
    ''' </summary>
    Function letturafilelista_(ByVal nomfillis As String, ByRef nronet As Integer, ByVal filnet() As String) As Boolean

        Dim recordil As String
        Dim tipdato() As Integer
        Dim relprog As String = ""
        Dim reldolmen As String = ""
        Dim titdato As String = ""

        ReDim tipdato(2)

        nronet = 0
        Try
            Using reader As New System.IO.StreamReader(nomfillis)
                'ciclo per la lettura delle linee (record) del file
                recordil = reader.ReadLine
                Do Until recordil Is Nothing
                    ' For a file line, tipdato(0) is the slot index and titdato the entry text.
                    If recordfiledati(recordil, "nomefil01", titdato, tipdato) = 1 Then
                        Dim inserifile As Integer = 1

                        ' Entries containing "videocorso" are kept only when the videocorso
                        ' checkbox is ticked.
                        If InStr(LCase(titdato), "videocorso") > 0 Then
                            If videocorso_c.Checked = False Then
                                inserifile = 0
                            End If
                        End If

                        If inserifile = 1 Then
                            filnet(tipdato(0)) = titdato
                            ' nronet becomes one past the highest filled slot. For example, slots
                            ' 4 then 2 give nronet 5.
                            nronet = Math.Max(tipdato(0) + 1, nronet)
                        Else
                            ' A skipped entry blanks its slot without raising nronet, and the
                            ' compaction below removes it.
                            filnet(tipdato(0)) = ""
                        End If
                    Else

                        If recordfiledati(recordil, "releasequestoprogramma", titdato, tipdato) = 1 Then
                            relprog = titdato
                        ElseIf recordfiledati(recordil, "releasedolmen", titdato, tipdato) = 1 Then
                            reldolmen = titdato
                        End If
                    End If
                    recordil = reader.ReadLine
                Loop
                reader.Close()
            End Using

        Catch ex As Exception
            If silenzioso = 0 Then MsgBox("Errore in lettura del file " & nomfillis & vbCr & "Messaggio: " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "DOLMENWIN")
            Return False
        End Try

        'eliminazione dei codici vuoti nell'array dei file da scaricare
        Dim i As Integer = 0
        ' Unassigned slots are Nothing, which compares equal to "" in VB, so gaps are removed too.
        ' Example: a, empty, b with nronet 3 shifts to a, b and nronet 2.
        Do While i < nronet
            If filnet(i) = "" Then
                For j As Integer = i To nronet - 2
                    filnet(j) = filnet(j + 1)
                Next
                nronet -= 1
            Else
                i += 1
            End If
        Loop

        Return True
    End Function

    ''' <summary>
    ''' In silent mode the form runs one check, then ends the process without waiting for the user.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If silenzioso = 1 Then
            aggiornamento(0)
            End
        End If
    End Sub

    ''' <summary>
    ''' Download run: chefare 1 makes reportutente fetch each marked file.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Cursor.Current = Cursors.WaitCursor
        aggiornamento(1)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub omniais_c_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles omniais_c.CheckedChanged
        ' While disattivaclick is True, checkbox changes do not call settaditta.
        If disattivaclick = True Then Exit Sub
        settaditta()

    End Sub

    Private Sub dolmen_c_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dolmen_c.CheckedChanged
        If disattivaclick = True Then Exit Sub
        settaditta()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
End Class
