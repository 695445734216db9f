' Loads the Configurazioni table of a SQL Server database once, in the constructor, into an
' in-memory DataTable keyed by the pair CodTipo and Codice, and serves typed reads from that copy.
' Each setting is addressed by a TipoConf category plus an integer code taken from the constants
' grouped by category below, so the same code number recurs under different categories. Readers
' look up the cached row and interpret one of three columns: the text column Valore, the numeric
' column ValoreNum, or the ValoreBinary column, which is decrypted at load time. Writers go
' through UpdItem, which updates or inserts the database row first and then mirrors the change in
' the cache. The connection opened by the constructor stays open, is shared by every query until
' Dispose, and must be released by disposing the instance.
Imports Sydadex.DB.SqlServer

Public Class Configurazioni : Implements IDisposable

   'DICHIARAZIONE VARIABILI LOCALI
   Private _MSSQLServer As New MSSqlServer
   ''' <summary>
   ''' Opened in the constructor and used by ItemList, by the UPDATE in UpdItem and by its
   ''' parameterized INSERT; it is kept open for the life of the instance and released in Dispose.
   ''' </summary>
   Private _DBConn As SqlClient.SqlConnection = Nothing
   ''' <summary>
   ''' Snapshot of the table's rows keyed by CodTipo and Codice. Every GetVal method reads it, and
   ''' UpdItem keeps it in step after each write; it is Nothing after Dispose.
   ''' </summary>
   Private _dtConfigurazioni As DataTable = Nothing

   ''' <summary>
   ''' The numeric value, not the name, is what is stored in the CodTipo column and used as the
   ''' lookup key. Gaps such as 2 or 6 to 19 are unassigned values, and renumbering a member would
   ''' detach every stored row of that category.
   ''' </summary>
   Public Enum TipoConf As Integer
      Generiche = 0
      Sicurezza = 1
      ImportExport = 3
      CruscottoVend = 4
      Consolidati = 5
      Fornitori = 20
      ClientiFatt = 21
      Articoli = 40
      ArtEtichette = 41
      ArtGiacenzePV = 42
      ArtFornitore = 45
      ArtTabacchi = 49
      CodArtCassa = 50
      CodArtBilancia = 51
      Offerte = 55
      HoReCa = 60
      Fidelity = 70
      OrdiniForn = 80
      DocAcq = 81
      Inventario = 82
      TrasfMerci = 83
      DocProd = 84
      DocVend = 85
      OrdiniCliente = 86
      WSInfoGest = 1000
      TPTouch = 9000
      TPTouch2 = 9001
      ServerCMD = 9002
      PortaleWEB = 9003
   End Enum

   ''' <summary>
   ''' Mirrors one table row with all its columns, including Descrizione, DescrEstesa and TimeStamp,
   ''' which are columns the cache does not load.
   ''' </summary>
   Public Structure Configurazione
      Public CodTipo As TipoConf
      Public Codice As Integer
      Public Descrizione As String
      Public DescrEstesa As String
      Public Valore As String
      Public ValoreNum As Long
      Public ValoreBinary As String
      Public TimeStamp As Object
      ''' <summary>
      ''' Resets every field. Codice -1 lies outside the non-negative codes defined below, and
      ''' CodTipo goes to Sicurezza rather than to the zero value Generiche.
      ''' </summary>
      Public Sub SetDefault()
         Me.CodTipo = TipoConf.Sicurezza
         Me.Codice = -1
         Me.Descrizione = String.Empty
         Me.ValoreBinary = String.Empty
         Me.DescrEstesa = String.Empty
         Me.Valore = String.Empty
         Me.ValoreNum = 0
         Me.TimeStamp = Nothing
      End Sub
   End Structure

   ''' <summary>
   ''' Builds a SELECT over TableName and runs it on the shared connection; a null or empty Fields
   ''' array selects every column. Filter and Sort are appended verbatim after WHERE and ORDER BY,
   ''' so they must be SQL fragments written against the real column names. E.g. Fields
   ''' {"CodTipo","Codice"} with Filter "CodTipo = 40" gives SELECT CodTipo,Codice FROM
   ''' Configurazioni WHERE CodTipo = 40.
   ''' </summary>
   Public Function ItemList(Optional ByVal Fields As String() = Nothing, _
                            Optional ByVal Filter As String = Nothing, _
                            Optional ByVal Sort As String = Nothing) As DataTable
      Dim cmd As String = String.Format("SELECT {0} FROM {1}", _
                                        If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)), _
                                        TableName)
      If Not String.IsNullOrEmpty(Filter) Then cmd &= " WHERE " & Filter
      If Not String.IsNullOrEmpty(Sort) Then cmd &= " ORDER BY " & Sort
      ' The two key column names go to GetDataTable along with the query. The Rows.Find calls in
      ' the readers and in UpdItem need the cached table to have a primary key on exactly these
      ' two columns, in this order.
      ItemList = _MSSQLServer.GetDataTable(cmd, _DBConn, {Configurazioni.TableField_CodTipo, Configurazioni.TableField_Codice}, 360, Nothing)
   End Function

   ''' <summary>
   ''' Reads ValoreNum from the cached row, or returns 0 when the pair has no row, so a missing
   ''' setting and a stored zero look the same. The key passes CodTipo as its decimal string:
   ''' TipoConf.Articoli with Codice 10 searches for {"40", 10}, and Find converts each key value to
   ''' its column's type. DirectCast needs the cell to hold a boxed Long, so a NULL ValoreNum
   ''' (DBNull) or a column of another numeric type throws InvalidCastException.
   ''' </summary>
   Public Function GetValInt64(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As Long
      Dim dtRow As DataRow = _dtConfigurazioni.Rows.Find(New Object() {CodTipo.ToString("D"), Codice})
      If dtRow IsNot Nothing Then
         GetValInt64 = DirectCast(dtRow(TableField_ValoreNum), Long)
      Else
         GetValInt64 = 0
      End If
   End Function
   ''' <summary>
   ''' Narrows the Int64 result by implicit conversion. Under the default overflow checking, a
   ''' stored value outside the Integer range throws OverflowException instead of wrapping.
   ''' </summary>
   Public Function GetValInt32(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As Integer
      GetValInt32 = GetValInt64(CodTipo, Codice)
   End Function
   ''' <summary>
   ''' Same narrowing as GetValInt32, but into the Int16 range -32768 to 32767, so a stored 40000
   ''' throws OverflowException under default checking.
   ''' </summary>
   Public Function GetValInt16(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As Int16
      GetValInt16 = GetValInt64(CodTipo, Codice)
   End Function
   ''' <summary>
   ''' Byte covers only 0 to 255, so negative values such as -1 also fail the conversion, as well as
   ''' values above 255.
   ''' </summary>
   Public Function GetValByte(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As Byte
      GetValByte = GetValInt64(CodTipo, Codice)
   End Function
   ''' <summary>
   ''' Returns the cached Valore with surrounding whitespace trimmed, or an empty string when no row
   ''' exists. A NULL Valore also ends up empty, because DBNull.ToString returns an empty string.
   ''' </summary>
   Public Function GetValString(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As String
      Dim dtRow As DataRow = _dtConfigurazioni.Rows.Find(New Object() {CodTipo.ToString("D"), Codice})
      If dtRow IsNot Nothing Then
         GetValString = dtRow(TableField_Valore).ToString.Trim
      Else
         GetValString = String.Empty
      End If
   End Function
   ''' <summary>
   ''' Splits the text on '|' without trimming the pieces. An empty or missing value gives a
   ''' one-element array holding an empty string, not an empty array, and "A|B|" gives {"A","B",""}.
   ''' </summary>
   Public Function GetValArrayString(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As String()
      GetValArrayString = GetValString(CodTipo, Codice).Split("|"c)
   End Function
   ''' <summary>
   ''' Uses the same '|' format as GetValArrayString but parses each piece as an Integer, skipping
   ''' empty pieces. So "3||7|" yields {3, 7} and a missing setting yields an empty collection.
   ''' Integer.Parse uses the current culture, tolerates surrounding spaces, and throws
   ''' FormatException on a piece such as "x".
   ''' </summary>
   Public Function GetValCollectionInteger(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As ObjectModel.Collection(Of Integer)
      Dim sDati As String() = GetValString(CodTipo, Codice).Split("|"c)
      GetValCollectionInteger = New ObjectModel.Collection(Of Integer)
      For Each sItem As String In sDati
         If Not String.IsNullOrEmpty(sItem) Then GetValCollectionInteger.Add(Integer.Parse(sItem))
      Next
   End Function
   ''' <summary>
   ''' Expects ValoreNum to hold an eight-digit number in yyyyMMdd form and parses its decimal text
   ''' with the invariant culture. A missing row yields 0, whose text "0" does not match the
   ''' pattern, so ParseExact throws FormatException. The same happens for a seven-digit number or
   ''' for digits that do not form a real calendar day.
   ''' </summary>
   Public Function GetValDate(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As DateTime
      GetValDate = Date.ParseExact(GetValInt64(CodTipo, Codice).ToString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
   End Function
   ''' <summary>
   ''' Only a ValoreNum of exactly 1 counts as true, so 2 or -1 read as false. Default applies only
   ''' when the row is missing, not when the stored value is 0. UpdBool writes 1 and 0 to match this
   ''' rule.
   ''' </summary>
   Public Function GetValBoolean(ByVal CodTipo As TipoConf, ByVal Codice As Integer, Optional ByVal [Default] As Boolean = False) As Boolean
      Dim dtRow As DataRow = _dtConfigurazioni.Rows.Find(New Object() {CodTipo.ToString("D"), Codice})
      If dtRow IsNot Nothing Then
         GetValBoolean = DirectCast(dtRow(TableField_ValoreNum), Long).Equals(1L)
      Else
         GetValBoolean = [Default]
      End If
   End Function
   ''' <summary>
   ''' Treats ValoreNum as a fixed-point number with Decimals implied decimal places: 1250 with the
   ''' default 2 becomes 1250 / 100 = 12.5, and with 3 it becomes 1.25. Because 10 ^ Decimals is a
   ''' Double, the division is done in Double and only then converted to Decimal. A missing row
   ''' gives 0.
   ''' </summary>
   Public Function GetValDecimal(ByVal CodTipo As TipoConf, ByVal Codice As Integer, Optional ByVal Decimals As Byte = 2) As Decimal
      GetValDecimal = GetValInt64(CodTipo, Codice) / (10 ^ Decimals)
   End Function
   ''' <summary>
   ''' Returns ValoreBinary as the constructor loaded it, already decrypted to text on the server
   ''' (or an empty string where decryption yielded NULL), then trimmed; no decryption happens here.
   ''' </summary>
   Public Function GetValBinary(ByVal CodTipo As TipoConf, ByVal Codice As Integer) As String
      Dim dtRow As DataRow = _dtConfigurazioni.Rows.Find(New Object() {CodTipo.ToString("D"), Codice})
      If dtRow IsNot Nothing Then
         GetValBinary = dtRow(TableField_ValoreBinary).ToString.Trim
      Else
         GetValBinary = String.Empty
      End If
   End Function
   ''' <summary>
   ''' Writes Valore and ValoreNum for one setting; ValoreBinary is never changed by this method.
   ''' The UPDATE text is built with String.Format: single quotes in Valore are doubled so the value
   ''' stays one SQL string literal, a null Valore is written as an empty string, and {6:D} writes
   ''' CodTipo as its number, e.g. TipoConf.DocVend as 85.
   ''' </summary>
   Public Sub UpdItem(ByVal CodTipo As TipoConf, ByVal Codice As Integer, _
                      ByVal Valore As String, ByVal ValoreNum As Long)
      'UPDATE DATABASE TABLE
      Dim cmd As String = String.Format("UPDATE {0} SET {1} = '{2}', {3} = {4} " & _
                                        "WHERE {5} = {6:D} AND {7} = {8}", _
                                        TableName, _
                                        TableField_Valore, If(Valore, String.Empty).Replace("'", "''"), _
                                        TableField_ValoreNum, ValoreNum, _
                                        TableField_CodTipo, CodTipo, _
                                        TableField_Codice, Codice)
      ' The database is written before the cache. If ExecuteNonQuery throws, the in-memory row
      ' keeps its old values and the two stay in step.
      ' A setting with no row yet is inserted, so the value is saved either way.
      If _MSSQLServer.ExecuteNonQuery(cmd, _DBConn, 30) = 0 Then
         ' Reached only when the UPDATE matched no row. The INSERT fills just the two key columns,
         ' Valore and ValoreNum, leaving the other columns unspecified. Here the values travel as
         ' parameters, with CodTipo converted to its Integer value.
         Using SqlCmd As New SqlClient.SqlCommand(String.Format("INSERT INTO {0} ({1}, {2}, {3}, {4}) VALUES (@CodTipo, @Codice, @Valore, @ValoreNum)", _
                                                                TableName, TableField_CodTipo, TableField_Codice, TableField_Valore, TableField_ValoreNum), _DBConn)
            SqlCmd.Parameters.AddWithValue("@CodTipo", CInt(CodTipo))
            SqlCmd.Parameters.AddWithValue("@Codice", Codice)
            SqlCmd.Parameters.AddWithValue("@Valore", If(Valore, String.Empty))
            SqlCmd.Parameters.AddWithValue("@ValoreNum", ValoreNum)
            SqlCmd.ExecuteNonQuery()
         End Using
      End If
      'UPDATE LOCAL DATATABLE
      Dim dtRow As DataRow = _dtConfigurazioni.Rows.Find(New Object() {CodTipo.ToString("D"), Codice})
      ' A setting with no cached row gets one. Rows.Add fills values by column position, so the
      ' two values land in CodTipo and Codice because the constructor lists those columns first.
      ' The remaining columns stay DBNull until set below; ValoreBinary stays DBNull, so
      ' GetValBinary then returns an empty string for it.
      If dtRow Is Nothing Then dtRow = _dtConfigurazioni.Rows.Add(CodTipo.ToString("D"), Codice)
      ' BeginEdit and EndEdit group both assignments into one row edit, so change events are
      ' raised once, after both columns hold their new values. The cached Valore is stored as
      ' passed, without trimming; only UpdStr trims before calling.
      dtRow.BeginEdit()
      dtRow(TableField_Valore) = Valore
      dtRow(TableField_ValoreNum) = ValoreNum
      dtRow.EndEdit()
   End Sub
   ''' <summary>
   ''' Stores true as ValoreNum 1 and false as 0, which matches GetValBoolean's rule that only 1
   ''' reads as true. Valore is cleared.
   ''' </summary>
   Public Sub UpdBool(ByVal CodTipo As TipoConf, ByVal Codice As Integer, Valore As Boolean)
      UpdItem(CodTipo, Codice, String.Empty, If(Valore, 1, 0))
   End Sub
   ''' <summary>
   ''' Trims the text before storing and resets ValoreNum to 0, so GetValInt64 on the same setting
   ''' then returns 0. Valore must not be Nothing: Trim on it throws NullReferenceException before
   ''' anything is written.
   ''' </summary>
   Public Sub UpdStr(ByVal CodTipo As TipoConf, ByVal Codice As Integer, Valore As String)
      UpdItem(CodTipo, Codice, Valore.Trim, 0)
   End Sub
   ''' <summary>
   ''' Stores the number and clears Valore, so GetValString on the same setting then returns an
   ''' empty string.
   ''' </summary>
   Public Sub UpdNum(ByVal CodTipo As TipoConf, ByVal Codice As Integer, Valore As Long)
      UpdItem(CodTipo, Codice, String.Empty, Valore)
   End Sub
   ''' <summary>
   ''' Opens the connection the instance keeps for its lifetime and fills the cache with every row
   ''' of the table. The fifth column decrypts ValoreBinary on the server with DecryptByPassPhrase,
   ''' casts the result to VARCHAR(MAX) and turns NULL into an empty string. It is aliased back to
   ''' the name ValoreBinary so GetValBinary can read it by that name.
   ''' </summary>
   Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
      _DBConn = _MSSQLServer.OpenDBConn(DBParams, 400, 120)
      Dim Fields As String() = {TableField_CodTipo, _
                                TableField_Codice, _
                                TableField_Valore, _
                                TableField_ValoreNum, _
                                String.Format("ISNULL(CAST(DecryptByPassPhrase('<PASSPHRASE>', {0}) AS VARCHAR(MAX)), '') AS {1}", _
                                              TableField_ValoreBinary, TableField_ValoreBinary)}
      ' Only these five columns are cached. Descrizione, DescrEstesa and TimeStampCol are never
      ' loaded, so reading them from _dtConfigurazioni would fail.
      ' If the load fails, the connection is closed here, since no caller gets an instance to dispose.
      Try
         ' With no filter or sort, every row is loaded. All later reads come from this snapshot,
         ' so rows changed in the database by other code are not seen until a new instance is
         ' built.
         _dtConfigurazioni = ItemList(Fields, Nothing, Nothing)
      Catch
         _DBConn.Dispose()
         ' Throw without an argument rethrows the original exception with its stack trace intact.
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' These table and column names are used both when building SQL text and when indexing cached
   ''' rows. A renamed database column needs the matching constant changed here, or lookups by name
   ''' fail at run time.
   ''' </summary>
   Public Const TableName As String = "Configurazioni"
   Public Const TableField_CodTipo As String = "CodTipo"
   Public Const TableField_Codice As String = "Codice"
   Public Const TableField_Descrizione As String = "Descrizione"
   Public Const TableField_DescrEstesa As String = "DescrEstesa"
   Public Const TableField_Valore As String = "Valore"
   Public Const TableField_ValoreNum As String = "ValoreNum"
   Public Const TableField_ValoreBinary As String = "ValoreBinary"
   Public Const TableField_TimeStampCol As String = "TimeStampCol"

