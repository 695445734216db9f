''' <summary>
''' Un database nuovo per ogni test: lo stand-in di SQL Server in-process su una porta libera, con src/Schema.sql.
''' </summary>
Public Class Database
   Implements IDisposable

   Private ReadOnly _Motore As New SqlServerStub.Motore
   Private ReadOnly _Server As SqlServerStub.Server
   Public ReadOnly DBParams As MSSqlServer.DBParams

   ''' <summary>
   ''' Esegue SQL con i valori come parametri @p0, @p1, ... e restituisce il primo valore.
   ''' </summary>
   Function Esegui(ByVal Sql As String, ParamArray Valori As Object()) As Object
      Using DBConn As SqlConnection = New MSSqlServer().OpenDBConn(DBParams), Cmd As New SqlCommand(Sql, DBConn)
         For i As Integer = 0 To Valori.Length - 1
            Cmd.Parameters.AddWithValue("@p" & i, If(Valori(i), DBNull.Value))
         Next
         Return Cmd.ExecuteScalar()
      End Using
   End Function

   Sub New()
      _Motore.EseguiFile(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql"))
      _Server = New SqlServerStub.Server(_Motore, 0)
      _Server.Avvia()
      DBParams = New MSSqlServer.DBParams("127.0.0.1," & _Server.Porta, "Test", "sa", "sa")
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      _Server.Ferma()
      _Motore.Dispose()
   End Sub
End Class
