Namespace Global.myPractice.MPPresenter

    ''' <summary>
    ''' The accounting connection settings, kept in the user's My.Settings.
    ''' </summary>
    Public Class MPSettings
        ''' <summary>
        ''' The fields start at "", so code that reads them before LoadSettings gets empty strings
        ''' rather than Nothing.
        ''' </summary>
        Public MYOBFileID As String = ""
        Public MYOBFileName As String = ""
        Public MYOBUsername As String = ""
        Public MYOBPassword As String = ""
        Public MYOBUri As String = ""
        Public MYOBCloud As Boolean

        ''' <summary>
        ''' Copies each value out of My.Settings. Later edits to these fields change nothing that is
        ''' stored until SaveSettings runs.
        ''' </summary>
        Public Sub LoadSettings()
            Dim s = Global.TELRETOR.My.Settings
            MYOBFileID = s.MYOBFileID
            MYOBFileName = s.MYOBFileName
            MYOBUsername = s.MYOBUsername
            MYOBPassword = s.MYOBPassword
            MYOBUri = s.MYOBUri
            MYOBCloud = s.MYOBCloud
        End Sub

        Public Sub SaveSettings()
            Dim s = Global.TELRETOR.My.Settings
            s.MYOBFileID = MYOBFileID
            s.MYOBFileName = MYOBFileName
            s.MYOBUsername = MYOBUsername
            s.MYOBPassword = MYOBPassword
            s.MYOBUri = MYOBUri
            s.MYOBCloud = MYOBCloud
            ' Without Save, the assignments above last only for this process.
            s.Save()
        End Sub
    End Class

End Namespace