#Region " Configurazioni.Sicurezza "
   ''' <summary>
   ''' Each region below groups the Codice values of one TipoConf category, and a setting is
   ''' addressed by the pair. E.g. GetValBoolean(TipoConf.Fornitori, Fornitori_EnableAutoGenCod)
   ''' looks up key {"20", 1}. Numbers repeat across categories, and each constant carries no type,
   ''' so the calling code decides which getter reads it.
   ''' </summary>
   Public Const Sicurezza_StringID As Integer = 1
#End Region

#Region " Configurazioni.Generiche "
   ''' <summary>
   ''' Generiche codes start at 0 and skip 7.
   ''' </summary>
   Public Const Generiche_Versione As Integer = 0
   Public Const Generiche_CodInstallazione As Integer = 1
   Public Const Generiche_CodLocalizzazione As Integer = 2
   Public Const Generiche_SMTPServer As Integer = 3
   Public Const Generiche_SMTPServerPort As Integer = 4
   Public Const Generiche_SMTPServerUserName As Integer = 5
   Public Const Generiche_SMTPServerUserPwd As Integer = 6
   Public Const Generiche_SydadexWebServiceURL As Integer = 8
   Public Const Generiche_SydadexWebServiceUserName As Integer = 9
   Public Const Generiche_SydadexWebServiceUserPwd As Integer = 10
   Public Const Generiche_PathBackupDB As Integer = 11
   Public Const Generiche_GGBackupDBRetention As Integer = 12
   Public Const Generiche_CodiceInstallazione As Integer = 13
   Public Const Generiche_DocVendEnableWebService As Integer = 14
   Public Const Generiche_FidelityEnableWebService As Integer = 15
#End Region

#Region " Configurazioni.Consolidati "
   Public Const Consolidati_EnableMovimentazioneArt As Integer = 1
   Public Const Consolidati_EnableInfoCtrlIncassi As Integer = 2
#End Region

#Region " Configurazioni.ImportExport "
   ''' <summary>
   ''' Several codes in this category come in runs of three: a command, its timeout and its
   ''' parameters. E.g. CMDScaricoTerm is 3, its Timeout is 4 and its Params is 5, and the later CMD
   ''' entries follow the same pattern.
   ''' </summary>
   Public Const ImportExport_RootPathFile As Integer = 1
   Public Const ImportExport_PathTPPos_Imports As Integer = 2
   Public Const ImportExport_CMDScaricoTerm As Integer = 3
   Public Const ImportExport_CMDScaricoTermTimeout As Integer = 4
   Public Const ImportExport_CMDScaricoTermParams As Integer = 5
   Public Const ImportExport_TPTermEnableInterface As Integer = 6
   Public Const ImportExport_TermDocAcqFullFileName As Integer = 7
   Public Const ImportExport_TermEtichetteFullFileName As Integer = 8
   Public Const ImportExport_CMDScontriniRealTime As Integer = 9
   Public Const ImportExport_CMDScontriniRealTimeTimeout As Integer = 10
   Public Const ImportExport_CMDScontriniRealTimeParams As Integer = 11
   Public Const ImportExport_CMDPostImportScontrini As Integer = 12
   Public Const ImportExport_CMDPostImportScontriniTimeout As Integer = 13
   Public Const ImportExport_CMDPostImportScontriniParams As Integer = 14
   Public Const ImportExport_CMDPostImportTPDocPV As Integer = 15
   Public Const ImportExport_CMDPostImportTPDocPVTimeout As Integer = 16
   Public Const ImportExport_CMDPostImportTPDocPVParams As Integer = 17
   Public Const ImportExport_TermInventarioFullFileName As Integer = 18
   Public Const ImportExport_PathFileDC As Integer = 19
   Public Const ImportExport_PathFileDCRealTime As Integer = 20
   Public Const ImportExport_TermOrdineFornFullFileName As Integer = 21
   Public Const ImportExport_ContabilitaTipo As Integer = 22
   Public Const ImportExport_TermVarPrzFullFileName As Integer = 23
   Public Const ImportExport_ExportDocVendGGEODRestore As Integer = 24
   Public Const ImportExport_ExportDocAcqGGEODRestore As Integer = 25
   Public Const ImportExport_ExportScontriniGGEODRestore As Integer = 26
   Public Const ImportExport_TPTermCreaArtNonTrovati As Integer = 27
   Public Const ImportExport_PathFileFlussi As Integer = 28
   Public Const ImportExport_FlussiCedi_CodTipo As Integer = 29
   Public Const ImportExport_FlussiCeDi_Path As Integer = 30
   Public Const ImportExport_FlussiCeDi_GGUltimaVendArtEtichette As Integer = 31
   Public Const ImportExport_ECommCodTipo As Integer = 32
   Public Const ImportExport_ECommIDPV As Integer = 33
   Public Const ImportExport_ECommIDClienteFatt As Integer = 34
   Public Const ImportExport_FlussiCeDi_UsaDescrArt As Integer = 35
   Public Const ImportExport_FlussiCedi_UsaRepCassa As Integer = 36
   Public Const ImportExport_FlussiCeDi_UsaAlberoMerc As Integer = 37
   Public Const ImportExport_FlussiCeDi_UsaPrzVendCons As Integer = 38
   Public Const ImportExport_FlussiCeDi_SpostaCodiciCassa As Integer = 39
   Public Const ImportExport_TermDocVendFullFileName As Integer = 40
   Public Const ImportExport_TermDocTrasfMerciFullFileName As Integer = 41
   Public Const ImportExport_DocResetFLEsportato As Integer = 42
   Public Const ImportExport_FlussiCeDi_PLUBilImportEnabled As Integer = 43
   Public Const ImportExport_FlussiCeDi_PLUBilIngredientiImportEnabled As Integer = 44
   Public Const ImportExport_FlussiCeDi_PLUBilBanchi As Integer = 45
   Public Const ImportExport_FlussiCeDi_PLUBilBanchiConv As Integer = 46
   Public Const ImportExport_FlussiCeDi_PLUBilCodCassaPrefix As Integer = 47
   Public Const ImportExport_HoReCa_CodTipoSoftware As Integer = 48
   Public Const ImportExport_HoReCa_ParamImport As Integer = 49
   Public Const ImportExport_RepartiEsclusiFlussiCentralizzazione As Integer = 50
   Public Const ImportExport_TPOrdiniIDPVRiferimento As Integer = 51
   Public Const ImportExport_CodTipoLibroIngredienti As Integer = 52
   Public Const ImportExport_ConfigurazioniLibroIngredienti As Integer = 53
   Public Const ImportExport_ECommCodiceStore As Integer = 54
   Public Const ImportExport_HoReCa_ParamImportPreconti As Integer = 55
   Public Const ImportExport_FatturaPA_ProgressivoInvio As Integer = 56
   Public Const ImportExport_FatturaPA_CodTemplateNomeFileExport As Integer = 57
   Public Const ImportExport_FatturaPA_PathNotifiche As Integer = 58
   Public Const ImportExport_FatturaPA_PathBackup As Integer = 59
   Public Const ImportExport_FatturaPA_PathTrasmissioni As Integer = 60
   Public Const ImportExport_FatturaPA_PathRicezioni As Integer = 61
   Public Const ImportExport_FatturaPA_SoggettoEmittente_IDPaese As Integer = 62
   Public Const ImportExport_FatturaPA_SoggettoEmittente_IDCodice As Integer = 63
   Public Const ImportExport_FatturaPA_SoggettoEmittente_CodiceFiscale As Integer = 64
   Public Const ImportExport_FatturaPA_SoggettoEmittente_Denominazione As Integer = 65
   Public Const ImportExport_ImprtArtExcel_Avanzato As Integer = 66
   Public Const ImportExport_IDNF As Integer = 67
   Public Const ImportExport_TPTermIndirizziIP As Integer = 68
   Public Const ImportExport_DocVendResetFLEsportaInfoFatturaPA As Integer = 69
   Public Const ImportExport_Corrispettivi_PathExport As Integer = 70
   Public Const ImportExport_Corrispettivi_Progressivo As Integer = 71
   Public Const ImportExport_ImportaScontriniNF As Integer = 72
   Public Const ImportExport_FlussiCeDi_PLUBilAddCodBanco As Integer = 73
   Public Const ImportExport_TPDoc_DocAcqTestateDaVerificare As Integer = 74
   Public Const ImportExport_SovrascriviDocAcqVerificati As Integer = 75
   Public Const ImportExport_FlussiCeDi_PLUBilLenght As Integer = 76
