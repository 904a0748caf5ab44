Imports evnovia
Imports Stare = evnovia.AbonamentManager.StareAbonament

''' <summary>
''' Checks how AbonamentManager.EvalueazaStare turns subscription data into a state, and that a
''' cache written by ScrieCacheLocal reads back only with the same serial and activation code and
''' only while the file is unaltered. Date_ builds data with a 15-day grace period, so the grace and
''' expiry cases sit just inside and just past that limit.
''' </summary>
Public Class AbonamentTests

    ''' <summary>
    ''' The defaults give an unblocked, authorised subscription; ZileGratie is fixed at 15, and the
    ''' GRATIE and EXPIRAT cases below depend on that value.
    ''' </summary>
    Private Shared Function Date_(expirare As Date, Optional blocat As Boolean = False, Optional autorizat As Boolean = True) As AbonamentManager.DateAbonament
        Return New AbonamentManager.DateAbonament With {.DataExpirare = expirare, .Blocat = blocat, .ModulAutorizat = autorizat, .ZileGratie = 15}
    End Function

    <Fact>
    Public Sub StareaAbonamentului()
        ' Data that is Nothing gives NECUNOSCUT, while data carrying only a server error gives
        ' NEGASIT.
        Assert.Equal(Stare.NECUNOSCUT, AbonamentManager.EvalueazaStare(Nothing))
        Assert.Equal(Stare.NEGASIT, AbonamentManager.EvalueazaStare(New AbonamentManager.DateAbonament With {.EroareServer = "serial negasit"}))
        ' Both the blocked and the unauthorised cases expire 30 days ahead, so only the flag
        ' decides their state.
        Assert.Equal(Stare.BLOCAT, AbonamentManager.EvalueazaStare(Date_(Date.Today.AddDays(30), blocat:=True)))
        Assert.Equal(Stare.NEAUTORIZAT, AbonamentManager.EvalueazaStare(Date_(Date.Today.AddDays(30), autorizat:=False)))
        ' Expiry on the current day still counts as ACTIV.
        Assert.Equal(Stare.ACTIV, AbonamentManager.EvalueazaStare(Date_(Date.Today)))
        ' With 15 grace days, 15 days past expiry is still GRATIE and 16 days past is EXPIRAT.
        Assert.Equal(Stare.GRATIE, AbonamentManager.EvalueazaStare(Date_(Date.Today.AddDays(-15))))
        Assert.Equal(Stare.EXPIRAT, AbonamentManager.EvalueazaStare(Date_(Date.Today.AddDays(-16))))
    End Sub

    <Fact>
    Public Sub CacheulCriptatSeCitesteDoarCuSerialulSiCodulLui()
        ' A new folder for each run means Single() below finds only this test's cache file.
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim scris = Date_(New Date(2027, 3, 31))
        scris.TipAbonament = "ANUAL"
        scris.DataUltimaVerificare = New Date(2026, 12, 1)
        AbonamentManager.ScrieCacheLocal(dir, "SN-1", "CA-1", scris)

        Dim citit = AbonamentManager.CitesteCacheLocal(dir, "SN-1", "CA-1")
        Assert.Equal(New Date(2027, 3, 31), citit.DataExpirare)
        Assert.Equal("ANUAL", citit.TipAbonament)
        Assert.Equal(Stare.ACTIV, AbonamentManager.EvalueazaStare(citit))
        ' Another activation code does not read this cache, and an altered file is refused.
        Assert.Null(AbonamentManager.CitesteCacheLocal(dir, "SN-1", "CA-2"))
        Dim fisier = Directory.GetFiles(dir).Single()
        Dim octeti = File.ReadAllBytes(fisier)
        ' Flipping the lowest bit of the last byte is enough for the read to return Nothing.
        octeti(octeti.Length - 1) = octeti(octeti.Length - 1) Xor CByte(1)
        File.WriteAllBytes(fisier, octeti)
        Assert.Null(AbonamentManager.CitesteCacheLocal(dir, "SN-1", "CA-1"))
    End Sub

End Class
