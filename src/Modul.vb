''' <summary>
''' Holds an internet reachability check and shared decimal separator characters.
''' </summary>
Module Modul

    Public Function IsConnectionNet() As Boolean
        Try
            If My.Computer.Network.IsAvailable Then
                Return My.Computer.Network.Ping(If(Configuration.ConfigurationManager.AppSettings("PingAdresi"), "8.8.8.8"))
            End If
        Catch
        End Try
        Return False
    End Function


    Public DecimalSeparator As Char, DecimalGrupSeparator As Char
End Module
