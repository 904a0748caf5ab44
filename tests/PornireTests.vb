Public Class PornireTests

    <Fact>
    Public Sub PornireaSeOpresteLaVerificareaBcmcrypt()
        ' The program itself, as a user starts it: its own process, so its Application.Exit stays there.
        Dim jurnal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                  "PRIRATIA Audit Manager", "logs", "licenta_erori.log")
        Dim linii = If(File.Exists(jurnal), File.ReadAllLines(jurnal).Length, 0)
        Using p = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "evnovia.exe")}""") With {.UseShellExecute = False})
            Dim limita = DateTime.Now.AddSeconds(60)
            While DateTime.Now < limita AndAlso (Not File.Exists(jurnal) OrElse File.ReadAllLines(jurnal).Length = linii)
                Threading.Thread.Sleep(200)
            End While
            ' The message box holds the program until the user closes it.
            Assert.False(p.HasExited)
            p.Kill()
        End Using
        Dim noi = File.ReadAllLines(jurnal).Skip(linii).ToList()
        Assert.Single(noi)
        Assert.Contains("Componenta de criptare a aplicatiei (bcmcrypt.dll) lipseste sau nu functioneaza.", noi(0))
    End Sub

End Class
