''' <summary>
''' Starts the updater. It reads "|name=value|" parameters from the command line and derives the
''' local folders from the diroot value and the network addresses from a setting and the release. It
''' then checks that every local subfolder exists and runs the AggiornaProgra form. A missing diroot
''' or release, or a missing subfolder, ends the program before the form appears.
''' </summary>
Module Module1
    Public Const DIRMADRENET = "masternet"
    Public Const RELEASE = "2.1"
    Public Const ARGOMENTO = ""
    Public Const NFLIST = "listafile.txt"
    Public Const TITOLOPROG = "AGGIORNAMENTI DOLMEN-OMNIAIS DA INTERNET"
    Public Const DIM001 = 10000
    Public Const FTPUSA = 1
    Public Const FTPUTENTE = "<FTP_USER>"
    Public Const FTPPSS = "<FTP_PASSWORD>"
    Public DIFFMAX As Integer = 30
    Public disattivaclick As Boolean = False
    ''' <summary>
    ''' main replaces reldolmen, dirootloc and the six subfolder paths, and settaditta replaces both
    ''' network addresses, so these initial values hold only until then.
    ''' </summary>
    Public reldolmen As String = "4.3"
    Public dirvernet As String = "http://www.updates.example/masternet/v4_3"
    Public dirootloc As String = "c:\dolmen4_3"
    Public dirproloc As String = "c:\dolmen4_3\progra"
    Public dircusloc As String = "c:\dolmen4_3\custom"
    Public dirhlploc As String = "c:\dolmen4_3\help"
    Public dirmanloc As String = "c:\dolmen4_3\manuali"
    Public dirtmploc As String = "c:\dolmen4_3\temp"
    Public dirvidloc As String = "c:\dolmen4_3\videocorso"
    Public dirootnet As String = "http://www.updates.example/masternet/v4_3/dolmen4_3"
    Public silenzioso As Integer = 0 ' flag utilizzabile per far "lavorare silenzioso l'aggiornamento automatico

    Sub main()
        Dim stringa_comando As String = ""
        Dim nom As String = ""
        AggiornaProgra.Text = "PRIVERIO DOLMEN - Agginternet" & " - " & RELEASE
        ' When this is False the command line is ignored, and the empty string makes the parameter
        ' check fail, which ends the program.
        Dim lavoroinizialebeta = True 'True = sono in PRODUZIONE
        If lavoroinizialebeta Then
            AggiornaProgra.betatest.Visible = False
            stringa_comando = Command()
        Else
            AggiornaProgra.betatest.Visible = True
            stringa_comando = ""
        End If
        ' Or evaluates both calls, so both values are read; if either is missing, the program
        ' ends.
        If estraistringadatesto_(stringa_comando, "diroot", dirootloc) = 0 Or estraistringadatesto_(stringa_comando, "release", reldolmen) = 0 Then
            MsgBox("Errore nei parametri.", vbCritical, TITOLOPROG)
            End
        End If
        If estraistringadatesto_(stringa_comando, "silenzioso", nom) = 0 Then
            silenzioso = 0
        Else
            ' Val reads a leading number, so "1" gives 1 and non-numeric text gives 0.
            silenzioso = CInt(Val(nom))
        End If

        dirootloc = LCase(Trim(dirootloc))
        dirproloc = dirootloc & "\progra"
        dircusloc = dirootloc & "\custom"
        dirhlploc = dirootloc & "\help"
        dirmanloc = dirootloc & "\manuali"
        dirtmploc = dirootloc & "\temp"
        dirvidloc = dirootloc & "\videocorso"
        AggiornaProgra.diroot_c.Text = dirootloc

        ' disattivaclick is True only while the checkbox is set and settaditta runs.
        disattivaclick = True
        AggiornaProgra.dolmen_c.Checked = True
        settaditta()
        disattivaclick = False

        servizioEsistenzaCartellaBase_(dirproloc)
        servizioEsistenzaCartellaBase_(dircusloc)
        servizioEsistenzaCartellaBase_(dirhlploc)
        servizioEsistenzaCartellaBase_(dirmanloc)
        servizioEsistenzaCartellaBase_(dirtmploc)
        servizioEsistenzaCartellaBase_(dirvidloc)

        Application.Run(AggiornaProgra)

    End Sub

    ''' <summary>
    ''' Dir returns "" for a missing folder. End then stops the whole application, without a message
    ''' when silenzioso is not 0.
    ''' </summary>
    Public Sub servizioEsistenzaCartellaBase_(ByVal nomdir As String)
        Dim stre As String
        stre = Dir(nomdir, FileAttribute.Directory)
        If stre = "" Then
            If silenzioso = 0 Then MsgBox("Cartella inesistente : " & nomdir, vbCritical, TITOLOPROG)
            End
        End If
    End Sub

   
    ''' <summary>
    ''' Downloads the address nfnet into the local file nfloc: ritorno 1 on success, 0 on any failure,
    ''' with a message unless silenzioso is not 0. The caller deletes nfloc first.
    ''' </summary>
    Public Sub scaricadarete(ByVal nfnet As String, ByVal nfloc As String, ByRef ritorno As Integer)
        ritorno = 1
        Try
            My.Computer.Network.DownloadFile(nfnet, nfloc, FTPUTENTE, FTPPSS)
        Catch exp As Exception
            ritorno = 0
            If silenzioso = 0 Then MsgBox("Errore in lettura del file " & nfloc & vbCr & "Messaggio: " & exp.Message, vbExclamation, "DOLMENWIN")
        End Try
    End Sub

    ''' <summary>
    ''' The setting is joined to DIRMADRENET with no separator added, so it must end with one. For
    ''' reldolmen "4.3", dirvernet gets "\v4_3", and dirootnet adds "/" and a segment ending in
    ''' "4_3".
    ''' </summary>
    Public Sub settaditta()
        dirvernet = My.Settings.sitoaggiornamenti
        dirvernet &= DIRMADRENET & "\v" & Replace(reldolmen, ".", "_")
        dirootnet = dirvernet & "/dolmen" & Replace(reldolmen, ".", "_")
    End Sub
     
End Module
