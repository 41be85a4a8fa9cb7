Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security
Imports System.Threading
Imports Microsoft.VisualBasic

Module FunzioniFTP

    '''<summary>
    ''' Cancella un file sul filesystem remoto.
    '''</summary>
    Public Function FTPCancellaFile(serverUri As String, username As String, password As String) As Boolean
        ' New Uri throws on a malformed string before any network access.
        FTPCancellaFile = FTPCancellaFile(New Uri(serverUri), username, password)
    End Function

    '''<summary>
    ''' Cancella un file sul filesystem remoto.
    '''</summary>
    Public Function FTPCancellaFile(serverUri As System.Uri, username As String, password As String) As Boolean
        Dim answer As FtpWebResponse = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.DeleteFile)
        ' True only means the server answered without error. The response is closed to release the
        ' connection.
        If answer Is Nothing Then
            FTPCancellaFile = False
        Else
            answer.Close()
            FTPCancellaFile = True
        End If
    End Function

    '''<summary>
    ''' Restituisce un array di stringhe col nome dei file remoti presenti nella cartella di rete
    '''</summary>
    '''<param name="deltamillisec">Facoltativo. Rallentamento in ms tra due accessi consecutivi al server FTP.</param>
    Public Function FTPInfoFile(serverUri As String, username As String, password As String, infoestese As Boolean, Optional deltamillisec As Integer = 0) As String()
        FTPInfoFile = FTPInfoFile(New Uri(serverUri), username, password, infoestese, deltamillisec)
    End Function

    '''<summary>
    ''' Restituisce un array con nomefile remoto, data/ora ultima modifica, taglia, proprietario della cartella di files remoti.
    '''</summary>
    '''<param name="deltamillisec">Facoltativo. Rallentamento in ms tra due accessi consecutivi al server FTP.</param>
    Public Function FTPInfoFile(serverUri As System.Uri, username As String, password As String, infoestese As Boolean, Optional deltamillisec As Integer = 0) As String()
        Dim arrinfo As New List(Of String) ' Generic, Dinamica, typed, no cast forzando su stringa
        Dim answer As FtpWebResponse
        Dim streamanswer As Stream
        Dim streamanswerLeggi As StreamReader

        ' The detailed listing returns whole server-formatted lines with date, size and owner,
        ' while the short listing returns names only. Parsing the detailed lines is left to the
        ' caller.
        If infoestese Then
            answer = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.ListDirectoryDetails)
        Else
            answer = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.ListDirectory)
        End If
        ' Failure returns an empty array, not Nothing, so callers cannot tell an empty folder from
        ' a failed request.
        If answer Is Nothing Then
            Return arrinfo.ToArray()
        Else
            streamanswer = answer.GetResponseStream()
            streamanswerLeggi = New StreamReader(streamanswer)

            Try
                ' EndOfStream waits for the next network read, so it is True only at the end of the
                ' stream, even when the listing arrives in several reads.
                While Not streamanswerLeggi.EndOfStream ' Legge le stringhe via via finchè lo stream non termina
                    ' This is called once per line read, so its cost grows with the number of entries.
                    rallento(deltamillisec) ' da chiamare qui, in modo che non rallenti la prima operazione della FTPInfoFile
                    ' Every entry is lower-cased, including detailed lines with dates and owners, so
                    ' callers must lower-case any name they compare against these entries.
                    arrinfo.Add(LCase(Trim(streamanswerLeggi.ReadLine))) ' Elimina spazio iniziale da file ".", assicura che ".vhd" == ".VHD"
                End While
            Finally
                ' Chiude tutto in ordine inverso, anche dopo un errore di rete
                streamanswerLeggi.Close()
                streamanswer.Close()
                answer.Close()
            End Try
            Return arrinfo.ToArray()
        End If
    End Function

    '''<summary>
    ''' Scarica un file remoto sul filesystem locale
    '''</summary>
    Public Function FTPDownloadFile(serverUri As String, username As String, password As String, nomefile As String) As Boolean
        FTPDownloadFile = FTPDownloadFile(New Uri(serverUri), username, password, nomefile)
    End Function

    '''<summary>
    ''' Scarica un file remoto sul filesystem locale.
    '''</summary>
    Public Function FTPDownloadFile(serverUri As System.Uri, username As String, password As String, nomefile As String) As Boolean
        Dim answer As FtpWebResponse = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.DownloadFile)
        If answer Is Nothing Then
            Return False
        Else
            Dim streamanswer As Stream = answer.GetResponseStream()
            Dim fileanswer As FileStream = Nothing
            Try
                ' FileMode.Create overwrites an existing local file. An empty remote file leaves a
                ' zero-length local file.
                fileanswer = New FileStream(nomefile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                Dim bandanswer(2047) As Byte
                Dim lunghcorrente As Integer
                ' Read can return fewer bytes than the buffer holds, and only zero means the end. For
                ' example, a 5000-byte file arrives as 2048, 2048 and 904 bytes.
                lunghcorrente = streamanswer.Read(bandanswer, 0, bandanswer.Length)
                While (lunghcorrente <> 0)
                    fileanswer.Write(bandanswer, 0, lunghcorrente)
                    lunghcorrente = streamanswer.Read(bandanswer, 0, bandanswer.Length)
                End While
            Finally
                ' Chiude tutti gli oggetti in ordine inverso a quello di apertura, anche dopo un errore
                If fileanswer IsNot Nothing Then fileanswer.Close()
                streamanswer.Close()
                answer.Close()
            End Try
            Return True
        End If
    End Function

    '''<summary>
    ''' Manda un file sul filesystem remoto.
    '''</summary>
    Public Function FTPUploadFile(serverUri As String, username As String, password As String, nomefile As String) As Boolean
        FTPUploadFile = FTPUploadFile(New Uri(serverUri), username, password, nomefile)
    End Function

    '''<summary>
    ''' Manda un file sul filesystem remoto.
    '''</summary>
    Public Function FTPUploadFile(serverUri As System.Uri, username As String, password As String, nomefile As String) As Boolean
        Dim request As FtpWebRequest = FTPOttieniRichiesta(serverUri, username, password, WebRequestMethods.Ftp.UploadFile)
        If request Is Nothing Then
            FTPUploadFile = False
        Else
            ' Errors from opening the request stream or the local file are not caught here. They
            ' reach the caller as exceptions, not as a False return.
            Dim streamrequest As Stream = request.GetRequestStream()
            ' FileMode.Open requires the local file to exist. If it cannot be opened, the request is
            ' aborted, which closes its connection.
            Dim filerequest As FileStream
            Try
                filerequest = New FileStream(nomefile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Catch
                request.Abort()
                Throw
            End Try
            Dim bandrequest(2047) As Byte
            Dim lunghcorrente As Integer
            lunghcorrente = filerequest.Read(bandrequest, 0, bandrequest.Length)
            While (lunghcorrente <> 0)
                streamrequest.Write(bandrequest, 0, lunghcorrente)
                lunghcorrente = filerequest.Read(bandrequest, 0, bandrequest.Length)
            End While
            ' Chiude tutti gli oggetti in ordine inverso a quello di apertura
            filerequest.Close()
            streamrequest.Close()
            ' Con Upload non ha senso leggere la risposta, quindi non la leggiamo.
            FTPUploadFile = True
        End If
    End Function

    '''<summary>
    ''' Crea una cartella sul filesystem remoto.
    '''</summary>
    Public Function FTPCreaCartella(serverUri As String, username As String, password As String) As Boolean
        FTPCreaCartella = FTPCreaCartella(New Uri(serverUri), username, password)
    End Function

    '''<summary>
    ''' Crea una cartella sul filesystem remoto.
    '''</summary>
    Public Function FTPCreaCartella(serverUri As System.Uri, username As String, password As String) As Boolean
        ' Any server refusal, whatever the cause, comes back as False.
        Dim answer As FtpWebResponse = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.MakeDirectory)
        If answer Is Nothing Then
            FTPCreaCartella = False
        Else
            answer.Close()
            FTPCreaCartella = True
        End If
    End Function

    '''<summary>
    ''' Cancella una cartella sul filesystem remoto.
    '''</summary>
    Public Function FTPCancellaCartella(serverUri As String, username As String, password As String) As Boolean
        FTPCancellaCartella = FTPCancellaCartella(New Uri(serverUri), username, password)
    End Function

    '''<summary>
    ''' Cancella una cartella sul filesystem remoto.
    '''</summary>
    Public Function FTPCancellaCartella(serverUri As System.Uri, username As String, password As String) As Boolean
        Dim answer As FtpWebResponse = FTPOttieniRisposta(serverUri, username, password, WebRequestMethods.Ftp.RemoveDirectory)
        If answer Is Nothing Then
            FTPCancellaCartella = False
        Else
            answer.Close()
            FTPCancellaCartella = True
        End If
    End Function

    '''<summary>
    ''' Crea una richiesta per comunicare col server FTP di ricezione.
    ''' Se lo schema dell'URI non è FTP, restituisce Nothing.
    ''' .
    ''' Il metodo è una tra le costanti dichiarate in
    ''' System.Net.WebRequestMethods.Ftp: MakeDirectory, RemoveDirectory, ListDirectory, ListDirectoryDetails, GetDateTimestamp, DeleteFile, DownloadFile, AppendFile, UploadFile
    '''</summary>
    '''<param name="serverUri">URI del server, con protocollo, indirizzo, e, se necessario, percorso assoluto all'elemento remoto</param>
    '''<param name="username">Nome utente sul server remoto</param>
    '''<param name="password">Password dell'utente sul server remoto</param>
    Private Function FTPOttieniRichiesta(serverUri As System.Uri, username As String, password As String, method As String) As FtpWebRequest
        ' Any scheme other than ftp gives Nothing, which every public method turns into False or
        ' an empty array.
        If serverUri.Scheme <> Uri.UriSchemeFtp Then
            FTPOttieniRichiesta = Nothing
        Else
            Dim request As FtpWebRequest = CType(WebRequest.Create(serverUri), FtpWebRequest)
            ' In VB, comparing Nothing with String.Empty gives equality, so both a Nothing and an
            ' empty username leave Credentials unset.
            If username <> String.Empty Then
                request.Credentials = New NetworkCredential(username, password)
            End If
            request.Method = method
            ' Each call opens and closes its own connection, so repeated calls share no session
            ' state.
            request.KeepAlive = False ' Chiude la connessione al termine della richiesta
            ' Binary mode moves bytes unchanged, which compressed files need to stay readable
            ' after transfer.
            request.UseBinary = True ' Mantiene la connessione su protocollo binario (non binario, cioè ASCII, trasforma la punteggiatura nel systema operativo remoto)
            FTPOttieniRichiesta = request
        End If
    End Function

    '''<summary>
    ''' Crea ed ottiene una risposta in corrispondenza di una richiesta al server FTP remoto
    ''' Se ci sono errori con la richiesta, la creazione della risposta o il timeout di acknowledge, restituisce Nothing.
    ''' .
    ''' Il metodo è una tra le costanti dichiarate in
    ''' System.Net.WebRequestMethods.Ftp: MakeDirectory, RemoveDirectory, ListDirectory, ListDirectoryDetails, GetDateTimestamp, DeleteFile, DownloadFile, AppendFile, UploadFile
    '''</summary>
    '''<param name="serverUri">URI del server, con protocollo, indirizzo, e, se necessario, percorso assoluto all'elemento remoto</param>
    '''<param name="username">Nome utente sul server remoto</param>
    '''<param name="password">Password dell'utente sul server remoto</param>
    Private Function FTPOttieniRisposta(serverUri As System.Uri, username As String, password As String, method As String) As FtpWebResponse
        Dim request As FtpWebRequest = FTPOttieniRichiesta(serverUri, username, password, method)
        If request Is Nothing Then
            FTPOttieniRisposta = Nothing
        Else
            Dim response As FtpWebResponse = Nothing
            Try
                ' Any exception from the server or the network, including refusal or timeout, is
                ' reduced to Nothing. Callers therefore get only False or an empty array, with the
                ' message written only to debug output.
                response = CType(request.GetResponse(), FtpWebResponse)
            Catch e As Exception
                Debug.WriteLine(e.Message)
                FTPOttieniRisposta = Nothing
                Exit Function
            End Try
            Debug.WriteLine(String.Format("Stato del comando ""{0}"": {1}", method, response.StatusDescription))
            FTPOttieniRisposta = response
        End If
    End Function

    '''<summary>
    ''' Comprime un file.
    '''</summary>
    '''<param name="nomefile">Percorso da comprimere</param>
    '''<param name="nomefilezip">Percorso intermedio compresso (senza smbolo d'aggiunta .vhdz).</param>
    '''<remarks>https://msdn.microsoft.com/en-us/library/hh367887.aspx (Modificato il 16/11/2015)</remarks>
    Public Sub ZipComprimiFile(nomefile As String, nomefilezip As String)
        ' FileShare.None keeps other writers off the source while it is being compressed.
        Using zipdaFile As FileStream = New FileStream(nomefile, FileMode.Open, FileAccess.Read, FileShare.None, 4096)
            Using zipversoFile As FileStream = New FileStream(nomefilezip, FileMode.Create)
                ' DeflateStream writes raw deflate data with no archive headers, so only a
                ' Decompress DeflateStream, as in ZipDecomprimiFile, can read the result. The
                ' Using blocks dispose the deflate stream before the file, which writes the final
                ' compressed block while the file is still open.
                Using deflateStream As DeflateStream = New DeflateStream(zipversoFile, CompressionMode.Compress)
                    Dim band(4095) As Byte
                    Dim lunghcorrente As Integer
                    While True
                        lunghcorrente = zipdaFile.Read(band, 0, band.Length)
                        If (lunghcorrente = 0) Then
                            Exit While
                        End If
                        deflateStream.Write(band, 0, lunghcorrente)
                    End While
                    ' The stream still has to be disposed for the compressed data to be complete.
                    deflateStream.Flush()
                End Using
            End Using
        End Using
    End Sub

    '''<summary>
    ''' Decomprime un file.
    '''</summary>
    '''<param name="nomefilezip">Percorso intermedio compresso, senza smbolo d'aggiunta .vhdz</param>
    '''<param name="nomefile">Percorso del file decompresso.</param>
    '''<remarks>https://msdn.microsoft.com/en-us/library/hh367887.aspx (Modificato il 16/11/2015)</remarks>
    Public Sub ZipDecomprimiFile(nomefilezip As String, nomefile As String)
        ' Here zipdaFile is the decompressed output at nomefile. It is created, or truncated if it
        ' already exists, before any compressed byte is read.
        Using zipdaFile As FileStream = New FileStream(nomefile, FileMode.Create, FileAccess.Write, FileShare.None, 4096)
            Using zipversoFile As FileStream = New FileStream(nomefilezip, FileMode.Open)
                Using deflateStream As DeflateStream = New DeflateStream(zipversoFile, CompressionMode.Decompress)
                    Dim band(4095) As Byte ' bande a 4k
                    Dim lunghcorrente As Integer
                    While True
                        ' The count of 4096 must match the length of band.
                        lunghcorrente = deflateStream.Read(band, 0, 4096)
                        If (lunghcorrente = 0) Then
                            Exit While
                        End If
                        zipdaFile.Write(band, 0, lunghcorrente)
                    End While
                    zipdaFile.Flush()
                End Using
            End Using
        End Using
    End Sub

End Module
