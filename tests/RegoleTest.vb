Imports System.IO
Imports Xunit

Public Class RegoleTest
    ''' <summary>
    ''' Each entry names a folder outside the root, one through a parent reference and one through a
    ''' drive path. datifilnet_ must reject both.
    ''' </summary>
    <Theory>
    <InlineData("0000progra8.._5_20260310_100000_x.txt_a1")>
    <InlineData("0000c:8temp_5_20260310_100000_x.txt_a1")>
    Sub VoceFuoriDallaRadiceRifiutata(voce As String)
        Assert.False(datifilnet_(voce, "", 0, "", "", 0, ""))
    End Sub

    <Fact>
    Sub CartelleFuoriDallaRadiceRifiutate()
        Dim radice As String = NuovaCartella()
        Dim ritorno As Integer = 1
        ' The target climbs out of the root with "..". ritorno must become 0, and the outside
        ' folder must not be created.
        ChiudendoMessaggi(Sub() controllaCartelle(radice, radice & "\..\fuori" & Path.GetFileName(radice) & "\x.txt", 0, 1, ritorno))
        Assert.Equal(0, ritorno)
        Assert.False(Directory.Exists(radice & "/../fuori" & Path.GetFileName(radice)))
    End Sub
End Class
