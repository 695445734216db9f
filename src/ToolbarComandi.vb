Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

Public Class ToolbarComandi
   Implements IDisposable
#Region "Private"
   Private _DBConn As SqlConnection = Nothing
#End Region

#Region "Exported"
   ''' <summary>
   ''' Definisce un comando della toolbar del Terminale POS.
   ''' </summary>
   ''' <remarks>I valori di default rendono il comando istantaneo.</remarks>
   Structure Comando
      Public ID As Integer

      ''' <summary>
      ''' Comando da eseguire.
      ''' </summary>
      Public Casuale As String
      ''' <summary>
      ''' Parametri del comando.
      ''' </summary>
      Public Parametri As String

      ''' <summary>
      ''' Stile di esecuzione (default NormalFocus).
      ''' </summary>
      Public StileEsecuzione As AppWinStyle

      ''' <summary>
      ''' Tempo di attesa a fine esecuzione (default 0).
      ''' </summary>
      Public TempoAttesa As Short
      ''' <summary>
      ''' Posizione nella toolbar 1..255.
      ''' </summary>
      Public Posizione As Byte
      ''' <summary>
      ''' Testo descrizione della voce di menu.
      ''' </summary>
      Public Descrizione As String
      ''' <summary>
      ''' ToolTip della voce di menu.
      ''' </summary>
      Public ToolTip As String
      ''' <summary>
      ''' Icona (testo).
      ''' </summary>
      Public Icona As String
      Public FLAttivo As Boolean
      Public FLAttendiTermine As Boolean
      Public WaitMsg As String
      Public FLOnlyAdmin As Boolean

      Public TimeStamp As Object

      Sub SetDefault()
         ID = -1
         Casuale = String.Empty
         Parametri = String.Empty
         StileEsecuzione = AppWinStyle.NormalFocus
         TempoAttesa = 0
         Posizione = 1
         Descrizione = String.Empty
         ToolTip = String.Empty
         Icona = String.Empty
         FLAttivo = True
         FLAttendiTermine = True
         WaitMsg = String.Empty
         FLOnlyAdmin = False
         TimeStamp = Nothing
      End Sub
   End Structure

   ''' <summary>
   ''' Recupera un Comando.
   ''' </summary>
   ''' <param name="IDComando">ID del Comando.</param>
   ''' <returns>Comando.</returns>
   Function GetItem(ByVal IDComando As Integer) As Comando
      Dim Cmd As String = String.Format("SELECT * FROM {0} WHERE IDComando = {1}", TableName, IDComando)
      Dim SQLSrv As New MSSqlServer
      Dim Item As SqlDataReader = SQLSrv.ExecuteReader(Cmd, _DBConn, CommandBehavior.SingleResult)
      Dim SItem As Comando
      SItem.SetDefault()
      If Item.Read Then
         SItem.ID = CInt(Item(TableField_ID))
         SItem.Casuale = Item(TableField_Comando).ToString()
         SItem.Parametri = Item(TableField_Parametri).ToString()
         SItem.StileEsecuzione = CType(Item(TableField_StileEsecuzione), AppWinStyle)
         SItem.TempoAttesa = CShort(Item(TableField_TempoAttesa))
         SItem.Posizione = CByte(Item(TableField_Posizione))
         SItem.Descrizione = Item(TableField_Descrizione).ToString()
         SItem.ToolTip = Item(TableField_ToolTip).ToString()
         SItem.Icona = Item(TableField_Icona).ToString()
         SItem.FLAttivo = CBool(Item(TableField_FLAttivo))
         SItem.FLAttendiTermine = CBool(Item(TableField_FLAttendiTermine))
         SItem.WaitMsg = Item(TableField_WaitMsg).ToString()
         SItem.FLOnlyAdmin = CBool(Item(TableField_FLOnlyAdmin))
         SItem.TimeStamp = Item(TableField_TimeStampCol)
      End If
      Item.Close()
      Return SItem
   End Function

   ''' <summary>
   ''' Aggiunge o aggiorna un Comando.
   ''' </summary>
   ''' <param name="Item">Comando da aggiungere o aggiornare.</param>
   ''' <remarks>Se il Comando non esiste (ID=-1) viene aggiunto, 
   ''' diversamente viene aggiornato.
   ''' </remarks>
   Sub AddItem(ByRef Item As Comando)
      'TimeStampCol per insert mettere in fondo perchè il campo è unsettable
      Dim SPDef As New SqlDBStoredProc("uspInsTPPosToolbarComando", "@TimeStampCol", "@IDComando")
      SPDef.ParamNames = New String() {"@Comando", "@Parametri", "@StileEsecuzione", "@TempoAttesa", "@Posizione", "@Descrizione",
                                      "@ToolTip", "@Icona", "@FLAttivo", "@FLAttendiTermine", "@FLOnlyAdmin", "@WaitMsg", "@TimeStampCol", "@IDComando"}
      SPDef.ParamValues = New Object() {Item.Casuale, Item.Parametri, Item.StileEsecuzione.ToString("D"), Item.TempoAttesa,
                                        Item.Posizione, Item.Descrizione, Item.ToolTip, Item.Icona, Item.FLAttivo,
                                        Item.FLAttendiTermine, Item.FLOnlyAdmin, Item.WaitMsg, Nothing, -1}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
      Item.ID = SPDef.IDFieldValue
      Item.TimeStamp = SPDef.TimeStampFieldValue
   End Sub
   ''' <summary>
   ''' Aggiorna un Comando.
   ''' </summary>
   ''' <param name="Item">Comando da aggiornare.</param>
   ''' <remarks>Se il Comando non esiste (ID=-1) viene ignorato.
   ''' </remarks>
   Sub UpdItem(ByRef Item As Comando)
      'TimeStampCol per update mettere in fondo perchè il campo è unsettable
      Dim SPDef As New SqlDBStoredProc("uspUpdTPPosToolbarComando", "@TimeStampCol")
      SPDef.ParamNames = New String() {"@IDComando", "@Comando", "@Parametri", "@StileEsecuzione", "@TempoAttesa", "@Posizione", "@Descrizione",
                                      "@ToolTip", "@Icona", "@FLAttivo", "@FLAttendiTermine", "@FLOnlyAdmin", "@WaitMsg", "@OriginalTimeStampCol", "@TimeStampCol"}
      SPDef.ParamValues = New Object() {Item.ID, Item.Casuale, Item.Parametri, Item.StileEsecuzione.ToString("D"), Item.TempoAttesa,
                                        Item.Posizione, Item.Descrizione, Item.ToolTip, Item.Icona, Item.FLAttivo,
                                        Item.FLAttendiTermine, Item.FLOnlyAdmin, Item.WaitMsg, Item.TimeStamp, Nothing}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
      Item.TimeStamp = SPDef.TimeStampFieldValue
   End Sub

   ''' <summary>
   ''' Cancella un Comando.
   ''' </summary>
   ''' <param name="Item">Comando da cancellare.</param>
   ''' <remarks>Se il Comando non esiste (ID=-1) viene ignorato.
   ''' </remarks>
   Sub DelItem(ByRef Item As Comando)
      Dim SPDef As New SqlDBStoredProc("uspDelTPPosToolbarComando")
      SPDef.ParamNames = New String() {"@IDComando", "@TimeStampCol"}
      SPDef.ParamValues = New Object() {Item.ID, Item.TimeStamp}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
   End Sub

   Public Const TableName As String = "TPPos_ToolbarComandi"
   Public Const ViewName As String = "viewTPPos_ToolbarComandi"
   Public Const TableField_ID As String = "IDComando"
   Public Const TableField_Comando As String = "Comando"
   Public Const TableField_Parametri As String = "Parametri"
   Public Const TableField_StileEsecuzione As String = "StileEsecuzione"
   Public Const TableField_TempoAttesa As String = "TempoAttesa"
   Public Const TableField_Posizione As String = "Posizione"
   Public Const TableField_Descrizione As String = "Descrizione"
   Public Const TableField_ToolTip As String = "ToolTip"
   Public Const TableField_Icona As String = "Icona"
   Public Const TableField_FLAttivo As String = "FLAttivo"
   Public Const TableField_FLAttendiTermine As String = "FLAttendiTermine"
   Public Const TableField_WaitMsg As String = "WaitMsg"
   Public Const TableField_FLOnlyAdmin As String = "FLOnlyAdmin"
   Public Const TableField_TimeStampCol As String = "TimeStampCol"
   Public Const TableField_DescrStileEsecuzione As String = "DescrStileEsecuzione"
   Public Const CaptionField_Comando As String = "Comando"
   Public Const CaptionField_Parametri As String = "Parametri"
   Public Const CaptionField_TempoAttesa As String = "Tempo" & vbCrLf & "Attesa"
   Public Const CaptionField_Descrizione As String = "Descrizione"
   Public Const CaptionField_FLAttivo As String = "Attivo"
   Public Const CaptionField_FLAttendiTermine As String = "Attendi" & vbCrLf & "Termine"
   Public Const CaptionField_DescrStileEsecuzione As String = "Stile Esecuzione"

   ''' <summary>
   ''' Recupera una lista di comandi.
   ''' </summary>
   ''' <param name="Fields">Nome dei campi da estrarre (NULL per tutti).</param>
   ''' <param name="Filter">Opzionale filtro da applicare per estrarre i Dati di interesse.</param>
   ''' <param name="Sort">Campi di ordinamento.</param>
   ''' <returns>Collezione di Comandi.</returns>
   Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
      Dim Cmd As String = "SELECT {0} FROM {1}"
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
      Return SQLSrv.GetDataTable(Cmd, _DBConn)
   End Function

   ''' <summary>
   ''' Sposta una voce sulla toolbar.
   ''' </summary>
   ''' <param name="PosizionePartenza">Posizione di partenza.</param>
   ''' <param name="PosizioneDestinazione">Posizione di destinazione.</param>
   Sub CambiaPosizione(ByVal PosizionePartenza As Byte, ByVal PosizioneDestinazione As Byte)
      Dim SPDef As New SqlDBStoredProc("uspTPPosToolbarComandoCambiaPosizione")
      SPDef.ParamNames = New String() {"@PosizionePartenza", "@PosizioneDestinazione"}
      SPDef.ParamValues = New Object() {PosizionePartenza, PosizioneDestinazione}
      Dim SQLSrv As New MSSqlServer
      SQLSrv.ExecStoredProcedure(SPDef, _DBConn)
   End Sub

   ''' <summary>
   ''' CheckItemResult.
   ''' </summary>
   Enum CheckItemResult
      OK = 0
      DescrizioneObbligatoria = 1
      ComandoObbligatorio = 2
   End Enum

   ''' <summary>
   ''' Valida un Comando.
   ''' </summary>
   ''' <param name="Item">Comando da validare.</param>
   ''' <returns>CheckItemResult.</returns>
   Function CheckItem(ByRef Item As Comando) As CheckItemResult
      If String.IsNullOrEmpty(Item.Descrizione) Then
         Return CheckItemResult.DescrizioneObbligatoria
      ElseIf String.IsNullOrEmpty(Item.Casuale) Then
         Return CheckItemResult.ComandoObbligatorio
      Else
         Return CheckItemResult.OK
      End If
   End Function
#End Region

#Region "Inizializzazione"
   Sub New(ByVal DBParams As DBParams)
      Dim SQLSrv As New MSSqlServer
      _DBConn = SQLSrv.OpenDBConn(DBParams)
   End Sub
#End Region

#Region "IDisposable Support"
   Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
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
