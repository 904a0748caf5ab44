''' <summary>
''' BackgroundWorker care marcheaza o etapa noua in DurateProcesare la fiecare
''' raportare de progres cu numar pozitiv.
''' </summary>
Friend Class BgWorkerCuDurate
    Inherits System.ComponentModel.BackgroundWorker

    Public Durate As DurateProcesare

    ''' <summary>
    ''' Shadows applies only when called through a BgWorkerCuDurate reference.
    ''' </summary>
    Public Shadows Sub ReportProgress(percentProgress As Integer, userState As Object)
        Dim d = Durate
        ' Zero and negative values open no step, so step 0 comes only from the constructor.
        If percentProgress > 0 AndAlso d IsNot Nothing Then
            d.MarcheazaEtapa(percentProgress, TryCast(userState, String))
        End If
        MyBase.ReportProgress(percentProgress, userState)
    End Sub
End Class
