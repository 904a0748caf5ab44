Public Class PornireTests

    <Fact>
    Public Sub PornireaSeOpresteLaVerificareaBcmcrypt()
        Dim mesaje As New List(Of String)
        Dim f As evnovia.frmMain = Nothing
        ' Its own thread, so the Application.Exit that follows the message leaves the other tests' message loops alone.
        Dim fir As New Threading.Thread(Sub()
                                            f = New evnovia.frmMain()
                                            Using InchideMesaje(mesaje)
                                                f.Show()
                                            End Using
                                        End Sub)
        fir.SetApartmentState(Threading.ApartmentState.STA)
        fir.Start()
        Assert.True(fir.Join(60000))
        Assert.Single(mesaje)
        Assert.Contains("bcmcrypt.dll nu functioneaza corect", mesaje(0))
        Assert.Contains("licenta_erori.log", mesaje(0))
        ' The licence check never ran, so no licence data was read and no connection was made.
        Assert.Null(Camp(f, "_numarSerial"))
        Assert.Null(Camp(f, "_connectionString"))
    End Sub

End Class
