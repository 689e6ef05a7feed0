Imports DevExpress.XtraGrid
Imports MYOB.AccountRight.SDK.Contracts
Imports myPractice.MPPresenter
Imports TELRETOR

Public Class DialogTests

    ''' <summary>Shows the dialog and waits until its grid lists the server's files or it cancels.</summary>
    Private Shared Function OpenDialog(settings As MPSettings) As CompanyFilesView
        ' MYOBAPI gets the same settings object that the dialog is built with.
        MYOBAPI.mpSettings = settings
        Dim dialog As New CompanyFilesView(settings)
        ' As in the example: under Mono the handle is made before Load, so that Invoke works.
        Dim handle = dialog.Handle
        dialog.Show()
        Dim grid As GridControl = dialog.Controls("dgvCompanyFiles")
        ' Either outcome ends the wait: a bound grid when the server answers, or a set
        ' DialogResult when the dialog gives up.
        WaitFor(Function() grid.DataSource IsNot Nothing OrElse dialog.DialogResult <> DialogResult.None)
        Return dialog
    End Function

    ''' <summary>Pumps the window messages until done, 20 seconds at the most.</summary>
    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim waited = Stopwatch.StartNew()
        ' After 20 seconds the loop returns even if done is still False, so a stuck dialog fails
        ' the asserts that follow instead of hanging the test.
        While Not done() AndAlso waited.Elapsed.TotalSeconds < 20
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>Selects the file at rowIndex and answers the login form with the username given.</summary>
    Private Shared Sub Choose(dialog As CompanyFilesView, rowIndex As Integer, username As String)
        ' The GridControl's first child control is read as a DataGridView, and its current cell
        ' picks the row that btnSelect acts on.
        Dim rows As DataGridView = dialog.Controls("dgvCompanyFiles").Controls(0)
        rows.CurrentCell = rows.Rows(rowIndex).Cells(0)
        ' The login form turns up while btnSelect's click is still running, so a timer checks for
        ' it every 50 ms and fills it in from inside that click.
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick, Sub()
                                    Dim login = Application.OpenForms.OfType(Of LoginForm)().FirstOrDefault()
                                    If login Is Nothing Then Return
                                    ' Stopping the timer before the click keeps a later tick from
                                    ' answering the form a second time.
                                    answer.Stop()
                                    login.Controls("txtUsername").Text = username
                                    login.Controls("txtPassword").Text = "secret"
                                    CType(login.Controls("btnOK"), Button).PerformClick()
                                End Sub
        answer.Start()
        CType(dialog.Controls("btnSelect"), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub TheDialogListsCurrentFilesAndSavesTheOneChosenWithAUsername()
        Using world As New World
            Dim settings As New MPSettings With {.MYOBUri = world.Server.BaseAddress}
            ' Saving first lets LoadSettings later read what the dialog stores, starting from an
            ' empty MYOBFileID.
            settings.SaveSettings()
            ' Under a culture with a decimal comma, as under any other.
            Dim culture = Globalization.CultureInfo.CurrentCulture
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Dim dialog = OpenDialog(settings)
            ' The culture is put back once the dialog has listed its files, so only the opening
            ' and the listing run under de-DE.
            Globalization.CultureInfo.CurrentCulture = culture
            Dim listed As CompanyFile() = CType(dialog.Controls("dgvCompanyFiles"), GridControl).DataSource
            Assert.Equal({"Practice", "Second Practice"}, listed.Select(Function(f) f.Name))

            ' With an empty username nothing is saved and the dialog stays open, with its result
            ' still None.
            Choose(dialog, 1, "")
            Dim saved As New MPSettings
            saved.LoadSettings()
            Assert.Equal("", saved.MYOBFileID)
            Assert.Equal(DialogResult.None, dialog.DialogResult)

            ' A second choice of the same row, this time with a username, closes the dialog with
            ' OK and saves the file's ID and name, the login and the server address.
            Choose(dialog, 1, "Administrator")
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            saved.LoadSettings()
            Assert.Equal({World.SecondId.ToString(), "Second Practice", "Administrator", "secret", world.Server.BaseAddress},
                         {saved.MYOBFileID, saved.MYOBFileName, saved.MYOBUsername, saved.MYOBPassword, saved.MYOBUri})
            Assert.True(MYOBAPI.ConnectToMYOB())
            Assert.Equal("Second Practice", MYOBAPI._companyFile.Name)
        End Using
    End Sub

    <Fact>
    Public Sub ADialogWhoseServerDoesNotAnswerShowsTheErrorAndCancels()
        Using world As New World
            ' With the server stopped, listing the files fails, and the dialog is expected to
            ' cancel and show an error form.
            world.Server.Stop()
            Dim dialog = OpenDialog(New MPSettings With {.MYOBUri = world.Server.BaseAddress})
            Dim shown As Form = Nothing
            WaitFor(Function()
                        Try
                            shown = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f IsNot dialog)
                        Catch changed As InvalidOperationException
                            ' The error's thread added its message box while the list was read: read it again.
                        End Try
                        Return shown IsNot Nothing
                    End Function)
            Assert.Equal(DialogResult.Cancel, dialog.DialogResult)
            Assert.NotNull(shown)
            ' The error form is closed through Invoke because another thread created it.
            shown.Invoke(New MethodInvoker(AddressOf shown.Close))
        End Using
    End Sub

End Class
