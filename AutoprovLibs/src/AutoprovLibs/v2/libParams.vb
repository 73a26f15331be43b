Namespace AutoprovLibs.v2

    ''' <summary>
    ''' Parameters in their text form: one "path=value" a line, as PhoneParams.SerializeAprParams
    ''' writes them and the NinjaTools buffer takes them.
    ''' </summary>
    Public Class libParams

        Public Class AprParam
            Public Property Path As String
            Public Property Value As String

            Public Sub New(ByVal path As String, ByVal value As String)
                Me.Path = path
                Me.Value = value
            End Sub
        End Class

        Public Property AprParams As New List(Of AprParam)

        Public Sub New(ByVal params As String)
            For Each line As String In Split(If(params, ""), vbLf)
                line = line.TrimEnd(ChrW(13))
                If line.IndexOf("=") > 0 Then
                    AprParams.Add(New AprParam(line.Substring(0, line.IndexOf("=")), line.Substring(line.IndexOf("=") + 1)))
                End If
            Next
        End Sub

    End Class

End Namespace
