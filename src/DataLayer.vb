Imports System.Configuration
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

''' <summary>
''' Database access for the forms. Every call names its connection string ("data") from the
''' configuration in effect. Failures are not thrown: queries give Nothing, 0 or "", saves False,
''' and BulkInsertDataTable / Save leave "E" in HataDurumu.
''' </summary>
Public Class DataLayer
    Public HataDurumu As String = ""

    Private Shared Function Baglanti(ByVal data As String) As SqlConnection
        Return New SqlConnection(ConfigurationManager.ConnectionStrings(data).ConnectionString)
    End Function

    Private Shared Function Doldur(ByVal com As SqlCommand) As DataTable
        Dim dt As New DataTable
        com.CommandTimeout = 0
        Using da As New SqlDataAdapter(com)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal data As String) As DataTable
        Try
            Using con = Baglanti(data), com As New SqlCommand(sql, con)
                Return Doldur(com)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a stored procedure; each key of the table is passed as the parameter @key.
    ''' </summary>
    Public Function GetDataTable(ByVal procedure As String, ByVal parametreler As Hashtable, ByVal data As String) As DataTable
        Try
            Using con = Baglanti(data), com As New SqlCommand(procedure, con)
                com.CommandType = CommandType.StoredProcedure
                For Each p As DictionaryEntry In parametreler
                    com.Parameters.AddWithValue("@" & p.Key.ToString, If(p.Value, DBNull.Value))
                Next
                Return Doldur(com)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing when there is none or the query fails.
    ''' </summary>
    Private Function Deger(ByVal sql As String, ByVal data As String) As Object
        Dim dt = GetDataTable(sql, data)
        If IsNothing(dt) OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
        Return dt.Rows(0)(0)
    End Function

    Public Function GetString(ByVal sql As String, ByVal data As String) As String
        Return If(Deger(sql, data), "").ToString
    End Function

    Public Function GetInt(ByVal sql As String, ByVal data As String) As Integer
        Return CInt(If(Deger(sql, data), 0))
    End Function

    Public Function GetLong(ByVal sql As String, ByVal data As String) As Long
        Return CLng(If(Deger(sql, data), 0))
    End Function

    Public Function GetDecimal(ByVal sql As String, ByVal data As String) As Decimal
        Return CDec(If(Deger(sql, data), 0))
    End Function

    Public Function GetBoolen(ByVal sql As String, ByVal data As String) As Boolean
        Return CBool(If(Deger(sql, data), False))
    End Function

    Public Function SaveRow(ByVal sql As String, ByVal data As String) As Boolean
        Try
            Using con = Baglanti(data), com As New SqlCommand(sql, con)
                com.CommandTimeout = 0
                con.Open()
                com.ExecuteNonQuery()
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' XX-XX-XX in the command stands for the database of the connection.
    ''' </summary>
    Public Function KomutCalistirOnlar(ByVal sql As String, ByVal data As String) As Boolean
        Dim veritabani = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings(data).ConnectionString).InitialCatalog
        Return SaveRow(sql.Replace("XX-XX-XX", veritabani), data)
    End Function

    ''' <summary>
    ''' Copies the rows into the table, each column to the column of the same name.
    ''' </summary>
    Public Function BulkInsertDataTable(ByVal tablo As String, ByVal dt As DataTable, ByVal data As String) As Boolean
        Try
            Using con = Baglanti(data)
                con.Open()
                Using bulk As New SqlBulkCopy(con)
                    bulk.DestinationTableName = tablo
                    bulk.BulkCopyTimeout = 0
                    For Each kolon As DataColumn In dt.Columns
                        bulk.ColumnMappings.Add(kolon.ColumnName, kolon.ColumnName)
                    Next
                    bulk.WriteToServer(dt)
                End Using
            End Using
            Return True
        Catch
            HataDurumu = "E"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a header (the first table) and its details. TABLO names the table and IS = "S"
    ''' marks a row to save; the other keys are columns. ID 0 takes the next ID, registered in
    ''' SEQUNCES, and "FOREGEN_KEY" in a detail becomes the header's ID. HataDurumu then holds the
    ''' header's ID as text, or "E" on failure.
    ''' </summary>
    Public Sub Save(ByVal satirlar As ArrayList, ByVal sorgu As String, ByVal data As String)
        Try
            Dim baslikId As Object = Nothing
            Using con = Baglanti(data)
                con.Open()
                For Each satir As Hashtable In satirlar
                    If satir("IS").ToString <> "S" Then Continue For
                    Dim tablo = satir("TABLO").ToString
                    Using com As New SqlCommand("", con)
                        Dim kolonlar As New List(Of String)
                        For Each alan As DictionaryEntry In satir
                            Dim ad = alan.Key.ToString
                            If ad = "TABLO" OrElse ad = "IS" Then Continue For
                            Dim deger = If(alan.Value, DBNull.Value)
                            If ad = "ID" AndAlso deger.Equals(0) Then deger = YeniId(con, tablo)
                            If deger.Equals("FOREGEN_KEY") Then deger = baslikId
                            kolonlar.Add(ad)
                            com.Parameters.AddWithValue("@" & ad, deger)
                        Next
                        com.CommandText = "INSERT INTO " & tablo & " (" & String.Join(",", kolonlar) & ") VALUES (@" & String.Join(",@", kolonlar) & ")"
                        com.ExecuteNonQuery()
                        If IsNothing(baslikId) Then baslikId = com.Parameters("@ID").Value
                    End Using
                Next
            End Using
            HataDurumu = baslikId.ToString
        Catch
            HataDurumu = "E"
        End Try
    End Sub

    Private Shared Function YeniId(ByVal con As SqlConnection, ByVal tablo As String) As Long
        Using com As New SqlCommand("SELECT ISNULL(MAX(ID),0)+1 FROM SEQUNCES", con)
            Dim id = CLng(com.ExecuteScalar())
            com.CommandText = "INSERT INTO SEQUNCES (ID,TABLO,KOD_PC) VALUES (@ID,@TABLO,0)"
            com.Parameters.AddWithValue("@ID", id)
            com.Parameters.AddWithValue("@TABLO", tablo)
            com.ExecuteNonQuery()
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Binds a look-up control to the query's rows: the first column is the value, the last the
    ''' text; a tree look-up takes its parent from the second column.
    ''' </summary>
    Public Sub Doldur(ByVal sql As String, ByVal kontrol As LookUpEditBase, ByVal data As String)
        Dim dt = GetDataTable(sql, data)
        If IsNothing(dt) Then Return
        If TypeOf kontrol Is TreeListLookUpEdit Then
            Dim agac = CType(kontrol, TreeListLookUpEdit).Properties.TreeList
            agac.KeyFieldName = dt.Columns(0).ColumnName
            agac.ParentFieldName = dt.Columns(1).ColumnName
        End If
        kontrol.Properties.ValueMember = dt.Columns(0).ColumnName
        kontrol.Properties.DisplayMember = dt.Columns(dt.Columns.Count - 1).ColumnName
        kontrol.Properties.DataSource = dt
    End Sub
End Class