#End Region

#Region " Configurazioni.CruscottoVend "
   ''' <summary>
   ''' The region labels give the TipoConf member each group pairs with, e.g.
   ''' TipoConf.CruscottoVend, value 4, here.
   ''' </summary>
   Public Const CruscottoVend_CodTipoReparto As Integer = 1
#End Region

#Region " Configurazioni.Fornitori "
   Public Const Fornitori_EnableAutoGenCod As Integer = 1
   Public Const Fornitori_AutoGenCodPrefix As Integer = 2
#End Region

#Region " Configurazioni.ClientiFatt "
   Public Const ClientiFatt_EnableAutoGenCod As Integer = 1
   Public Const ClientiFatt_AutoGenCodPrefix As Integer = 2
#End Region

#Region " Configurazioni.Articoli "
   Public Const Articoli_CodAutoGenCod As Integer = 1
   Public Const Articoli_EnableAlternativePrices As Integer = 2
   Public Const Articoli_CodTipoValorizzazioneGiacenzaMagazzino As Integer = 3
   Public Const Articoli_EnableFastIns As Integer = 4
   Public Const Articoli_CambioPrzAqRicalcolaPrzVend As Integer = 5
   Public Const Articoli_PropagaPrzVendClusterDefault As Integer = 6
   Public Const Articoli_ElencoShowCodiciCassa As Integer = 7
   Public Const Articoli_ElencoShowPrezziVendCluster As Integer = 8
   Public Const Articoli_CodOrdinamentoElenco As Integer = 9
   Public Const Articoli_ElencoMaxPageRows As Integer = 10
   Public Const Articoli_AutoGenCodCentralizzazione As Integer = 11
   Public Const Articoli_AutoGenCodCentralizzazionePrefix As Integer = 12
   Public Const Articoli_ElencoShowDatiMagazzino As Integer = 13
   Public Const Articoli_FastInsCreaPrezzoListino As Integer = 14
   Public Const Articoli_CategoriaRequired As Integer = 15
   ''' <summary>
   ''' Code 16 is not assigned in this category.
   ''' </summary>
   Public Const Articoli_GestPrezziVendArtRicalcolaPrezziVendArt As Integer = 17
   Public Const Articoli_GestPrezziVendArtCodOrdinamento As Integer = 18
   Public Const Articoli_GestPrezziVendArtCodTipoPrezzoAcq As Integer = 19
   Public Const Articoli_ElencoShowInfoDiBaVend As Integer = 20
   Public Const Articoli_GestPrezziVendArtPropagaPrezziVenditaTraCluster As Integer = 21
#End Region

#Region " Configurazioni.ArticoliEtichette "
   ''' <summary>
   ''' Codes 12 to 16, 17 to 21 and 22 to 26 form three parallel runs indexed 1 to 5. Entry n of
   ''' each run is therefore at 11 + n, 16 + n and 21 + n; for n = 3 those are 14, 19 and 24.
   ''' </summary>
   Public Const ArticoliEtichette_TermCodTipoFile As Integer = 1
   Public Const ArticoliEtichette_TermTracciatoCodCassaStart As Integer = 2
   Public Const ArticoliEtichette_TermTracciatoCodCassaLenght As Integer = 3
   Public Const ArticoliEtichette_TermTracciatoCodArtFornStart As Integer = 4
   Public Const ArticoliEtichette_TermTracciatoCodArtFornLenght As Integer = 5
   Public Const ArticoliEtichette_TermTracciatoQtaStart As Integer = 6
   Public Const ArticoliEtichette_TermTracciatoQtaLenght As Integer = 7
   Public Const ArticoliEtichette_EnableGenCodArtFornBarcode As Integer = 8
   Public Const ArticoliEtichette_PrefissoCodArtFornBarcode As Integer = 9
   Public Const ArticoliEtichette_GridInfoEtiProdCaptionColInfo1 As Integer = 10
   Public Const ArticoliEtichette_GridInfoEtiProdCaptionColInfo2 As Integer = 11
   Public Const ArticoliEtichette_GridInfoEtiProdCodInfoTipo1 As Integer = 12
   Public Const ArticoliEtichette_GridInfoEtiProdCodInfoTipo2 As Integer = 13
   Public Const ArticoliEtichette_GridInfoEtiProdCodInfoTipo3 As Integer = 14
   Public Const ArticoliEtichette_GridInfoEtiProdCodInfoTipo4 As Integer = 15
   Public Const ArticoliEtichette_GridInfoEtiProdCodInfoTipo5 As Integer = 16
   Public Const ArticoliEtichette_GridInfoEtiProdDescrInfoTipo1 As Integer = 17
   Public Const ArticoliEtichette_GridInfoEtiProdDescrInfoTipo2 As Integer = 18
   Public Const ArticoliEtichette_GridInfoEtiProdDescrInfoTipo3 As Integer = 19
   Public Const ArticoliEtichette_GridInfoEtiProdDescrInfoTipo4 As Integer = 20
   Public Const ArticoliEtichette_GridInfoEtiProdDescrInfoTipo5 As Integer = 21
   Public Const ArticoliEtichette_GridInfoEtiProdPathIconaInfoTipo1 As Integer = 22
   Public Const ArticoliEtichette_GridInfoEtiProdPathIconaInfoTipo2 As Integer = 23
   Public Const ArticoliEtichette_GridInfoEtiProdPathIconaInfoTipo3 As Integer = 24
   Public Const ArticoliEtichette_GridInfoEtiProdPathIconaInfoTipo4 As Integer = 25
   Public Const ArticoliEtichette_GridInfoEtiProdPathIconaInfoTipo5 As Integer = 26
#End Region

#Region " Configurazioni.ArtGiacenzePV "
   Public Const ArtGiacenzePV_IDsPVSel As Integer = 1
   Public Const ArtGiacenzePV_CodOrdinamentoElenco As Integer = 2
   Public Const ArtGiacenzePV_ElencoMaxPageRows As Integer = 3
   Public Const ArtGiacenzePV_RefreshTimerInterval As Integer = 4
#End Region

#Region " Configurazioni.ArtFornitore "
   Public Const ArtFornitore_ValorizzaPrzAcqPrezziVendCluster As Integer = 1
   Public Const ArtFornitore_ValorizzaPrzVendPrezziVendCluster As Integer = 2
#End Region

#Region " Configurazioni.ArticoliTabacchi "
   Public Const ArticoliTabacchi_PercentualeAgio As Integer = 1
   Public Const ArticoliTabacchi_CodificaIniziale As Integer = 2
   Public Const ArticoliTabacchi_DataUltimaAnagImp As Integer = 3
   Public Const ArticoliTabacchi_TipoAnagImport As Integer = 4
   Public Const ArticoliTabacchi_UsaDescrArt As Integer = 5
   Public Const ArticoliTabacchi_UsaMerceologico As Integer = 6
   Public Const ArticoliTabacchi_UsaRepHoReCa As Integer = 7
   Public Const ArticoliTabacchi_AssociaForn As Integer = 8
#End Region

#Region " Configurazioni.CodArtCassa "
   ''' <summary>
   ''' These constants carry the prefix CodiciCassa while the region label and the enum member are
   ''' CodArtCassa, value 50. The next group likewise uses CodiciBilancia with CodArtBilancia, value
   ''' 51.
   ''' </summary>
   Public Const CodiciCassa_EnableAutoGenCod As Integer = 1
   Public Const CodiciCassa_AutoGenCodPrefix As Integer = 2
   Public Const CodiciCassa_AutoGenCodLen As Integer = 3
