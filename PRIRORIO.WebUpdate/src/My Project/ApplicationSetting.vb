Namespace My

    ''' <summary>
    ''' The update's folders under PercorsoLavoro; InizializzaPercorsoLavoro creates them.
    ''' </summary>
    Friend Module ApplicationSetting

        ''' <summary>
        ''' Each of the three paths is PercorsoLavoro, read afresh at every call, joined with a
        ''' backslash and a fixed name; nothing here checks that the folder exists or creates it.
        ''' </summary>
        Friend Function DirectoryDownload() As String
            Return My.Settings.PercorsoLavoro & "\Download"
        End Function

        Friend Function DirectoryAggiornamento() As String
            Return My.Settings.PercorsoLavoro & "\Aggiornamento"
        End Function

        Friend Function DirectorySetup() As String
            Return My.Settings.PercorsoLavoro & "\Setup"
        End Function
    End Module
End Namespace
