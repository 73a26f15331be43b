Namespace AutoprovLibs.v2

    Public Class Config
        ''' <summary>
        ''' Parsed settings by connection index. The dictionary is also the lock object, so two
        ''' threads never deserialize into it at once.
        ''' </summary>
        Private Shared _configs As New Dictionary(Of Integer, Structures.Config)

        ''' <summary>
        ''' The settings of the given database connection index, read once and again on reload.
        ''' </summary>
        Public Shared Function GetConfig(ByVal reload As Boolean, ByVal index As Integer) As Structures.Config
            SyncLock _configs
                If reload OrElse Not _configs.ContainsKey(index) Then
                    ' Opens config_{index}.xml, e.g. config_0.xml for index 0. If the file is
                    ' missing, FileNotFoundException is thrown and the cache is left unchanged.
                    Using fs As New IO.FileStream(String.Format("config_{0}.xml", index), IO.FileMode.Open, IO.FileAccess.Read)
                        _configs(index) = New Xml.Serialization.XmlSerializer(GetType(Structures.Config)).Deserialize(fs)
                    End Using
                End If
                Return _configs(index)
            End SyncLock
        End Function
    End Class

End Namespace
