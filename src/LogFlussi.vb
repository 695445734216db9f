Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

''' <summary>
''' Gestisce la tabella dei log dei flussi.
''' </summary>
Public Class LogFlussi
   Implements IDisposable

#Region "Private"
   ''' <summary>
   ''' Connection opened by the constructor and used by every member until Dispose.
   ''' </summary>
   Private _DBConn As SqlConnection = Nothing
#End Region

#Region "Exported"
   ''' <summary>
   ''' Values are stored as numbers in the CodTipo column. Queries and the insert format them with
   ''' "D" so that the number, not the name, reaches SQL; for example, VarOff becomes 3.
   ''' </summary>
   Enum Tipo As Integer
      NoVarArt = -2
      NoVarOff = -3
      NoOffDaAttivare = -4
      NoOffDaDisattivare = -5
      None = 0
      FlussoVarDaScaricare = 1
      VarArt = 2
      VarOff = 3
      OffDaAttivare = 4
      OffDaDisattivare = 5
      ImportVarAnag = 90
      ApplicazioneVarAnag = 91
   End Enum

   Structure LogFlusso
      Public ID As Long
      Public IDPV As Integer
      Public CodTipo As Tipo
      Public Data As DateTime
      Public DataFlusso As DateTime

      ''' <summary>
      ''' Sentinel values: GetItem returns a record in this state when no row matches, so callers
      ''' can test for ID = -1.
      ''' </summary>
      Sub SetDefault()
         ID = -1
         IDPV = -1
         CodTipo = Tipo.None
         Data = #1/1/1900#
         DataFlusso = #1/1/1900#
      End Sub
   End Structure

   Function GetItemID(ByVal IDPV As Integer, ByVal CodTipo As Tipo, ByVal Data As DateTime) As Long
      ' The date is written as 'yyyyMMdd HH:mm:ss.fff' so that SQL Server reads it without
      ' depending on its language settings, and the match includes milliseconds. TOP 1 picks a
      ' single row if several share the same key.
      Dim Cmd As String = String.Format("SELECT TOP 1 IDLogFlusso FROM {0} WHERE IDPV = {1} AND CodTipo = {2:D} AND Data = '{3:yyyyMMdd HH:mm:ss.fff}'", TableName, IDPV, CodTipo, Data)
      Dim SQLSrv As New MSSqlServer
      Dim ID As Object = SQLSrv.ExecuteScalar(Cmd, _DBConn)
      ' A Nothing result is reported as -1, the same sentinel that SetDefault uses.
      If Not ID Is Nothing Then
         Return CLng(ID)
      Else
         Return -1
      End If
   End Function

   ''' <summary>
   ''' Filter and Sort are raw SQL fragments for the WHERE and ORDER BY clauses; Nothing or an empty
   ''' string leaves a clause out.
   ''' </summary>
   Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()
      Dim Cmd As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
      If Filter <> String.Empty Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      If Sort <> String.Empty Then
         Cmd = Cmd & " ORDER BY " & Sort
      End If
      ' Starts as an empty array with upper bound -1, so no rows returns zero elements. Each row
      ' grows the array by one with ReDim Preserve, which copies the array each time.
      Dim ItemIDs(-1) As Long
      Dim SQLSrv As New MSSqlServer
      Dim Item As SqlDataReader = SQLSrv.ExecuteReader(Cmd, _DBConn, CommandBehavior.SingleResult)
      Do While Item.Read
         ReDim Preserve ItemIDs(ItemIDs.GetUpperBound(0) + 1)
         ItemIDs(ItemIDs.GetUpperBound(0)) = CLng(Item(TableField_ID))
      Loop
      ' Closing the reader releases the shared connection for the next command.
      Item.Close()
      Return ItemIDs
   End Function

   Function GetItem(ByVal IDLogFlusso As Long) As LogFlusso
      Dim Cmd As String = String.Format("SELECT * FROM {0} WHERE IDLogFlusso = {1}", TableName, IDLogFlusso)
      Dim SQLSrv As New MSSqlServer
      Dim Item As SqlDataReader = SQLSrv.ExecuteReader(Cmd, _DBConn, CommandBehavior.SingleResult)
      Dim SItem As LogFlusso
      ' Defaults are set first, so an unknown ID returns the sentinel record instead of partly
      ' filled values.
      SItem.SetDefault()
      If Item.Read Then
         SItem.ID = CLng(Item(TableField_ID))
         SItem.IDPV = CInt(Item(TableField_IDPV))
         ' The integer is converted back to Tipo; a code not listed in the enum is kept as a plain
         ' number.
         SItem.CodTipo = CInt(Item(TableField_CodTipo))
         SItem.Data = CDate(Item(TableField_Data))
         SItem.DataFlusso = CDate(Item(TableField_DataFlusso))
      End If
      Item.Close()
      Return SItem
   End Function

   Sub AddItem(ByRef Item As LogFlusso)
      ' @IDLogFlusso is given to the constructor and receives -1 only as a starting value. After
      ' the procedure runs, IDFieldValue supplies the new key.
      Dim SPDef As New SqlDBStoredProc("uspInsLogFlusso", , "@IDLogFlusso")
      SPDef.ParamNames = New String() {"@IDPV", "@CodTipo", "@Data", "@DataFlusso", "@IDLogFlusso"}
      SPDef.ParamValues = New Object() {Item.IDPV, Item.CodTipo.ToString("D"), Item.Data, Item.DataFlusso, -1}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
      ' Because Item is ByRef, the caller's structure receives the new ID; the other fields are
      ' left as they were passed in.
      Item.ID = SPDef.IDFieldValue
   End Sub

   Sub DelItem(ByRef IDLogFlusso As Long)
      Dim SPDef As New SqlDBStoredProc("uspDelLogFLusso")
      SPDef.ParamNames = New String() {"@IDLogFlusso"}
      SPDef.ParamValues = New Object() {IDLogFlusso}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
   End Sub

   Public Const TableName As String = "LogFlussi"
   Public Const ViewName As String = "viewLogFlussi"
   Public Const TableField_ID As String = "IDLogFlusso"
   Public Const TableField_IDPV As String = "IDPV"
   Public Const TableField_CodTipo As String = "CodTipo"
   Public Const TableField_Data As String = "Data"
   Public Const TableField_DataFlusso As String = "DataFlusso"
   Public Const TableField_FLEsportato As String = "FLEsportato"
   Public Const TableField_CodPV As String = "CodPV"
   Public Const TableField_DescrPV As String = "DescrPV"
   Public Const TableField_DescrTipo As String = "DescrTipo"

   Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
      Dim Cmd As String = "SELECT {0} FROM {1}"
      ' No Fields, or an empty array, selects every column of the view.
      If Fields Is Nothing OrElse Fields.Length = 0 Then
         Cmd = String.Format(Cmd, "*", ViewName)
      Else
         Cmd = String.Format(Cmd, String.Join(",", Fields), ViewName)
      End If
      If Filter <> String.Empty Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      If Sort <> String.Empty Then
         Cmd = Cmd & " ORDER BY " & Sort
      End If
      Dim SQLSrv As New MSSqlServer
      Return SQLSrv.GetDataTable(Cmd, _DBConn, TableField_ID)
   End Function

   ''' <summary>
   ''' Calcola il numero di pagine per il Filtro specificato.
   ''' </summary>
   ''' <param name="MaxPageRows">Righe per pagina.</param>
   ''' <param name="Filter">Filtro.</param>
   ''' <returns>Numero totale di pagine.</returns>
   ''' <remarks>0 se non sono presenti dati.</remarks>
   Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
      ' Conta il numero dei dati
      Dim Cmd As String = "SELECT COUNT(*) FROM " & ViewName
      If Filter <> String.Empty Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      Dim n As Integer = 0
      Dim SQLSrv As New MSSqlServer
      ' Counts through the view, the same source GetPageIDs numbers, so for one Filter the page
      ' count and the pages agree.
      Dim NumRows As Integer = CInt(SQLSrv.ExecuteScalar(Cmd, _DBConn))
      If NumRows > 0 Then
         ' Ceiling division: 25 rows at 10 per page gives 25 \ 10 = 2 with remainder 5, so 3
         ' pages, while exactly 20 rows gives 2. A MaxPageRows of 0 raises a division error
         ' whenever rows exist.
         n = NumRows \ MaxPageRows
         If NumRows Mod MaxPageRows <> 0 Then
            n = n + 1
         End If
         If n = 0 AndAlso NumRows <> 0 Then n = 1
      End If
      Return n
   End Function

   ''' <summary>
   ''' Restituisce gli ID dei dati da visualizzare per la pagina specificata.
   ''' </summary>
   ''' <param name="PageNumber">Numero della pagina</param>
   ''' <param name="MaxPageRows">Righe massime per pagina.</param>
   ''' <param name="Filter">Filtro da applicare</param>
   ''' <param name="Sort">Campi di ordinamento.</param>
   ''' <returns></returns>
   Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer,
                      Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As String()
      Dim PageIDs(-1) As String
      ' Without a Sort, rows are numbered by Data. The sort decides which IDs fall on which page,
      ' so it should match the one used for display.
      Dim SortF As String = If(String.IsNullOrEmpty(Sort), TableField_Data, Sort)
      ' ROW_NUMBER is computed after the WHERE filter, so the numbering runs over the filtered
      ' rows only.
      Dim Cmd As String = String.Format("SELECT IDLogFlusso, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM {1}", SortF, ViewName)
      If Not String.IsNullOrEmpty(Filter) Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      ' Page numbers start at 1. Page 3 with 10 rows per page gives StartRow 21 and EndRow 30,
      ' both inclusive in BETWEEN. A page past the end returns an empty array.
      Dim StartRow As Integer = (MaxPageRows * (PageNumber - 1)) + 1
      Dim EndRow As Integer = StartRow + MaxPageRows - 1
      Cmd = String.Format("WITH tmp AS ({0}) SELECT {1} FROM tmp WHERE RowNum BETWEEN {2} AND {3} ORDER BY RowNum", Cmd, TableField_ID, StartRow, EndRow)
      Dim SQLSrv As New MSSqlServer
      Using PageIt As SqlDataReader = SQLSrv.ExecuteReader(Cmd, _DBConn, CommandBehavior.SingleResult)
         Do While PageIt.Read
            ReDim Preserve PageIDs(PageIDs.GetUpperBound(0) + 1)
            ' IDs come back as strings, unlike GetItemIDs, which returns Long values.
            PageIDs(PageIDs.GetUpperBound(0)) = PageIt(TableField_ID).ToString()
         Loop
      End Using
      Return PageIDs
   End Function

   Function Count(Optional ByVal Filter As String = Nothing) As Integer
      ' Counts through the view like GetPageCount, but returns the row count itself instead of
      ' pages.
      Dim Cmd As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)
      If Filter <> String.Empty Then
         Cmd = Cmd & " WHERE " & Filter
      End If
      Dim SQLSrv As New MSSqlServer
      Return CInt(SQLSrv.ExecuteScalar(Cmd, _DBConn))
   End Function

   ''' <summary>
   ''' Sets the LogRecord in Export.
   ''' </summary>
   ''' <param name="IDLogFlusso">ID of log record.</param>
   ''' <remarks>FLEsportato is set to 1.</remarks>
   Sub SetExportFlag(ByVal IDLogFlusso As Long)
      ' Marks one record as exported. An ID with no row updates nothing and raises no SQL error.
      Dim Cmd As String = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDLogFlusso = {1}", TableName, IDLogFlusso)
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecuteNonQuery(Cmd, _DBConn, 30)
   End Sub

#End Region

#Region "Inizializzazione"
   ''' <summary>
   ''' Only the connection is opened here; no data is loaded at construction, unlike Gestioni.
   ''' </summary>
   Sub New(ByVal DBParams As DBParams)
      Dim SQLSrv As New MSSqlServer
      _DBConn = SQLSrv.OpenDBConn(DBParams)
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
