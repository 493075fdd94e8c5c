Namespace PRIRORIO.WebUpdate

    ''' <summary>
    ''' The texts of frmWebUpdate, from My.Resources: an activity is read under
    ''' "enmAttivitaWebUpdate_" plus its name, any other text under its own key; the arguments fill
    ''' the text's placeholders. A missing key gives the key itself.
    ''' </summary>
    Public Class Localize

        Public Function GetDescription(ByVal Value As [Enum]) As String
            Return GetString(Value)
        End Function

        Public Function GetDescription(ByVal Key As String) As String
            Return GetString(Key)
        End Function

        Public Function GetString(ByVal Value As [Enum], ParamArray Args() As String) As String
            Return GetString(Value.GetType().Name & "_" & Value.ToString(), Args)
        End Function

        Public Function GetString(ByVal Key As String, ParamArray Args() As String) As String
            Dim Text As String = My.Resources.ResourceManager.GetString(Key)
            If Text Is Nothing Then Return Key
            Return String.Format(Text, Args)
        End Function
    End Class
End Namespace
