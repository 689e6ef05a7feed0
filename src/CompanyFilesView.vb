' Shows a dialog listing AccountRight company files and saves the chosen file and its login into
' mpSettings. On load an SDK service fetches the files asynchronously, and OnComplete uses Invoke
' to pass them to SetDataSource on the UI thread, which filters them into the grid. The Select
' button or a double-click runs GetSelectedCompanyFile, which asks for credentials with LoginForm,
' then stores the file id, name, credentials and, when not in cloud mode, the server base URI. It
' then saves the settings and closes with OK. OnError cancels the dialog and shows the error.
Imports System.Net
Imports DevExpress.XtraGrid.Views.Grid
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Services

Public Class CompanyFilesView

    Public mpSettings As myPractice.MPPresenter.MPSettings
    Public configMyob As IApiConfiguration
    Public companyFile As CompanyFile

    Public Delegate Sub SetDataSourceCallback(companyFiles As CompanyFile())

    ' One listener for every time the dialog is opened.
    Private Shared ReadOnly ConsoleListener As New TextWriterTraceListener(Console.Out)

    Public Sub New(MPS As myPractice.MPPresenter.MPSettings)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mpSettings = MPS
    End Sub

    Private Sub CompanyFilesView_Load(sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' The listener is shared, so the Contains check stops it being added again each time
            ' the dialog opens, which would repeat every trace line on the console.
            If Not Trace.Listeners.Contains(ConsoleListener) Then Trace.Listeners.Add(ConsoleListener)
            Trace.AutoFlush = True

            ' As this an example, we are creating disposable service clients. 
            ' If you need to keep communication channels you could alternatively 
            ' hold on to your strongly typed service clients (e.g. GetTaxCodeServices) 
            ' and reuse them.

            Dim companyFileServices As ICompanyFileService = MYOBAPI.GetFileServiceWithAuthentication()

            ' GetRange returns at once, and the results arrive later through OnComplete or
            ' OnError.
            companyFileServices.GetRange(AddressOf OnComplete, AddressOf OnError)
        Catch exApi As ApiCommunicationException
            MessageBox.Show(exApi.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub OnComplete(statusCode As HttpStatusCode, companyFiles As CompanyFile())
        ' The callback can run off the UI thread, so the grid update is marshalled with Invoke,
        ' and the array is wrapped as the single delegate argument.
        Invoke(New SetDataSourceCallback(AddressOf SetDataSource), New Object() {companyFiles})
    End Sub

    Private Sub OnError(uri As Uri, ex As Exception)
        Invoke(New MethodInvoker(Sub() DialogResult = DialogResult.Cancel))
        MessageBox.Show(ex.Message)
    End Sub

    Private Sub SetDataSource(companyFiles As CompanyFile())
        ' Keeps files whose ProductVersion is at least 2013.3, so "2013.4" passes and "2013.2" is
        ' dropped, and it also excludes two files by exact name.
        Dim displayThese = companyFiles.Where(Function(x) New Version(x.ProductVersion) >= New Version("2013.3") AndAlso x.Name <> "Clearwater Pty Ltd" AndAlso x.Name <> "Clearwater Ltd").ToArray()
        If dgvCompanyFiles.DataSource Is Nothing Then
            dgvCompanyFiles.DataSource = displayThese
        Else
            ' If results arrive more than once, Union merges them with the rows already shown and
            ' drops duplicate entries.
            dgvCompanyFiles.DataSource = CType(dgvCompanyFiles.DataSource, CompanyFile()).Union(displayThese).ToArray()
        End If
    End Sub


    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        GetSelectedCompanyFile()
    End Sub

    Private Sub GridView1_DoubleClick(sender As Object, e As EventArgs) Handles GridView1.DoubleClick
        GetSelectedCompanyFile()
    End Sub

    Private Sub GetSelectedCompanyFile()

        If Not dgvCompanyFiles.DataSource Is Nothing Then
            Dim cf As CompanyFile() = dgvCompanyFiles.DataSource
            Dim rowIndex As Integer = GridView1.GetFocusedDataSourceRowIndex
            ' A negative index means no row is focused.
            If rowIndex < 0 OrElse rowIndex >= cf.Length Then Return
            companyFile = cf(rowIndex)

            Dim lf As New LoginForm
            lf.ShowDialog(Me)
            lf.Dispose()

            ' An empty username means the login was abandoned, so nothing is saved and the dialog
            ' stays open.
            If lf.Username.Length > 0 Then
                mpSettings.MYOBFileID = companyFile.Id.ToString
                mpSettings.MYOBFileName = companyFile.Name 'Save Company file name
                mpSettings.MYOBUsername = lf.Username
                mpSettings.MYOBPassword = lf.Password
                If Not mpSettings.MYOBCloud Then
                    ' Removes "/" plus the file id from the file's URI, leaving the server base
                    ' address that is stored for non-cloud use.
                    mpSettings.MYOBUri = companyFile.Uri.AbsoluteUri.Replace("/" & companyFile.Id.ToString, "")
                End If
                mpSettings.SaveSettings()


                DialogResult = DialogResult.OK
                Me.Close()
            End If


        End If


    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
