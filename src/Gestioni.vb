Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base
Imports System.Data.SqlClient

''' <summary>
''' Gestisce l'abilitazione delle gestioni del programma.
''' </summary>
Public Class Gestioni
   Implements IDisposable
#Region "Private"
   ''' <summary>
   ''' Connection opened by the constructor and shared by every query and stored procedure call of
   ''' the instance; it stays open until Dispose.
   ''' </summary>
   Private _DBConn As SqlConnection = Nothing
#End Region

   ''' <summary>
   ''' Sends the new code for one gestione through the stored procedure on the shared connection.
   ''' The table cached by the constructor is not reloaded, so GetCodAbilitazione keeps reporting
   ''' the value read when the instance was created.
   ''' </summary>
   Public Sub SetCodAbilitazione(ByVal Codice As Integer, ByVal CodAbilitazione As Byte)
      Dim SPDef As SqlDBStoredProc
      SPDef = New SqlDBStoredProc("uspSetCodAbilitazioneGestine")
      SPDef.ParamNames = New String() {"@Codice", "@CodAbilitazione"}
      SPDef.ParamValues = New Object() {Codice, CodAbilitazione}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
   End Sub

   ''' <summary>
   ''' Looks up the enum's integer value in the cached table. A missing key, for which Hashtable
   ''' returns Nothing, gives False, as do a DBNull decrypted value and a false bit, so only a
   ''' stored true enables the gestione.
   ''' </summary>
   Function GetCodAbilitazione(ByVal Codice As Base.Enumerati.Gestioni) As Boolean
      Dim AutCode As Object = _htAbilitazioniGestioni(CInt(Codice))
      Return (Not AutCode Is Nothing) AndAlso Not IsDBNull(AutCode) AndAlso CBool(AutCode)
   End Function

   Public Const TableName As String = "Gestioni"
   Public Const ViewName As String = "viewGestioni"
   Public Const TableField_ID As String = "IDGestione"
   Public Const TableField_IDModulo As String = "IDModulo"
   Public Const TableField_Codice As String = "Codice"
   Public Const TableField_CodAbilitazione As String = "CodAbilitazione"
   Public Const TableField_Descrizione As String = "Descrizione"
   Public Const TableField_CodAbilitazioneEncoded As String = "CodAbilitazioneEncoded"
   Public Const TableField_DescrModulo As String = "DescrModulo"
   Public Const TableField_Ordinamento As String = "Ordinamento"

#Region "Abilitazioni"
   ''' <summary>
   ''' Maps each Codice to its decrypted enablement bit. It is filled once in the constructor from
   ''' the base table and read only by GetCodAbilitazione.
   ''' </summary>
   Private ReadOnly _htAbilitazioniGestioni As Hashtable = Nothing
#End Region

#Region "Exported"
   Function ItemList(Optional ByVal Fields() As String = Nothing,
                      Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
      ' DECRYPTBYPASSPHRASE uses the row's own Codice, cast to text, as the passphrase to decrypt
      ' CodAbilitazione. The first character of the result is cast to BIT and returned as
      ' CodAbilitazioneEncoded.
      Dim cplCodAbilitazione As String = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE(CAST({0} AS VARCHAR(MAX)), {1}) AS VARCHAR(1)) AS BIT) AS {2}", TableField_Codice, TableField_CodAbilitazione, TableField_CodAbilitazioneEncoded)
      ' With no Fields, or an empty array, every view column is selected; the decrypted column is
      ' appended in either case.
      Dim Cmd As String = String.Format("SELECT {0}, {1} FROM {2}", If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)), cplCodAbilitazione, ViewName)
      ' In Visual Basic a Nothing Filter or Sort compares equal to String.Empty, so it adds no
      ' clause.
      If Filter <> String.Empty Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      If Sort <> String.Empty Then
         Cmd = Cmd & " ORDER BY " & Sort
      End If
      Dim SQLSrv As New MSSqlServer
      Return SQLSrv.GetDataTable(Cmd, _DBConn, TableField_ID)
   End Function
#End Region

#Region "Inizializzazione"
   Sub New(ByVal DBParams As DBParams)
      Dim SQLSrv As New MSSqlServer
      _DBConn = SQLSrv.OpenDBConn(DBParams)
      Dim cplCodAbilitazione As String = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE(CAST({0} AS VARCHAR(MAX)), {1}) AS VARCHAR(1)) AS BIT) AS {2}", TableField_Codice, TableField_CodAbilitazione, TableField_CodAbilitazioneEncoded)
      ' Reads the base table rather than the view, using the same decryption expression as
      ' ItemList.
      Dim Cmd As String = String.Format("SELECT {0}, {1} FROM {2}", TableField_Codice, cplCodAbilitazione, TableName)
      ' Se il caricamento fallisce, la connessione viene chiusa qui: nessun chiamante riceve l'istanza da chiudere.
      Try
         _htAbilitazioniGestioni = SQLSrv.GetHashTable(Cmd, TableField_Codice, TableField_CodAbilitazioneEncoded, _DBConn)
      Catch
         _DBConn.Dispose()
         Throw
      End Try
      SQLSrv = Nothing
   End Sub
#End Region

#Region "IDisposable Support"
   Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      ' The flag is set even when disposing is False, so a repeated call does nothing. The
      ' connection is closed only while its state is Open.
      If Not Me.disposedValue Then
         If disposing Then
            If _DBConn.State = ConnectionState.Open Then
               _DBConn.Close()
               _DBConn.Dispose()
               _DBConn = Nothing
            End If
         End If
      End If
      Me.disposedValue = True
   End Sub

   ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region

End Class
