Imports System.Data.SqlClient

Namespace Global.Sydadex.DB.SqlServer

   ''' <summary>
   ''' Accesso ai dati su Microsoft SQL Server.
   ''' </summary>
   Public Class MSSqlServer

#Region "Exported"
      ''' <summary>
      ''' Parametri di connessione al database.
      ''' </summary>
      Public Class DBParams
         ''' <summary>
         ''' Indirizzo del server, anche nella forma host,porta.
         ''' </summary>
         Public Server As String
         Public Database As String
         Public UserName As String
         Public UserPwd As String

         Sub New(ByVal Server As String, ByVal Database As String, ByVal UserName As String, ByVal UserPwd As String)
            Me.Server = Server
            Me.Database = Database
            Me.UserName = UserName
            Me.UserPwd = UserPwd
         End Sub
      End Class

      ''' <summary>
      ''' Apre e restituisce una connessione al database.
      ''' </summary>
      ''' <param name="MaxPoolSize">Numero massimo di connessioni nel pool.</param>
      ''' <param name="ConnectTimeout">Secondi di attesa per la connessione.</param>
      Function OpenDBConn(ByVal DBParams As DBParams, Optional ByVal MaxPoolSize As Integer = 100, Optional ByVal ConnectTimeout As Integer = 15) As SqlConnection
         ' Builds the connection string field by field from DBParams. Encrypt is set off, and the
         ' pool size and connect timeout come from the optional arguments, which default to 100
         ' connections and 15 seconds.
         Dim ConnStr As New SqlConnectionStringBuilder
         ConnStr.DataSource = DBParams.Server
         ConnStr.InitialCatalog = DBParams.Database
         ConnStr.UserID = DBParams.UserName
         ConnStr.Password = DBParams.UserPwd
         ConnStr.Encrypt = False
         ConnStr.MaxPoolSize = MaxPoolSize
         ConnStr.ConnectTimeout = ConnectTimeout
         Dim DBConn As New SqlConnection(ConnStr.ConnectionString)
         ' The connection is returned already open. This function never closes it, so closing it
         ' is left to the caller.
         DBConn.Open()
         Return DBConn
      End Function

      ''' <summary>
      ''' Restituisce i dati del comando; i campi chiave diventano la chiave primaria della tabella.
      ''' </summary>
      Function GetDataTable(ByVal Cmd As String, ByVal DBConn As SqlConnection, Optional ByVal KeyFields As String() = Nothing,
                            Optional ByVal Timeout As Integer = 30, Optional ByVal TableName As String = Nothing) As DataTable
         Dim dt As New DataTable(TableName)
         Using SqlCmd As New SqlCommand(Cmd, DBConn)
            SqlCmd.CommandTimeout = Timeout
            Using Adapter As New SqlDataAdapter(SqlCmd)
               ' Fill opens and then closes the connection only if it was closed beforehand. A
               ' connection from OpenDBConn therefore stays open after this call.
               Adapter.Fill(dt)
            End Using
         End Using
         ' The primary key is set only when every key field is among the returned columns.
         ' Otherwise, or when KeyFields is Nothing, the table comes back without a key. For
         ' example, {"ID"} on a query that returns no ID column gives a table with no key.
         If KeyFields IsNot Nothing AndAlso Array.TrueForAll(KeyFields, Function(f) dt.Columns.Contains(f)) Then
            dt.PrimaryKey = Array.ConvertAll(KeyFields, Function(f) dt.Columns(f))
         End If
         Return dt
      End Function

      ''' <summary>
      ''' A shortcut for one key field. Timeout and TableName keep their defaults: 30 seconds and no
      ''' table name.
      ''' </summary>
      Function GetDataTable(ByVal Cmd As String, ByVal DBConn As SqlConnection, ByVal KeyField As String) As DataTable
         Return GetDataTable(Cmd, DBConn, New String() {KeyField})
      End Function

      ''' <summary>
      ''' Restituisce una tabella hash che associa, riga per riga, il campo chiave al campo valore.
      ''' </summary>
      Function GetHashTable(ByVal Cmd As String, ByVal KeyField As String, ByVal ValueField As String, ByVal DBConn As SqlConnection) As Hashtable
         Dim ht As New Hashtable
         ' SingleResult limits reading to the first result set. A key that repeats overwrites its
         ' earlier entry, so the last row read wins.
         Using Item As SqlDataReader = ExecuteReader(Cmd, DBConn, CommandBehavior.SingleResult)
            Do While Item.Read
               ht(Item(KeyField)) = Item(ValueField)
            Loop
         End Using
         Return ht
      End Function

      Function ExecuteScalar(ByVal Cmd As String, ByVal DBConn As SqlConnection) As Object
         Using SqlCmd As New SqlCommand(Cmd, DBConn)
            ' Returns the first column of the first row, or Nothing when the command returns no
            ' rows.
            Return SqlCmd.ExecuteScalar()
         End Using
      End Function

      ''' <summary>
      ''' The reader is handed to the caller, who must dispose it, as GetHashTable does through its
      ''' Using block.
      ''' </summary>
      Function ExecuteReader(ByVal Cmd As String, ByVal DBConn As SqlConnection, ByVal Behavior As CommandBehavior) As SqlDataReader
         Using SqlCmd As New SqlCommand(Cmd, DBConn)
            Return SqlCmd.ExecuteReader(Behavior)
         End Using
      End Function

      ''' <summary>
      ''' Returns the row count reported for INSERT, UPDATE and DELETE, or -1 for other statements.
      ''' Timeout is in seconds.
      ''' </summary>
      Function ExecuteNonQuery(ByVal Cmd As String, ByVal DBConn As SqlConnection, ByVal Timeout As Integer) As Integer
         Using SqlCmd As New SqlCommand(Cmd, DBConn)
            SqlCmd.CommandTimeout = Timeout
            Return SqlCmd.ExecuteNonQuery()
         End Using
      End Function

      ''' <summary>
      ''' Esegue la stored procedure; i parametri di ID e TimeStamp tornano in IDFieldValue e TimeStampFieldValue.
      ''' </summary>
      Sub ExecStoredProcedure(ByVal SPDef As SqlDBStoredProc, ByVal DBConn As SqlConnection)
         Using SqlCmd As New SqlCommand(SPDef.Name, DBConn)
            SqlCmd.CommandType = CommandType.StoredProcedure
            ' ParamNames and ParamValues are paired by index, so ParamValues needs at least as
            ' many entries. A Nothing value is sent as DBNull.
            For i As Integer = 0 To SPDef.ParamNames.GetUpperBound(0)
               Dim Param As SqlParameter = SqlCmd.Parameters.AddWithValue(SPDef.ParamNames(i), If(SPDef.ParamValues(i), DBNull.Value))
               ' The TimeStamp name is tested first, so a name equal to both TimeStampParam and
               ' IDParam is handled as the timestamp output.
               If SPDef.ParamNames(i) = SPDef.TimeStampParam Then
                  Param.SqlDbType = SqlDbType.Timestamp
                  Param.Direction = ParameterDirection.Output
               ElseIf SPDef.ParamNames(i) = SPDef.IDParam Then
                  Param.Direction = ParameterDirection.Output
               End If
            Next
            SqlCmd.ExecuteNonQuery()
            ' The output values are copied back only after execution. They are copied only for the
            ' parameters that SPDef names; a field whose parameter is Nothing keeps its previous
            ' value.
            If SPDef.IDParam IsNot Nothing Then SPDef.IDFieldValue = SqlCmd.Parameters(SPDef.IDParam).Value
            If SPDef.TimeStampParam IsNot Nothing Then SPDef.TimeStampFieldValue = SqlCmd.Parameters(SPDef.TimeStampParam).Value
         End Using
      End Sub
#End Region

   End Class

End Namespace