#End Region

#Region " Configurazioni.CodArtBilancia "
   Public Const CodiciBilancia_AutoGenCodPrefix As Integer = 1
   Public Const CodiciBilancia_AutoGenCodLen As Integer = 2
#End Region

#Region " Configurazioni.Offerte "
   Public Const Offerte_EnableAutoGenCod As Integer = 1
   Public Const Offerte_AutoGenCodPrefix As Integer = 2
#End Region

#Region " Configurazioni.HoReCa "
   Public Const HoReCa_Reparti_EnableAutoGenCod As Integer = 1
   Public Const HoReCa_Varianti_CodArtCassaVendite As Integer = 2
#End Region

#Region " Configurazioni.Fidelity "
   Public Const Fidelity_TessereNonDomiciliate As Integer = 1
   Public Const Fidelity_ClienteEMailObbligatoria As Integer = 2
   Public Const Fidelity_ClienteEMailUnivoca As Integer = 3
   Public Const Fidelity_ClienteNumTelMobileObbligatorio As Integer = 4
   Public Const Fidelity_ClienteNumTelMobileUnivoco As Integer = 5
#End Region

#Region " Configurazioni.OrdiniForn "
   Public Const OrdiniForn_OrderResendPwd As Integer = 1
   Public Const OrdiniForn_CatalogoSoloArtOrdinabili As Integer = 2
   Public Const OrdiniForn_QtaMaxRiga As Integer = 3
   Public Const OrdiniForn_ImportoMinimo As Integer = 4
   Public Const OrdiniForn_TrasmArtNonOrdinabili As Integer = 5
   Public Const OrdiniForn_CodTipoValorizzazione As Integer = 6
   Public Const OrdiniForn_TrasmSort As Integer = 7
   Public Const OrdiniForn_TermTracciatoCodCassaStart As Integer = 8
   Public Const OrdiniForn_TermTracciatoCodCassaLenght As Integer = 9
   Public Const OrdiniForn_TermTracciatoCodArtFornStart As Integer = 10
   Public Const OrdiniForn_TermTracciatoCodArtFornLenght As Integer = 11
   Public Const OrdiniForn_TermTracciatoQtaStart As Integer = 12
   Public Const OrdiniForn_TermTracciatoQtaLenght As Integer = 13
   Public Const OrdiniForn_TermCodTipoFile As Integer = 14
