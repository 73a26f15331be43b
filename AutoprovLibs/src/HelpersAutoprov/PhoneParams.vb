Namespace HelpersAutoprov

    ''' <summary>
    ''' Its AprParam is libParams.AprParam: one class for both.
    ''' </summary>
    Public Class PhoneParams
        Inherits AutoprovLibs.v2.libParams

        Private Sub New()
            MyBase.New("")
        End Sub

        Public Shared Function SerializeAprParams(ByVal aprParams As List(Of AprParam)) As String
            Return String.Join(vbCrLf, aprParams.Select(Function(x) x.Path & "=" & x.Value))
        End Function
    End Class

End Namespace
