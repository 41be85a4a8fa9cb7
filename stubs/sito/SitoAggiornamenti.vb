' Stand-in for the update site, a server that cannot be had here. It publishes a folder laid out
' like an install root as the site holds it (listafile.txt with one [nomefil01 N] line per entry,
' and each file compressed under its entry's name) and serves it over HTTP on 127.0.0.1.
' Usage: mono sito.exe <folder> <port>
Imports System.IO
Imports System.Net

Module SitoAggiornamenti
    Sub Main(ByVal args() As String)
        Dim cartella As String = Path.GetFullPath(args(0)).TrimEnd("/"c, "\"c)
        Dim sito As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sito)
        Using lista As New StreamWriter(Path.Combine(sito, "listafile.txt"))
            Dim n As Integer = 0
            For Each nomefile As String In Directory.GetFiles(cartella, "*", SearchOption.AllDirectories)
                Dim info As New FileInfo(nomefile)
                Dim dir1 As String = Path.GetDirectoryName(nomefile.Substring(cartella.Length + 1)).Replace("/"c, "\"c)
                Dim voce As String = Format(n, "0000") & CartellaFalsa_(dir1) & "_" & info.Length & "_" &
                    info.LastWriteTime.ToString("yyyyMMdd_HHmmss") & "_" & EstensioneSI_(info.Name)
                ZipComprimiFile(nomefile, Path.Combine(sito, voce))
                SalvaDatoFile(voce, "nomefil01 " & n, lista)
                n += 1
            Next
        End Using
        Dim ascolto As New HttpListener()
        ascolto.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        ascolto.Start()
        Console.WriteLine("Sito di aggiornamento su http://127.0.0.1:" & args(1) & "/ da " & sito)
        Do
            Dim contesto As HttpListenerContext = ascolto.GetContext()
            Dim nome As String = contesto.Request.Url.Segments(contesto.Request.Url.Segments.Length - 1)
            Dim percorso As String = Path.Combine(sito, nome)
            If contesto.Request.HttpMethod = "GET" AndAlso nome <> "/" AndAlso File.Exists(percorso) Then
                Dim dati() As Byte = File.ReadAllBytes(percorso)
                contesto.Response.ContentLength64 = dati.Length
                contesto.Response.OutputStream.Write(dati, 0, dati.Length)
            Else
                contesto.Response.StatusCode = 404
            End If
            contesto.Response.Close()
        Loop
    End Sub
End Module