#End Region

#Region " Configurazioni.DocAcq "
   Public Const DocAcq_GestPrezziVendArtRicalcolaPrezziVendArt As Integer = 1
   Public Const DocAcq_GestPrezziVendArtCodOrdinamento As Integer = 2
   Public Const DocAcq_TermTracciatoCodCassaStart As Integer = 3
   Public Const DocAcq_TermTracciatoCodCassaLenght As Integer = 4
   Public Const DocAcq_TermTracciatoCodArtFornStart As Integer = 5
   Public Const DocAcq_TermTracciatoCodArtFornLenght As Integer = 6
   Public Const DocAcq_TermTracciatoQtaStart As Integer = 7
   Public Const DocAcq_TermTracciatoQtaLenght As Integer = 8
   Public Const DocAcq_GestPrezziVendArtEnabled As Integer = 9
   Public Const DocAcq_GestPrezziVendArtVisualizzaTuttiArticoli As Integer = 10
   Public Const DocAcq_TermCodTipoFile As Integer = 11
   Public Const DocAcq_CodTipoValorizzazione As Integer = 12
   Public Const DocAcq_CercaCodCassaFallitoInsArt As Integer = 13
   Public Const DocAcq_NotaCreditoMovimentaMag As Integer = 14
   Public Const DocAcq_AbilitaCaricoConfezionamento As Integer = 15
   Public Const DocAcq_LayoutEtichettaConfezionamento As Integer = 16
   Public Const DocAcq_NumEtichetteConfezionamento As Integer = 17
   Public Const DocAcq_StampanteEtichetteConfezionamento As Integer = 18
   Public Const DocAcq_GestPrezziVendPropagaPrezziVenditaTraCluster As Integer = 19
