Imports System.Configuration
Imports System.Data.SqlClient
Imports Dapper

''' <summary>
''' Queries through Dapper on the named connection string.
''' </summary>
Public Class DataDapper
    Public Shared Function GetList(Of T)(ByVal sql As String, ByVal data As String) As List(Of T)
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings(data).ConnectionString)
            Return con.Query(Of T)(sql).ToList()
        End Using
    End Function
End Class
