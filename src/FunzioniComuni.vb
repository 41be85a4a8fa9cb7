' Moves files over FTP, describes local and remote files, prepares folders and parses small text
' formats. reteCaricaFile cuts a local file into blocks and hands each to reteCaricaBlocco,
' deleting the remote copy if a block fails, while reteScaricaFile streams a download to disk; the
' transfer routines report through a ByRef ritorno set to 1 or 0. datifilnet_ decodes names made
' of an encoded folder, a size, a date and a time, undoing CartellaFalsa_ with CartellaVera_ and
' stripping the "_a1" ending that EstensioneSI_ adds. SalvaDatoFile writes "value [description]"
' lines that recordfiledati reads back, taking the tokens one at a time with Valore_.
Imports System
Imports System.IO
Imports System.Net
Module FunzioniComuni
    ''' <summary>
    ''' carattere che maschera il "\"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CARBS = "8"
    ''' <summary>
    ''' carattere che maschera il "_"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const CARTB = "7"
    ''' <summary>
    ''' Downloads nfnet into nfloc. Any exception sets ritorno to 0 and shows a message unless
    ''' nomessaggio is not 0.
    ''' </summary>
    Public Sub reteScaricaFile(ByVal nfnet As String, ByVal nfloc As String, ByVal struser As String, ByVal strpassword As String, ByRef ritorno As Integer, Optional ByVal nomessaggio As Integer = 0)
        Dim aReq As FtpWebRequest
        Dim aReqResp As FtpWebResponse
        Dim aResStream As Stream
        Dim iLpBuffer() As Byte
        Dim iAmtRead As Integer
        Dim fsOutPut As FileStream
        ritorno = 1
        Try
            aReq = WebRequest.Create(nfnet)
            aReq.UsePassive = True
            'utente e password non necessari x gli utenti anonimi
            aReq.Credentials = New NetworkCredential(struser, strpassword)
            aReq.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
            aReqResp = aReq.GetResponse()
            Using aReqResp
                aResStream = aReqResp.GetResponseStream()
                Using aResStream
                    ' The local file is created or truncated only after the server has answered,
                    ' so a failed request leaves an existing nfloc untouched, while a failure
                    ' during reading leaves a partial file.
                    fsOutPut = New System.IO.FileStream(nfloc, FileMode.Create)
                    Using (fsOutPut)
                        ' ReDim with 1000 + 1 gives 1002 elements, but each Read asks for at most
                        ' 1000 bytes and only the count returned is written; the zero-byte read
                        ' that ends the loop writes nothing.
                        ReDim iLpBuffer(1000 + 1)
                        Do
                            iAmtRead = aResStream.Read(iLpBuffer, 0, 1000)
                            fsOutPut.Write(iLpBuffer, 0, iAmtRead)
                        Loop While Not iAmtRead = 0
                        aResStream.Close()
                        fsOutPut.Flush()
                        fsOutPut.Close()
                    End Using
                    aResStream.Close()
                End Using
                aReqResp.Close()
            End Using
        Catch exp As Exception
            ritorno = 0
            If nomessaggio = 0 Then MsgBox("Errore in lettura del file " & nfloc & vbCr & "Messaggio: " & exp.Message, vbExclamation, "DOLMENWIN")
        End Try
    End Sub
    ''' <summary>
    ''' The whole file is read into memory outside the Try, so a missing nfloc throws to the caller.
    ''' For a 25,000,000-byte file the loop sends bytes 0 to 9,999,999, then 10,000,000 to
    ''' 19,999,999, then 20,000,000 to 24,999,999. An empty file skips the loop, sends nothing and
    ''' leaves ritorno at 1.
    ''' </summary>
    Public Sub reteCaricaFile(ByVal nfloc As String, ByVal nfdes As String, ByVal struser As String, ByVal strpassword As String, ByRef ritorno As Integer)
        Dim lunghezza_max_file As Integer = 10000000 '10.000.000 10 mil
        Dim bFile() As Byte
        Dim inizio, fine As Integer
        ritorno = 1
        bFile = System.IO.File.ReadAllBytes(nfloc)
        ' Starting fine at -1 makes the first inizio 0, which makes reteCaricaBlocco create the
        ' remote file on the first block and append on every later one.
        fine = -1
        While fine < bFile.Length - 1
            inizio = fine + 1
            fine = Math.Min(fine + lunghezza_max_file, bFile.Length - 1)
            ' A block that fails sets ritorno to 0, and the partial remote file is then deleted.
            reteCaricaBlocco(nfdes, struser, strpassword, bFile, inizio, fine, ritorno)
            If ritorno = 0 Then Exit While
        End While
        ' If the deletion also fails, only a message is shown and ritorno stays 0.
        If ritorno = 0 Then
            If FunzioniFTP.FTPCancellaFile(nfdes, struser, strpassword) = False Then _
            MsgBox("Errore nel cancellare il file " & vbCr & nfdes, vbInformation, "CANCELLAZIONE FILE IN RETE MALCARICATO")

        End If
    End Sub

    ''' <summary>
    ''' Sends bFile from inizio through fine, both ends included. A start of 0 uploads, creating or
    ''' replacing nfdes, and any other start appends, so blocks must be sent in order. Only getting
    ''' the stream and writing are inside the Try, so an exception while creating the request
    ''' reaches the caller instead of setting ritorno.
    ''' </summary>
    Public Sub reteCaricaBlocco(ByVal nfdes As String, ByVal struser As String, ByVal strpassword As String, ByVal bFile() As Byte, ByVal inizio As Integer, ByVal fine As Integer, ByRef ritorno As Integer)
        Dim i As Integer
        ritorno = 1
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(nfdes), FtpWebRequest)
        'logins e parametri x il caricamento
        request.Credentials = New NetworkCredential(struser, strpassword)
        request.KeepAlive = False
        'nessun proxy: il caricamento non dipende dalle impostazioni della macchina utente
        request.Proxy = Nothing
        request.UsePassive = True
        request.UseBinary = True
        If inizio = 0 Then
            request.Method = WebRequestMethods.Ftp.UploadFile
        Else
            request.Method = System.Net.WebRequestMethods.Ftp.AppendFile
        End If
        ' 180000 milliseconds, that is three minutes.
        request.Timeout = 180000

        Try
            Using s As System.IO.Stream = request.GetRequestStream()
                ' Bytes are written one at a time, fine - inizio + 1 of them, for example
                ' 10,000,000 for a full block.
                For i = inizio To fine
                    s.WriteByte(bFile(i))
                Next i
                s.Close()
            End Using
        Catch ex As Exception
            ritorno = 0
        End Try

    End Sub

    ''' <summary>
    ''' Takes drloc without a trailing separator, because exactly one character after it is dropped
    ''' to get the lowercased relative path. It always returns True. A file longer than
    ''' Integer.MaxValue bytes makes CInt throw an OverflowException.
    ''' </summary>
    Public Function datifilloc_(ByVal drloc As String, ByVal filloc As IO.FileInfo, ByRef dirloc As String, ByRef dimloc As Integer, ByRef dataloc As String, _
                                ByRef oraloc As String, ByRef secondiloc As Integer, ByRef nomeloc As String) As Boolean
        Dim num As Integer
        Dim stre As String
        stre = LCase(Right(filloc.FullName, Len(filloc.FullName) - Len(drloc) - 1))
        ' With drloc "c:\d" and the file "C:\D\Progra\A.exe", stre is "progra\a.exe" and its last
        ' "\" is at 7, so dirloc is "progra" and nomeloc is "a.exe". A file lying directly in
        ' drloc gives num 0 and dirloc "".
        num = ultimaricorrenza_(stre, "\")
        If num = 0 Then
            dirloc = ""
        Else
            dirloc = Left(stre, num - 1)
        End If
        dataloc = Format(filloc.LastWriteTime.Year, "0000")
        dataloc = dataloc & Format(filloc.LastWriteTime.Month, "00")
        dataloc = dataloc & Format(filloc.LastWriteTime.Day, "00")
        oraloc = Format(filloc.LastWriteTime.Hour, "00")
        oraloc = oraloc & Format(filloc.LastWriteTime.Minute, "00")
        oraloc = oraloc & Format(filloc.LastWriteTime.Second, "00")
        dimloc = CInt(filloc.Length)
        ' Seconds since midnight: a last write at 14:05:09 gives oraloc "140509" and 50400 + 300 +
        ' 9 = 50709.
        secondiloc = filloc.LastWriteTime.Hour * 3600 + filloc.LastWriteTime.Minute * 60 + filloc.LastWriteTime.Second
        nomeloc = Right(stre, Len(stre) - num)
        Return True
    End Function

    ''' <summary>
    ''' Skips the first four characters, then reads the encoded folder up to "_", the size up to the
    ''' next "_", an 8-character date, one separator, a 6-character time, one separator and the file
    ''' name. A name with no "_" makes Left receive -1 and throw. It returns False when the folder
    ''' or the name fails the checks at the end.
    ''' </summary>
    Public Function datifilnet_(ByVal filnet As String, ByRef dirnet As String, ByRef dimnet As Integer, ByRef datanet As String, _
                                ByRef oranet As String, ByRef secondinet As Integer, ByRef nomnet As String) As Boolean
        Dim num As Integer
        Dim stre As String
        stre = Right(filnet, Len(filnet) - 4)
        num = InStr(stre, "_")
        ' Example: from "abcdprogra8sub_1234_yyyymmdd_101500_nome.exe_a1" come dirnet
        ' "progra\sub", dimnet 1234, datanet "yyyymmdd", oranet "101500" and nomnet "nome.exe".
        dirnet = Left(stre, num - 1)
        dirnet = CartellaVera_(dirnet)
        stre = Right(stre, Len(stre) - num)
        num = InStr(stre, "_")
        dimnet = CInt(Left(stre, num - 1))
        stre = Right(stre, Len(stre) - num)
        datanet = Left(stre, 8)
        stre = Right(stre, Len(stre) - 9)
        oranet = Left(stre, 6)
        ' Characters 1-2 are hours, 3-4 minutes and 5-6 seconds: "101500" gives 0 + 15*60 +
        ' 10*3600 = 36900.
        secondinet = CInt(Mid(stre, 5, 2)) + CInt(Mid(stre, 3, 2)) * 60 + CInt(Mid(stre, 1, 2)) * 3600
        nomnet = Right(stre, Len(stre) - 7)
        nomnet = EstensioneNO_(nomnet)
        ' A "\" in the name is refused so that only the folder part can hold subfolders.
        Return segmentiValidi_(dirnet) AndAlso nomnet.IndexOf("\"c) < 0 AndAlso segmentiValidi_(nomnet)
    End Function

    ''' <summary>
    ''' Nothing passes. Any "/" or ":", a leading "\", or a segment that trims to ".." fails. So
    ''' "progra\sub" passes, while "a\..\b" and "c:x" fail.
    ''' </summary>
    Private Function segmentiValidi_(ByVal percorso As String) As Boolean
        If percorso Is Nothing Then Return True
        If percorso.IndexOfAny(New Char() {"/"c, ":"c}) >= 0 OrElse percorso.StartsWith("\") Then Return False
        For Each parte As String In percorso.Split("\"c)
            If parte.Trim() = ".." Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The base always ends with a single separator, so "c:\d" does not accept "c:\dx\f" and the base
    ''' itself is not accepted. Paths that cannot be resolved return False.
    ''' </summary>
    Private Function percorsoInterno_(ByVal base As String, ByVal percorso As String) As Boolean
        Try
            Dim b As String = Path.GetFullPath(base).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
            ' GetFullPath resolves "..", "." and relative paths against the current directory
            ' before the comparison. So "c:\d\a\..\..\e" becomes "c:\e" and is refused for the
            ' base "c:\d".
            Dim p As String = Path.GetFullPath(percorso)
            Return p.StartsWith(b, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each failure sets ritorno to 0, shows a message and returns. Example: droot "c:\d" and
    ''' nomfil "c:\d\a\b\f.txt" find "\" at 7 and 9, so nroSottoCartelle is 2 and, when creaNuove is
    ''' not 0, "c:\d\a" and then "c:\d\a\b" are made if missing, outer folder first.
    ''' </summary>
    Public Sub controllaCartelle(ByVal droot As String, ByVal nomfil As String, Optional ByRef nroSottoCartelle As Integer = 0, Optional ByVal creaNuove As Integer = 0, Optional ByRef ritorno As Integer = 1)
        Dim passo, posizione, i As Integer
        Dim vetpos(5) As Integer
        ritorno = 1
        If Dir(droot, FileAttribute.Directory) = "" Then
            ritorno = 0
            MsgBox(droot, vbCritical, "CARTELLA INESISTENTE")
            Exit Sub
        End If
        If Not percorsoInterno_(droot, nomfil) Then
            ritorno = 0
            MsgBox(nomfil, vbCritical, "CREAZIONE CARTELLE")
            Exit Sub
        End If
        nroSottoCartelle = 0
        Dim ptr As String = droot
        For i = 0 To 5
            ' The search starts two past the current prefix, skipping the separator after it. At
            ' most five subfolders fit, because a "\" still found on the pass with i = 5 is an
            ' error. vetpos keeps the length of each prefix.
            posizione = InStr(Len(ptr) + 2, nomfil, "\")
            If posizione = 0 Then
                passo = 1
                Exit For
            Else
                If i = 5 Then
                    ritorno = 0
                    MsgBox("Troppe sottocartelle :" & vbCr & nomfil, vbCritical, "CREAZIONE CARTELLE")
                    Exit Sub
                End If
                nroSottoCartelle = nroSottoCartelle + 1
                vetpos(nroSottoCartelle - 1) = posizione - 1
                ptr = Left(nomfil, posizione - 1)
            End If
        Next
        If creaNuove = 0 Then Exit Sub
        For i = 0 To nroSottoCartelle - 1
            ptr = Left(nomfil, vetpos(i))
            ' Folders that already exist are skipped. A MkDir failure stops before any deeper
            ' folder is tried.
            If Dir(ptr, FileAttribute.Directory) = "" Then
                Try
                    MkDir(ptr)
                Catch exp As Exception
                    ritorno = 0
                    MsgBox(ptr, vbCritical, "ERRORE IN CREAZIONE CARTELLA")
                    Exit Sub
                End Try
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Finds "[ident" ignoring case, and only when a space or "]" follows it, so the ident "col"
    ''' does not match "[colonne". Returns 1 only when the closing "]" is found; dato may already be
    ''' set when it is not. Example: "42    [colonne 3 5]" with "colonne" gives dato "42" in its
    ''' original case, indici(0) = 3, indici(1) = 5 and result 1.
    ''' </summary>
    Public Function recordfiledati(ByVal riga As String, ByVal ident As String, ByRef dato As String, ByRef indici() As Integer) As Integer
        Dim trovato As Integer = 0
        Dim poscom As Integer
        ident = "[" & LCase(ident)
        Dim s As String = Trim(LCase(riga))
        Dim car As String
        poscom = InStr(1, s, ident)
        car = Mid(s, poscom + Len(ident), 1)
        If poscom < 1 Or (car <> " " And car <> "]") Then
            Exit Function
        End If
        dato = Trim(Left(Trim(riga), poscom - 1))
        s = Right(s, Len(s) - poscom - Len(ident) + 1)
        poscom = InStr(1, s, "]")
        If poscom < 1 Then
            Exit Function
        End If
        trovato = 1
        s = Trim(Left(s, poscom - 1))
        Dim i As Integer
        ' At most 11 tokens are taken, so indici needs that many elements for a full bracket;
        ' extra tokens are ignored.
        For i = 0 To 10
            If Len(s) > 0 Then
                ' Valore_ removes the token from s. Converting a non-numeric token to Integer
                ' throws.
                indici(i) = Valore_(s)
                s = Trim(s)
            Else
                Exit For
            End If
        Next i
        Return trovato
    End Function

    ''' <summary>
    ''' Values shorter than 39 characters are padded to 40, and longer ones get one space, so the
    ''' "[" always follows at least one space. "42" gets 38 spaces and its bracket in column 41.
    ''' </summary>
    Public Sub SalvaDatoFile(ByVal dato As String, ByVal Descr As String, ByVal pf1 As StreamWriter)
        If Len(dato) >= 39 Then
            dato = dato & " "
        Else
            dato = dato & Space(40 - Len(dato))
        End If
        pf1.WriteLine(dato & "[" & Trim(Descr) & "]")
    End Sub

    ''' <summary>
    ''' Busy-waits, polling Timer (seconds since midnight) until deltamillisecondi / 1000 seconds
    ''' have passed; 500 waits for a difference of 0.5. The loop stops after 10,000,001 checks, so a
    ''' long delay can end early.
    ''' </summary>
    Public Sub rallento(ByVal deltamillisecondi As Integer)
        Dim i As Integer
        Dim t As Double
        t = DateAndTime.Timer
        For i = 0 To 10000000
            If Math.Abs(DateAndTime.Timer - t) >= deltamillisecondi / 1000 Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Encodes a folder for the "_"-separated names that datifilnet_ splits: "progra\sub_x" becomes
    ''' "progra8sub7x".
    ''' </summary>
    Public Function CartellaFalsa_(ByVal nomdir As String) As String
        nomdir = Replace(nomdir, "\", CARBS)
        nomdir = Replace(nomdir, "_", CARTB)
        Return nomdir
    End Function
    ''' <summary>
    ''' Reverses CartellaFalsa_. Any "8" or "7" in the input also becomes "\" or "_".
    ''' </summary>
    Public Function CartellaVera_(ByVal nomdir As String) As String
        nomdir = Replace(nomdir, CARBS, "\")
        nomdir = Replace(nomdir, CARTB, "_")
        Return nomdir
    End Function
    ''' <summary>
    ''' Follows the same rule as SalvaDatoFile: with numcar 10, "abc" becomes 10 characters, and
    ''' "abcdefghij" becomes 11.
    ''' </summary>
    Public Function caratterifissi_(ByVal testo As String, ByVal numcar As Integer) As String
        If Len(testo) < numcar Then
            Return testo & Space(numcar - Len(testo))
        Else
            Return testo & " "
        End If
    End Function


    ''' <summary>
    ''' Returns the first token delimited by a space or a tab, and leaves s holding the rest,
    ''' starting at that delimiter. "  3 5" returns "3" and leaves " 5". A token running to the end
    ''' leaves s "". A blank or empty s returns "" and stays unchanged.
    ''' </summary>
    Public Function Valore_(ByRef s As String) As String
        Dim i As Integer
        Dim tro As Integer = 0
        Dim p1 As Integer
        Dim p2 As Integer
        For i = 1 To Len(s)
            If Mid(s, i, 1) <> " " And Mid(s, i, 1) <> vbTab Then
                p1 = i
                tro = 1
                Exit For
            End If
        Next
        If tro = 1 Then
            For i = p1 To Len(s)
                If Mid(s, i, 1) = " " Or Mid(s, i, 1) = vbTab Then
                    p2 = i
                    Exit For
                End If
            Next
            ' A For loop that ends without Exit For leaves i at Len(s) + 1, which marks a token
            ' that reaches the end.
            If i > Len(s) Then p2 = Len(s) + 1
        End If
        Dim ritorno As String
        If p2 >= p1 And p2 > 0 And p1 > 0 And p2 <= Len(s) Then
            ritorno = Mid(s, p1, p2 - p1)
            s = Mid(s, p2)
        ElseIf p2 > Len(s) Then
            ritorno = Mid(s, p1)
            s = ""
        Else
            ritorno = ""
        End If
        Return ritorno
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the last str1, or 0 when there is none. For "a\b\c" it finds
    ''' 2, then 4; the search from 5 finds nothing, so it returns 4.
    ''' </summary>
    Public Function ultimaricorrenza_(ByVal Testo As String, ByVal str1 As String) As Int32
        Dim pos As Int32
        Dim num As Integer
        num = InStr(Testo, str1)
        ultimaricorrenza_ = num
        If num = 0 Then Exit Function
        Do
            pos = InStr(num + 1, Testo, str1)
            If Not pos = 0 Then num = pos
        Loop While pos > 0 And pos < Len(Testo)
        Return num
    End Function


    ''' <summary>
    ''' Looks for "|name=value|" ignoring case and clears Stringa first. The added leading "|" keeps
    ''' "release" from matching "prerelease=". Example: "diroot=c:\d|release=4.3|" with "release"
    ''' finds "|release=" at 13, and the value runs from 22 to the "|" at 25, giving "4.3". The
    ''' result is 1 whenever the name is found, even when the value is empty or has no closing "|",
    ''' in which case Stringa stays "".
    ''' </summary>
    Public Function estraistringadatesto_(ByVal testo As String, ByVal nomvar As String, ByRef Stringa As String, Optional ByVal segnouguale As String = "=") As Integer
        'se nomvar="" ritorna stringa vuota e valore di ritorno = 0
        Dim i As Integer
        Dim k As Integer
        Stringa = ""
        nomvar = Trim(nomvar)
        If nomvar = "" Then
            estraistringadatesto_ = 0
            Exit Function
        End If
        If Left(nomvar, 1) <> "|" Then nomvar = "|" & nomvar
        If Right(nomvar, 1) <> segnouguale Then nomvar = nomvar & segnouguale
        testo = Trim(testo)
        If testo = "" Then
            estraistringadatesto_ = 0
            Exit Function
        End If
        If Left(testo, 1) <> "|" Then testo = "|" & testo
        i = InStr(1, LCase(testo), LCase(nomvar))
        If i > 0 Then
            estraistringadatesto_ = 1
            i = i + Len(nomvar)
            k = InStr(i, testo, "|")
            If k > i Then
                Stringa = Mid(testo, i, k - i)
            Else
                Exit Function
            End If
        Else
            estraistringadatesto_ = 0
        End If
    End Function

    ''' <summary>
    ''' restituisce in uscita il nome senza l'estensione _a1
    ''' </summary>
    ''' <param name="nome"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EstensioneNO_(ByVal nome As String) As String
        ' Only names longer than three characters lose the ending, so "_a1" itself is returned
        ' unchanged.
        If nome.Length > 3 AndAlso Right(nome, 3) = "_a1" Then
            Return Left(nome, Len(nome) - 3)
        Else
            Return nome
        End If
    End Function
    ''' <summary>
    ''' ritorna il nome con l'estensione _a1
    ''' </summary>
    ''' <param name="nome"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EstensioneSI_(ByVal nome As String) As String
        ' By the same length test, exactly "_a1" becomes "_a1_a1".
        If nome.Length > 3 AndAlso Right(nome, 3) = "_a1" Then
            Return nome
        Else
            Return nome & "_a1"
        End If
    End Function

End Module