#End Region

#Region " Configurazioni.Inventario "
   Public Const Inventario_TermCodTipoFile As Integer = 1
   Public Const Inventario_TermTracciatoCodCassaStart As Integer = 2
   Public Const Inventario_TermTracciatoCodCassaLenght As Integer = 3
   Public Const Inventario_TermTracciatoCodArtFornStart As Integer = 4
   Public Const Inventario_TermTracciatoCodArtFornLenght As Integer = 5
   Public Const Inventario_TermTracciatoQtaStart As Integer = 6
   Public Const Inventario_TermTracciatoQtaLenght As Integer = 7
#End Region

#Region " Configurazioni.TrasfMerci "
   Public Const TrasfMerci_EnableNewRowComplexCode As Integer = 1
   Public Const TrasfMerci_NewRowComplexCodeCodCassaStart As Integer = 2
   Public Const TrasfMerci_NewRowComplexCodeCodCassaLenght As Integer = 3
   Public Const TrasfMerci_NewRowComplexCodeQtaStart As Integer = 4
   Public Const TrasfMerci_NewRowComplexCodeQtaLenght As Integer = 5
   Public Const TrasfMerci_NewRowComplexCodeQtaMisuraStart As Integer = 6
   Public Const TrasfMerci_NewRowComplexCodeQtaMisuraLenght As Integer = 7
   Public Const TrasfMerci_NewRowComplexCodeCostoTotaleStart As Integer = 8
   Public Const TrasfMerci_NewRowComplexCodeCostoTotaleLenght As Integer = 9
   Public Const TrasfMerci_NewRowComplexCodeQtaMisuraDecimali As Integer = 10
   Public Const TrasfMerci_NewRowComplexCodeCostoTotaleDecimali As Integer = 11
   Public Const TrasfMerci_PrintLayout As Integer = 12
   Public Const TrasfMerci_CodTipoValorizzazione As Integer = 13
   Public Const TrasfMerci_NewRowComplexCodeCostoTotaleLordoIVAStart As Integer = 14
   Public Const TrasfMerci_NewRowComplexCodeCostoTotaleLordoIVALenght As Integer = 15
   Public Const TrasfMerci_AbilitaFatturazione As Integer = 16
   Public Const TrasfMerci_AbilitaImportOrdiniCliente As Integer = 17
