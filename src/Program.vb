''' <summary>
''' Entry point that copies the values following the --dosar and --denumire switches into public
''' fields, then runs the main form.
''' </summary>
Module Program

    ' Argumente CLI: --dosar / --denumire.
    Public ArgDosar As String = Nothing
    Public ArgDenumire As String = Nothing

    <STAThread>
    Sub Main(ByVal args As String())
        For i = 0 To args.Length - 1
            ' A switch at the end gets Nothing. Its value is not skipped, so it is also checked as
            ' a switch on the next pass, case-insensitively.
            Dim valoareNext = If(i + 1 < args.Length, args(i + 1), Nothing)
            Select Case args(i).ToLowerInvariant()
                Case "--dosar", "/dosar"
                    ArgDosar = valoareNext
                Case "--denumire", "/denumire"
                    ArgDenumire = valoareNext
            End Select
        Next
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New frmMain)
    End Sub

End Module
