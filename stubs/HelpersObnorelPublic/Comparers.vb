' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Comparers.FileInfo, only the members the project calls.
Namespace HelpersObnorelPublic.Comparers
    Public Class FileInfo
        Public Class CreationTime_DESC
            Implements IComparer(Of System.IO.FileInfo)

            Public Function Compare(ByVal x As System.IO.FileInfo, ByVal y As System.IO.FileInfo) As Integer Implements IComparer(Of System.IO.FileInfo).Compare
                Return y.CreationTime.CompareTo(x.CreationTime)
            End Function
        End Class
    End Class
End Namespace