#End Region

#Region " Configurazioni.DocProd "
   Public Const DocProd_GestPrezziVendArtEnabled As Integer = 1
   Public Const DocProd_GestPrezziVendArtRicalcolaPrezziVendArt As Integer = 2
   Public Const DocProd_GestPrezziVendArtCodOrdinamento As Integer = 3
   Public Const DocProd_GestPrezziVendArtVisualizzaTuttiArticoli As Integer = 4
#End Region

#Region " Configurazioni.DocVend "
   ''' <summary>
   ''' DocVend codes begin at 3 and skip 12, 14, 15 and 18.
   ''' </summary>
   Public Const DocVend_IDClienteFattGenerico As Integer = 3
   Public Const DocVend_PrintLayoutDDT As Integer = 4
   Public Const DocVend_PrintLayoutFattAcc As Integer = 5
   Public Const DocVend_PrintLayoutFattDiff As Integer = 6
   Public Const DocVend_CausaleTrasportoDefaultDDT As Integer = 7
   Public Const DocVend_CausaleTrasportoDefaultFattAcc As Integer = 8
   Public Const DocVend_PrintNumCopie As Integer = 9
   Public Const DocVend_AutoGenNumPrefix As Integer = 10
   Public Const DocVend_PrintLayoutNotaCredito As Integer = 11
   Public Const DocVend_PrintLayoutResoMerci As Integer = 13
   Public Const DocVend_PrintLayoutPreventivo As Integer = 16
   Public Const DocVend_EnableNumFattDiff As Integer = 17
   Public Const DocVend_AutoGenNumLenght As Integer = 19
   Public Const DocVend_PrinterDeviceName As Integer = 20
   Public Const DocVend_ObbligoFattScontriniGiorno As Integer = 21
   Public Const DocVend_EnableEditInfoChiave As Integer = 22
#End Region

#Region " Configurazioni.OrdiniCliente "
    ''' <summary>
    ''' This group goes with TipoConf.OrdiniCliente, value 86, so for example EnablePrintReceipt is
    ''' looked up as {"86", 1}.
    ''' </summary>
    Public Const OrdiniCliente_EnablePrintReceipt As Integer = 1
    Public Const OrdiniCliente_ReceiptPrinterComPort As Integer = 2
    Public Const OrdiniCliente_ReceiptPrinterBaudRate As Integer = 3
    Public Const OrdiniCliente_ReceiptPrinterParity As Integer = 4
    Public Const OrdiniCliente_ReceiptPrinterDataBit As Integer = 5
    Public Const OrdiniCliente_ReceiptPrinterStopBits As Integer = 6
    Public Const OrdiniCliente_ReceiptPrinterDeviceName As Integer = 7
    Public Const OrdiniCliente_ReceiptPrinterCodModello As Integer = 8
    Public Const OrdiniCliente_ReceiptPrinterCodSottoModello As Integer = 9
    Public Const OrdiniCliente_NumberPrefix As Integer = 10
    Public Const OrdiniCliente_EnableRefreshTimer As Integer = 11
    Public Const OrdiniCliente_RefreshTimerInterval As Integer = 12
    Public Const OrdiniCliente_AutoGenDocSped As Integer = 13
    Public Const OrdiniCliente_EnableEmettiDDT As Integer = 14
    Public Const OrdiniCliente_EnableEmettiFattAcc As Integer = 15
    Public Const OrdiniCliente_EmettiDDTConfirm As Integer = 16
    Public Const OrdiniCliente_EmettiFattAccConfirm As Integer = 17
    Public Const OrdiniCliente_EmettiFattAccTrasmSDI As Integer = 18
#End Region

#Region " Configurazioni.WSInfoGestionali "
   Public Const WSInfoGestionali_InfoCtrlIncassiAddRiepilogoIVAFattScontrino As Integer = 1
#End Region

#Region " Configurazioni.TPTouch "
   ''' <summary>
   ''' Tender settings per payment type are spread over non-adjacent codes: for credit card, Hide is
   ''' 4, PrinterCode is 10 and Caption is 32. Cash (Contanti) has a PrinterCode (9) and a Caption
   ''' (31) but no Hide code.
   ''' </summary>
   Public Const TPTouch_ShowJournal As Integer = 1
   Public Const TPTouch_PwdAdmin As Integer = 2
   Public Const TPTouch_HideTenderBills As Integer = 3
   Public Const TPTouch_HideTenderCartaCredito As Integer = 4
   Public Const TPTouch_HideTenderAssegno As Integer = 5
   Public Const TPTouch_HideTenderBuoniPasto As Integer = 6
   Public Const TPTouch_HideTenderRientri As Integer = 7
   Public Const TPTouch_HideTenderBancomat As Integer = 8
   Public Const TPTouch_TenderContantiPrinterCode As Integer = 9
   Public Const TPTouch_TenderCartaCreditoPrinterCode As Integer = 10
   Public Const TPTouch_TenderAssegnoPrinterCode As Integer = 11
   Public Const TPTouch_TenderBuoniPastoPrinterCode As Integer = 12
   Public Const TPTouch_TenderBancomatPrinterCode As Integer = 13
   Public Const TPTouch_HideTenderCredito As Integer = 14
   Public Const TPTouch_TenderCreditoPrinterCode As Integer = 15
   Public Const TPTouch_EODEnableReportIVA As Integer = 16
   Public Const TPTouch_CodTipoKB2Panel As Integer = 17
   Public Const TPTouch_Intestazione1 As Integer = 18
   Public Const TPTouch_Intestazione2 As Integer = 19
   Public Const TPTouch_Intestazione3 As Integer = 20
   Public Const TPTouch_Intestazione4 As Integer = 21
   Public Const TPTouch_Intestazione5 As Integer = 22
   Public Const TPTouch_TPPosPath As Integer = 23
   Public Const TPTouch_EnableScontrinoCortesia As Integer = 24
   Public Const TPTouch_EnableScontrinoParlante As Integer = 25
   Public Const TPTouch_ScontrinoCortesiaAutomatico As Integer = 26
   Public Const TPTouch_FormVendArtSingolaVendita As Integer = 27
   Public Const TPTouch_ReportDaUltimaChiusuraSerale As Integer = 28
   Public Const TPTouch_NFReceiptLayout As Integer = 29
   Public Const TPTouch_NFPrinterDeviceName As Integer = 30
   Public Const TPTouch_TenderContantiCaption As Integer = 31
   Public Const TPTouch_TenderCartaCreditoCaption As Integer = 32
   Public Const TPTouch_TenderAssegnoCaption As Integer = 33
   Public Const TPTouch_TenderBuoniPastoCaption As Integer = 34
   Public Const TPTouch_TenderBancomatCaption As Integer = 35
   Public Const TPTouch_TenderCreditoCaption As Integer = 36
   Public Const TPTouch_EODEnableReportTender As Integer = 37
   Public Const TPTouch_NFNumCopie As Integer = 38
   Public Const TPTouch_EODEnableReportReparti As Integer = 39
   Public Const TPTouch_HideTenderEComm As Integer = 40
   Public Const TPTouch_EnableLotteriaScontrini As Integer = 41
   Public Const TPTouch_EnableAnnulloScontrinoRT As Integer = 42
