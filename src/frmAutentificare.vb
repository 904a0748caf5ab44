Imports System.ComponentModel
Imports Microsoft.Win32

Friend Class frmAutentificare

    ''' <summary>
    ''' The same key is read in InitializeComponents to fill in the last username and written after
    ''' a successful sign-in, so both paths depend on this one constant.
    ''' </summary>
    Private Const CHEIE_REGISTRU As String = "Software\PRIRATIA\PRIRATIA Audit Manager SAFT"
    ''' <summary>
    ''' _incercari is compared with this value using &gt;=, so the dialog closes on the failure that
    ''' brings the count up to it.
    ''' </summary>
    Private Const MAX_INCERCARI As Integer = 5

    ''' <summary>
    ''' Passed unchanged to AccesDosare.Autentifica on every attempt, and the dialog opens no
    ''' connection of its own.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Counts only wrong-credential results in this dialog. A missing password or a database error
    ''' never adds to it.
    ''' </summary>
    Private _incercari As Integer = 0

    '----------------------------------------------------------
    ' Preia utilizatorul autentificat cu succes
    '----------------------------------------------------------

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Utilizator As UtilizatorPriratia

    ''' <summary>
    ''' Utilizator is assigned only in the Ok branch of BtnOk_Click, so it stays Nothing unless the
    ''' dialog ends with DialogResult.OK.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New()
        _connectionString = connectionString
        InitializeComponents()
    End Sub

    Private Sub InitializeComponents()
        Me.Text = "Autentificare - PRIRATIA Audit Manager SAFT"
        Me.Size = New Drawing.Size(420, 270)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = Windows.Forms.FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Font = New Drawing.Font("Segoe UI", 9.0!)

        Dim lblInfo As New Windows.Forms.Label With {
            .Text = "Autentificati-va cu utilizatorul si parola din PRIRATIA Audit Manager." & Environment.NewLine &
                    "Lista de dosare contine doar dosarele in care aveti drept de scriere.",
            .Location = New Drawing.Point(16, 14),
            .Size = New Drawing.Size(375, 36)
        }

        Me.Controls.Add(lblInfo)

        Me.Controls.Add(New Windows.Forms.Label With {
            .Text = "Utilizator:",
            .Location = New Drawing.Point(16, 64),
            .AutoSize = True
        })

        _txtUtilizator = New Windows.Forms.TextBox With {
            .Name = "txtUtilizator",
            .Location = New Drawing.Point(110, 60),
            .Size = New Drawing.Size(280, 23)
        }

        Me.Controls.Add(_txtUtilizator)

        Me.Controls.Add(New Windows.Forms.Label With {
            .Text = "Parola:",
            .Location = New Drawing.Point(16, 98),
            .AutoSize = True
        })

        _txtParola = New Windows.Forms.TextBox With {
            .Name = "txtParola",
            .Location = New Drawing.Point(110, 94),
            .Size = New Drawing.Size(280, 23),
            .UseSystemPasswordChar = True
        }

        Me.Controls.Add(_txtParola)

        _lblMesaj = New Windows.Forms.Label With {
            .Name = "lblMesaj",
            .Location = New Drawing.Point(16, 128),
            .Size = New Drawing.Size(375, 44),
            .ForeColor = Drawing.Color.Firebrick
        }

        Me.Controls.Add(_lblMesaj)

        _btnOk = New Windows.Forms.Button With {
            .Name = "btnAutentificare",
            .Text = "Autentificare",
            .Location = New Drawing.Point(200, 182),
            .Size = New Drawing.Size(100, 28)
        }

        AddHandler _btnOk.Click, AddressOf BtnOk_Click

        Me.Controls.Add(_btnOk)
        Me.AcceptButton = _btnOk

        Dim btnIesire As New Windows.Forms.Button With {
            .Name = "btnIesire",
            .Text = "Iesire",
            .Location = New Drawing.Point(306, 182),
            .Size = New Drawing.Size(85, 28),
            .DialogResult = Windows.Forms.DialogResult.Cancel
        }

        Me.Controls.Add(btnIesire)
        Me.CancelButton = btnIesire

        Try
            Using key = Registry.CurrentUser.OpenSubKey(CHEIE_REGISTRU, False)
                Dim ultimulUtilizator As String = TryCast(key?.GetValue("UltimulUtilizator"), String)

                If Not String.IsNullOrEmpty(ultimulUtilizator) Then
                    _txtUtilizator.Text = ultimulUtilizator
                End If
            End Using

        Catch
        End Try

        AddHandler MyBase.Shown, Sub() SeteazaFocusul()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs)
        ' Clearing first means any message left afterwards belongs to this attempt only.
        _lblMesaj.Text = ""

        ' Whitespace-only usernames are rejected without counting an attempt.
        If String.IsNullOrWhiteSpace(_txtUtilizator.Text) Then
            _lblMesaj.Text = "Introduceti utilizatorul."
            Return
        End If

        ' Stops Enter or a second click from starting another check while one runs. Finally
        ' re-enables it.
        _btnOk.Enabled = False

        Try
            Dim u As UtilizatorPriratia = Nothing
            ' An exception from this call or from the logging below goes to the Catch, shows the
            ' database message and leaves _incercari unchanged.
            Dim rezultat = AccesDosare.Autentifica(_connectionString, _txtUtilizator.Text, _txtParola.Text, u)

            Select Case rezultat
                Case RezultatAutentificare.Ok
                    Me.Utilizator = u

                    JurnalAplicatii.Scrie("AUTENTIFICARE", "OK", Nothing,
                        New Dictionary(Of String, Object) From {
                            {"administrator", u.EsteAdmin}
                        }, u.Username)

                    ' Failing to remember the username never fails the sign-in.
                    Try
                        Using key = Registry.CurrentUser.CreateSubKey(CHEIE_REGISTRU)
                            key.SetValue("UltimulUtilizator", u.Username)
                        End Using

                    Catch
                    End Try

                    ' Setting DialogResult before Close is what makes the caller's ShowDialog
                    ' return OK.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()

                Case RezultatAutentificare.FaraParola
                    ' The trimmed username is logged, while the untrimmed text was the one passed
                    ' to Autentifica.
                    JurnalAplicatii.Scrie("AUTENTIFICARE", "FARA_PAROLA", Nothing, Nothing, _txtUtilizator.Text.Trim())

                    _lblMesaj.Text = "Utilizatorul nu are parola. Setati o parola in PRIRATIA Audit Manager " &
                                     "(administrarea utilizatorilor) si reveniti."

                Case Else
                    ' Every result other than Ok and FaraParola lands here and counts as a failed
                    ' attempt.
                    _incercari += 1

                    ' Blocks the UI thread for one second on each failure, which slows repeated
                    ' guessing.
                    System.Threading.Thread.Sleep(1000)

                    ' For example, the fourth failure logs ESUAT with incercarea 4, and the fifth
                    ' logs BLOCAT with incercarea 5.
                    JurnalAplicatii.Scrie("AUTENTIFICARE", If(_incercari >= MAX_INCERCARI, "BLOCAT", "ESUAT"), Nothing,
                        New Dictionary(Of String, Object) From {
                            {"incercarea", _incercari}
                        }, _txtUtilizator.Text.Trim())

                    ' With MAX_INCERCARI at 5, the fifth failure closes the dialog with Cancel
                    ' instead of showing the error.
                    If _incercari >= MAX_INCERCARI Then
                        MessageBox.Show("Prea multe incercari nereusite. Aplicatia se inchide.",
                                        "Autentificare", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                        Me.DialogResult = Windows.Forms.DialogResult.Cancel
                        Me.Close()

                        Return
                    End If

                    _lblMesaj.Text = "Utilizator sau parola gresita."
                    ' Selecting the password lets the next keystrokes replace it while the
                    ' username is kept.
                    _txtParola.SelectAll()
                    _txtParola.Focus()

            End Select

        Catch ex As Exception
            _lblMesaj.Text = "Autentificarea nu se poate verifica (eroare la baza de date)."

        Finally
            ' This also runs after the Return that follows a lockout, because a Return inside Try
            ' still passes through Finally.
            _btnOk.Enabled = True

        End Try
    End Sub

    ''' <summary>
    ''' Runs on Shown, after a remembered username may be filled in, so focus then goes to the
    ''' password.
    ''' </summary>
    Private Sub SeteazaFocusul()
        If _txtUtilizator.Text.Length > 0 Then
            _txtParola.Focus()
        Else
            _txtUtilizator.Focus()
        End If
    End Sub

End Class
