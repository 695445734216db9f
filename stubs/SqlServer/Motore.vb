' Stand-in for SQL Server (not the real server): runs the T-SQL that the library and its schema send on an
' in-memory SQLite database, rewriting only what SQLite writes another way.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Public Class Motore
   Implements IDisposable

#Region "Private"
   ''' <summary>
   ''' Dates are stored as text in this format, unlike SQL Server's binary datetime. Text
   ''' comparisons still order them by time because the fields go from largest to smallest.
   ''' </summary>
   Private Const FormatoData As String = "yyyyMMdd HH:mm:ss.fff"
   Private ReadOnly _DBConn As SqliteConnection
   Private ReadOnly _Procedure As New Dictionary(Of String, Procedura)(StringComparer.OrdinalIgnoreCase)
   Private _RowVersion As Long = 0

   Private Class Procedura
      Public Parametri As New List(Of Parametro)
      Public Istruzioni As List(Of String)
   End Class
#End Region

#Region "Exported"
   ''' <summary>
   ''' Esegue un file T-SQL, diviso in batch dalle righe che contengono solo GO.
   ''' </summary>
   Sub EseguiFile(ByVal Path As String)
      Dim Testo As String = Regex.Replace(IO.File.ReadAllText(Path), "^\s*--.*$", String.Empty, RegexOptions.Multiline)
      ' Batches are split on GO here. SQL Server itself rejects GO; only client tools such as
      ' sqlcmd treat it as a separator.
      For Each Batch As String In Regex.Split(Testo, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
         EseguiBatch(Batch, New List(Of Parametro))
      Next
   End Sub

   Function EseguiBatch(ByVal Sql As String, ByVal Parametri As List(Of Parametro)) As List(Of Esito)
      SyncLock _DBConn
         ' CREATE PROCEDURE only stores the split statements and the declared parameters. Later
         ' calls run them in order, with no control flow, whereas SQL Server compiles full T-SQL.
         Dim m As Match = Regex.Match(Sql, "^\s*CREATE\s+PROC(EDURE)?\s+(\w+)\s+(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
         If m.Success Then
            Dim Proc As New Procedura With {.Istruzioni = Dividi(m.Groups(4).Value)}
            For Each p As Match In Regex.Matches(m.Groups(3).Value, "(@\w+)\s+(\w+)(\s*\([^)]*\))?(\s+OUT(PUT)?\b)?", RegexOptions.IgnoreCase)
               Proc.Parametri.Add(New Parametro With {.Nome = p.Groups(1).Value, .Tipo = Tipo(p.Groups(2).Value), .Output = p.Groups(4).Success})
            Next
            _Procedure(m.Groups(2).Value) = Proc
            Return New List(Of Esito)
         End If
         Dim Variabili As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
         For Each p As Parametro In Parametri
            Variabili(p.Nome) = p.Valore
         Next
         Return Dividi(Sql).ConvertAll(Function(s) Esegui(s, Variabili))
      End SyncLock
   End Function

   Function EseguiProcedura(ByVal Nome As String, ByVal Parametri As List(Of Parametro), ByVal Output As List(Of Parametro)) As List(Of Esito)
      SyncLock _DBConn
         Dim Proc As Procedura = Nothing
         If Not _Procedure.TryGetValue(Nome, Proc) Then Throw New Exception(String.Format("Could not find stored procedure '{0}'.", Nome))
         Dim Variabili As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
         For Each p As Parametro In Proc.Parametri
            Dim Passato As Parametro = Parametri.Find(Function(x) String.Equals(x.Nome, p.Nome, StringComparison.OrdinalIgnoreCase))
            If Passato Is Nothing AndAlso Not p.Output Then Throw New Exception(String.Format("Procedure '{0}' expects parameter '{1}', which was not supplied.", Nome, p.Nome))
            Variabili(p.Nome) = If(Passato Is Nothing, Nothing, Passato.Valore)
         Next
         Dim Esiti As New List(Of Esito)
         For Each Istruzione As String In Proc.Istruzioni
            Dim m As Match = Regex.Match(Istruzione, "^\s*SET\s+(@\w+)\s*=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
               Dim Valore As Esito = Esegui("SELECT " & m.Groups(2).Value, Variabili)
               Variabili(m.Groups(1).Value) = If(Valore.Righe.Count = 0, Nothing, Valore.Righe(0)(0))
            Else
               Esiti.Add(Esegui(Istruzione, Variabili))
            End If
         Next
         For Each p As Parametro In Proc.Parametri.FindAll(Function(x) x.Output)
            Output.Add(New Parametro With {.Nome = p.Nome, .Tipo = p.Tipo, .Output = True, .Valore = Converti(Variabili(p.Nome), p.Tipo)})
         Next
         Return Esiti
      End SyncLock
   End Function
#End Region

#Region "Esecuzione"
   Private Function Esegui(ByVal Istruzione As String, ByVal Variabili As Dictionary(Of String, Object)) As Esito
      Dim Sql As String = Traduci(Istruzione)
      Dim Ris As New Esito
      Using Cmd As SqliteCommand = _DBConn.CreateCommand()
         Cmd.CommandText = Sql
         For Each v As KeyValuePair(Of String, Object) In Variabili
            Dim Valore As Object = v.Value
            If TypeOf Valore Is DateTime Then Valore = CDate(Valore).ToString(FormatoData, Globalization.CultureInfo.InvariantCulture)
            Cmd.Parameters.AddWithValue(v.Key, If(Valore, DBNull.Value))
         Next
         Using Reader As SqliteDataReader = Cmd.ExecuteReader()
            If Reader.FieldCount = 0 Then
               If Regex.IsMatch(Sql, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then Ris.RigheToccate = Reader.RecordsAffected
            Else
               Dim Righe As New List(Of Object())
               Do While Reader.Read
                  Dim Riga(Reader.FieldCount - 1) As Object
                  Reader.GetValues(Riga)
                  Righe.Add(Riga)
               Loop
               Dim Schema As DataTable = Reader.GetSchemaTable()
               Ris.Colonne = New List(Of Colonna)
               For i As Integer = 0 To Reader.FieldCount - 1
                  Dim TipoColonna As TipoSql = TipoSql.NVarChar
                  ' An expression column takes its type from its first non-null value, falling
                  ' back to NVarChar for text or all-NULL columns. SQL Server instead derives the
                  ' type from the expression itself.
                  If Not CBool(Schema.Rows(i)("IsExpression")) Then
                     TipoColonna = Tipo(CStr(Schema.Rows(i)("DataTypeName")))
                  Else
                     Dim Indice As Integer = i
                     Dim Primo As Object = Righe.Select(Function(r) r(Indice)).FirstOrDefault(Function(x) Not IsDBNull(x))
                     If TypeOf Primo Is Long Then TipoColonna = TipoSql.BigInt
                     If TypeOf Primo Is Double Then TipoColonna = TipoSql.Float
                     If TypeOf Primo Is Byte() Then TipoColonna = TipoSql.VarBinary
                  End If
                  Ris.Colonne.Add(New Colonna With {.Nome = Reader.GetName(i), .Tipo = TipoColonna})
               Next
               For Each Riga As Object() In Righe
                  For i As Integer = 0 To Riga.Length - 1
                     Riga(i) = Converti(Riga(i), Ris.Colonne(i).Tipo)
                  Next
                  Ris.Righe.Add(Riga)
               Next
            End If
         End Using
      End Using
      Dim Tabella As Match = Regex.Match(Istruzione, "^\s*CREATE\s+TABLE\s+(\w+)", RegexOptions.IgnoreCase)
      Dim Versione As Match = Regex.Match(Istruzione, "(\w+)\s+ROWVERSION\b", RegexOptions.IgnoreCase)
      If Tabella.Success AndAlso Versione.Success Then
         ' ROWVERSION: un nuovo valore a ogni inserimento e aggiornamento della riga.
         Using Cmd As SqliteCommand = _DBConn.CreateCommand()
            Cmd.CommandText = String.Format("CREATE TRIGGER {0}_rvi AFTER INSERT ON {0} BEGIN UPDATE {0} SET {1} = NEWROWVERSION() WHERE rowid = NEW.rowid; END;" &
                                            "CREATE TRIGGER {0}_rvu AFTER UPDATE ON {0} WHEN NEW.{1} IS OLD.{1} BEGIN UPDATE {0} SET {1} = NEWROWVERSION() WHERE rowid = NEW.rowid; END;",
                                            Tabella.Groups(1).Value, Versione.Groups(1).Value)
            Cmd.ExecuteNonQuery()
         End Using
      End If
      Return Ris
   End Function

   ''' <summary>
   ''' Riscrive in SQLite le forme T-SQL che SQLite scrive diversamente.
   ''' </summary>
   Private Shared Function Traduci(ByVal Sql As String) As String
      ' Apart from dropping (MAX), declared lengths reach SQLite, which does not enforce them. A
      ' value longer than NVARCHAR(50) is stored here, where SQL Server raises a truncation error.
      Sql = Regex.Replace(Sql, "\(\s*MAX\s*\)", String.Empty, RegexOptions.IgnoreCase)
      Sql = Regex.Replace(Sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
      ' Le date sono testo yyyyMMdd HH:mm:ss.fff: con affinità TEXT si confrontano con i letterali come testo.
      Sql = Regex.Replace(Sql, "\bDATETIME\b", "DATETIME TEXT", RegexOptions.IgnoreCase)
      Sql = Regex.Replace(Sql, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
      Sql = Regex.Replace(Sql, "\b(INT|BIGINT)\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
      ' TOP is rewritten only at the very start of a statement. A TOP inside a subquery, or after
      ' INSERT, reaches SQLite unchanged.
      Dim Top As Match = Regex.Match(Sql, "^(\s*SELECT\s+)TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
      If Top.Success Then Sql = Top.Groups(1).Value & Sql.Substring(Top.Length) & " LIMIT " & Top.Groups(2).Value
      Return Sql
   End Function

   ''' <summary>
   ''' Divide un testo nelle sue istruzioni, sui punti e virgola fuori dalle stringhe.
   ''' </summary>
   Private Shared Function Dividi(ByVal Sql As String) As List(Of String)
      Dim Istruzioni As New List(Of String)
      Dim Inizio As Integer = 0
      Dim InStringa As Boolean = False
      ' Statements are split only on semicolons outside quotes. SQL Server needs no semicolons, so
      ' two statements without one reach SQLite here as a single statement.
      For i As Integer = 0 To Sql.Length
         If i = Sql.Length OrElse (Sql(i) = ";"c AndAlso Not InStringa) Then
            If Sql.Substring(Inizio, i - Inizio).Trim <> String.Empty Then Istruzioni.Add(Sql.Substring(Inizio, i - Inizio))
            Inizio = i + 1
         ElseIf Sql(i) = "'"c Then
            InStringa = Not InStringa
         End If
      Next
      Return Istruzioni
   End Function
#End Region

#Region "Tipi"
   Private Shared Function Tipo(ByVal Dichiarato As String) As TipoSql
      Select Case Regex.Match(Dichiarato, "^\w+").Value.ToUpperInvariant()
         Case "INT", "INTEGER" : Return TipoSql.Int
         Case "BIGINT" : Return TipoSql.BigInt
         Case "SMALLINT" : Return TipoSql.SmallInt
         Case "TINYINT" : Return TipoSql.TinyInt
         Case "BIT" : Return TipoSql.Bit
         Case "DATETIME" : Return TipoSql.DateTime
         Case "FLOAT", "REAL" : Return TipoSql.Float
         Case "VARBINARY", "BLOB" : Return TipoSql.VarBinary
         Case "ROWVERSION", "BINARY" : Return TipoSql.Binary8
         Case Else : Return TipoSql.NVarChar
      End Select
   End Function

   ''' <summary>
   ''' Converte un valore SQLite nel tipo .NET del tipo SQL Server.
   ''' </summary>
   Private Shared Function Converti(ByVal Valore As Object, ByVal Tipo As TipoSql) As Object
      If Valore Is Nothing OrElse IsDBNull(Valore) Then Return DBNull.Value
      Select Case Tipo
         Case TipoSql.Int : Return CInt(Valore)
         Case TipoSql.BigInt : Return CLng(Valore)
         Case TipoSql.SmallInt : Return CShort(Valore)
         Case TipoSql.TinyInt : Return CByte(Valore)
         Case TipoSql.Bit : Return CLng(Valore) <> 0
         Case TipoSql.Float : Return CDbl(Valore)
         Case TipoSql.DateTime
            If TypeOf Valore Is DateTime Then Return Valore
            Return DateTime.ParseExact(CStr(Valore), FormatoData, Globalization.CultureInfo.InvariantCulture)
         Case TipoSql.VarBinary, TipoSql.Binary8
            If TypeOf Valore Is Byte() Then Return Valore
            Return Encoding.UTF8.GetBytes(CStr(Valore))
         Case Else
            If TypeOf Valore Is Byte() Then Return Encoding.UTF8.GetString(CType(Valore, Byte()))
            Return Convert.ToString(Valore, Globalization.CultureInfo.InvariantCulture)
      End Select
   End Function
#End Region

#Region "Funzioni"
   ''' <summary>
   ''' Chiave AES-GCM dalla pass phrase; il testo cifrato è nonce (12 byte), tag (16 byte), dati.
   ''' </summary>
   Private Shared Function Chiave(ByVal PassPhrase As Object) As Byte()
      Return SHA256.HashData(If(TypeOf PassPhrase Is Byte(), CType(PassPhrase, Byte()), Encoding.UTF8.GetBytes(CStr(PassPhrase))))
   End Function

   ''' <summary>
   ''' The cipher layout belongs to this stub. Bytes made by SQL Server's ENCRYPTBYPASSPHRASE cannot
   ''' be decrypted here, and bytes made here cannot be decrypted by SQL Server.
   ''' </summary>
   Private Shared Function EncryptByPassPhrase(ByVal PassPhrase As Object, ByVal Testo As Object) As Byte()
      If IsDBNull(PassPhrase) OrElse IsDBNull(Testo) Then Return Nothing
      Dim Dati As Byte() = If(TypeOf Testo Is Byte(), CType(Testo, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(Testo, Globalization.CultureInfo.InvariantCulture)))
      Dim Nonce As Byte() = RandomNumberGenerator.GetBytes(12)
      Dim Tag(15) As Byte
      Dim Cifrato(Dati.Length - 1) As Byte
      Using Aes As New AesGcm(Chiave(PassPhrase), 16)
         Aes.Encrypt(Nonce, Dati, Cifrato, Tag)
      End Using
      Return Nonce.Concat(Tag).Concat(Cifrato).ToArray()
   End Function

   Private Shared Function DecryptByPassPhrase(ByVal PassPhrase As Object, ByVal Cifrato As Object) As Byte()
      If IsDBNull(PassPhrase) OrElse Not TypeOf Cifrato Is Byte() OrElse CType(Cifrato, Byte()).Length < 28 Then Return Nothing
      Dim c As Byte() = CType(Cifrato, Byte())
      Dim Dati(c.Length - 29) As Byte
      Try
         Using Aes As New AesGcm(Chiave(PassPhrase), 16)
            Aes.Decrypt(c.Take(12).ToArray(), c.Skip(28).ToArray(), c.Skip(12).Take(16).ToArray(), Dati)
         End Using
      Catch ex As CryptographicException
         Return Nothing
      End Try
      Return Dati
   End Function

   Private Function NewRowVersion() As Byte()
      Dim Valore As Byte() = BitConverter.GetBytes(Threading.Interlocked.Increment(_RowVersion))
      Array.Reverse(Valore)
      Return Valore
   End Function
#End Region

#Region "Inizializzazione"
   Sub New()
      _DBConn = New SqliteConnection("Data Source=:memory:")
      _DBConn.Open()
      _DBConn.CreateFunction(Of Object, Object, Byte())("ENCRYPTBYPASSPHRASE", AddressOf EncryptByPassPhrase)
      _DBConn.CreateFunction(Of Object, Object, Byte())("DECRYPTBYPASSPHRASE", AddressOf DecryptByPassPhrase, True)
      _DBConn.CreateFunction(Of Byte())("NEWROWVERSION", AddressOf NewRowVersion)
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      _DBConn.Dispose()
   End Sub
#End Region
End Class