#End Region

#Region " Configurazioni.TPTouch2 "
   ''' <summary>
   ''' TPTouch2 uses value 9001, so these codes do not collide with the TPTouch codes that have the
   ''' same numbers.
   ''' </summary>
   Public Const TPTouch2_DBServer As Integer = 1
   Public Const TPTouch2_DBName As Integer = 2
   Public Const TPTouch2_DBUserName As Integer = 3
   Public Const TPTouch2_DBUserPwd As Integer = 4
   Public Const TPTouch2_TrasmScontriniSecondiAttesa As Integer = 5
#End Region

#Region " Configurazioni.ServerCMD "
   Public Const ServerCMD_Indirizzo As Integer = 1
   Public Const ServerCMD_Porta As Integer = 2
#End Region

#Region " Configurazioni.PortaleWEB "
   Public Const PortaleWEB_EnableOrdinePezzi As Integer = 1
   Public Const PortaleWEB_IDPVRiferimentoOrdini As Integer = 2
   Public Const PortaleWEB_Brand As Integer = 3
#End Region


   ''' <summary>
   ''' Set once Dispose(Boolean) has run, so a second call skips the cleanup.
   ''' </summary>
   Private disposedValue As Boolean    ' Per rilevare chiamate ridondanti
   ' IDisposable
   Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            If _DBConn.State = ConnectionState.Open Then
               _DBConn.Close()
               _DBConn.Dispose()
               _DBConn = Nothing
            End If
            If _dtConfigurazioni IsNot Nothing Then
               _dtConfigurazioni.Dispose()
               _dtConfigurazioni = Nothing
            End If
         End If
      End If
      Me.disposedValue = True
   End Sub
   ''' <summary>
   ''' This is the public entry point. SuppressFinalize tells the runtime that this object needs no
   ''' finalization once cleanup has run.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Non modificare questo codice.  Inserire il codice di pulitura sopra in Dispose(ByVal disposing As Boolean).
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub

End Class
