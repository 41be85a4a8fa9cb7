Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' The tests share the program's globals and the stand-in's port, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Aiuti
    Public Const SITO As String = "http://127.0.0.1:18431/"
    Public ReadOnly ORA As New Date(2026, 3, 10, 10, 0, 0)

    Function NuovaCartella() As String
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "agg" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartella)
        Return cartella
    End Function

    ' An install root with the six folders that Module1.main requires, less those named.
    Function NuovaRadice(ParamArray senza() As String) As String
        Dim radice As String = NuovaCartella()
        For Each nome As String In {"progra", "custom", "help", "manuali", "temp", "videocorso"}
            If Not senza.Contains(nome) Then Directory.CreateDirectory(Path.Combine(radice, nome))
        Next
        Return radice
    End Function

    Sub Scrivi(cartella As String, relativo As String, testo As String, ora As Date)
        Dim nome As String = Path.Combine(cartella, relativo.Replace("\"c, Path.DirectorySeparatorChar))
        Directory.CreateDirectory(Path.GetDirectoryName(nome))
        File.WriteAllText(nome, testo)
        File.SetLastWriteTime(nome, ora)
    End Sub

    Function Leggi(radice As String, relativo As String) As String
        Return File.ReadAllText(Path.Combine(radice, relativo.Replace("\"c, Path.DirectorySeparatorChar))).Trim()
    End Function

    ' Runs azione while the update site stand-in publishes cartella at SITO.
    Sub ConSito(cartella As String, azione As Action)
        Dim avvio As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sito.exe") & """ """ & cartella & """ " & New Uri(SITO).Port)
        avvio.UseShellExecute = False
        avvio.RedirectStandardOutput = True
        Using sito As Process = Process.Start(avvio)
            Try
                sito.StandardOutput.ReadLine()
                azione()
            Finally
                sito.Kill()
                sito.WaitForExit()
            End Try
        End Using
    End Sub

    ' The window, shown (its Load ends the program when silenzioso is 1), with the globals that Module1.main derives from "|diroot=radice|release=4.3|".
    Function ApriFinestra(radice As String) As AggiornaProgra
        dirootloc = radice
        dirproloc = radice & "\progra"
        dirtmploc = radice & "\temp"
        silenzioso = 0
        Global.agginternet.My.MySettings.Default("sitoaggiornamenti") = SITO
        settaditta()
        Dim finestra As New AggiornaProgra()
        finestra.Show()
        silenzioso = 1
        Return finestra
    End Function

    ' Runs azione while another thread closes every message box that it shows.
    Sub ChiudendoMessaggi(azione As Action)
        Dim fatto As Boolean = False
        Dim chiusore As New Thread(Sub()
                                       Do Until fatto
                                           Thread.Sleep(300)
                                           For Each messaggio As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                               If Not TypeOf messaggio Is AggiornaProgra Then messaggio.BeginInvoke(New MethodInvoker(AddressOf messaggio.Close))
                                           Next
                                       Loop
                                   End Sub)
        chiusore.Start()
        Try
            azione()
        Finally
            fatto = True
            chiusore.Join()
        End Try
    End Sub

    ' Starts the built program as its users do, its site setting pointed at the stand-in.
    Function AvviaProgramma(radice As String, Optional altri As String = "") As Process
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "agginternet.exe")
        File.WriteAllText(exe & ".config", Regex.Replace(File.ReadAllText(exe & ".config"), "<value>.*</value>", "<value>" & SITO & "</value>"))
        Return Process.Start("mono", """" & exe & """ ""|diroot=" & radice & "|release=4.3|" & altri & """")
    End Function
End Module
