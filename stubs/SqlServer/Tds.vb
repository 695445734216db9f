' Stand-in for SQL Server (not the real server): the TDS protocol layer.
Imports System.IO
Imports System.Threading

''' <summary>
''' Server TDS 7.4 minimo, solo su 127.0.0.1 e senza TLS: quanto basta a System.Data.SqlClient per
''' login SQL, batch, sp_executesql e procedure con parametri di output. L'SQL lo esegue il Motore.
''' </summary>
Public Class Server
   Private ReadOnly _Motore As Motore
   Private _Porta As Integer
   Private _Listener As TcpListener
   Private ReadOnly _Clienti As New List(Of TcpClient)

   Sub New(Motore As Motore, Porta As Integer)
      _Motore = Motore
      _Porta = Porta
   End Sub

   ''' <summary>La porta in ascolto (quella vera dopo Avvia, anche se richiesta 0).</summary>
   ReadOnly Property Porta As Integer
      Get
         Return _Porta
      End Get
   End Property

   Sub Avvia()
      ' Listens on the loopback address only, while SQL Server can also accept remote connections.
      _Listener = New TcpListener(IPAddress.Loopback, _Porta)
      _Listener.Start()
      _Porta = CType(_Listener.LocalEndpoint, IPEndPoint).Port
      Call New Thread(AddressOf Accetta) With {.IsBackground = True}.Start()
   End Sub

   Sub Ferma()
      _Listener?.Stop()
      SyncLock _Clienti
         For Each c In _Clienti
            c.Close()
         Next
         _Clienti.Clear()
      End SyncLock
   End Sub

   Private Sub Accetta()
      Try
         Do
            Dim client = _Listener.AcceptTcpClient()
            client.NoDelay = True
            SyncLock _Clienti
               _Clienti.Add(client)
            End SyncLock
            Call New Thread(Sub() Servi(client)) With {.IsBackground = True}.Start()
         Loop
      Catch ex As Exception
         ' Listener fermato.
      End Try
   End Sub

   Private Sub Servi(Client As TcpClient)
      Try
         Using Client
            Call New Connessione(Client.GetStream(), _Motore).Esegui()
         End Using
      Catch ex As Exception
         ' Client disconnesso (o Ferma): si chiude solo questa connessione.
      Finally
         SyncLock _Clienti
            _Clienti.Remove(Client)
         End SyncLock
      End Try
   End Sub

   ''' <summary>Una connessione TDS: legge un messaggio alla volta e risponde.</summary>
   Private Class Connessione
#Region "Costanti"
      Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQLBATCH As Byte = &H1, RPC As Byte = &H3, ATTENTION As Byte = &H6
      Private Const TK_COLMETADATA As Byte = &H81, TK_ROW As Byte = &HD1, TK_DONE As Byte = &HFD, TK_DONEPROC As Byte = &HFE,
         TK_DONEINPROC As Byte = &HFF, TK_ERROR As Byte = &HAA, TK_LOGINACK As Byte = &HAD, TK_ENVCHANGE As Byte = &HE3,
         TK_RETURNSTATUS As Byte = &H79, TK_RETURNVALUE As Byte = &HAC
      Private Const DONE_MORE = &H1, DONE_ERROR = &H2, DONE_COUNT = &H10, DONE_ATTN = &H20, CMD_SELECT = &HC1
      Private Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F, NULLTYPE As Byte = &H1F,
         NVARCHAR As Byte = &HE7, BIGVARBINARY As Byte = &HA5, BIGBINARY As Byte = &HAD
      ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
      Private Shared ReadOnly Collazione As Byte() = {&H9, &H4, &HD0, &H0, &H34}
      Private Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)
#End Region

      Private ReadOnly _Stream As NetworkStream
      Private ReadOnly _Motore As Motore
      Private _DimPacchetto As Integer = 4096

      Sub New(Stream As NetworkStream, Motore As Motore)
         _Stream = Stream
         _Motore = Motore
      End Sub

      ''' <summary>Ciclo richiesta/risposta fino alla disconnessione (che esce con un'eccezione).</summary>
      Sub Esegui()
         Do
            Dim tipo As Byte, msg = Leggi(tipo)
            Dim m As New MemoryStream, w As New BinaryWriter(m)
            Try
               Select Case tipo
                  Case PRELOGIN : PreLoginRisposta(w)
                  Case LOGIN7 : Login(w, msg)
                  Case SQLBATCH : Batch(w, msg)
                  Case RPC : Procedura(w, msg)
                  ' An attention is acknowledged at once with DONE_ATTN. Each request is answered
                  ' in full before the next message is read, so nothing is still running to
                  ' cancel.
                  Case ATTENTION : Done(w, TK_DONE, DONE_ATTN, 0, 0)
                  Case Else : Throw New NotSupportedException("Messaggio TDS non supportato: 0x" & tipo.ToString("X2"))
               End Select
            Catch ex As Exception When tipo <> PRELOGIN AndAlso tipo <> LOGIN7
               m.SetLength(0)
               ' Any exception raised while handling the request is sent to the client as error
               ' 50000, class 16. SQL Server would instead send the specific number and severity
               ' of the error.
               Errore(w, ex.Message, If(tipo = RPC, TK_DONEPROC, TK_DONE))
            End Try
            Invia(m.ToArray())
         Loop
      End Sub

#Region "Pacchetti"
      ''' <summary>Legge un messaggio intero (fino al pacchetto con EOM); lo stato RESETCONNECTION è ignorato.</summary>
      Private Function Leggi(ByRef Tipo As Byte) As Byte()
         Dim msg As New MemoryStream, h(7) As Byte
         Do
            _Stream.ReadExactly(h, 0, 8)
            Tipo = h(0)
            Dim corpo(h(2) * 256 + h(3) - 9) As Byte
            _Stream.ReadExactly(corpo, 0, corpo.Length)
            msg.Write(corpo, 0, corpo.Length)
         Loop Until (h(1) And 1) = 1
         Return msg.ToArray()
      End Function

      ''' <summary>Invia una risposta (tipo 0x04) divisa in pacchetti della dimensione negoziata.</summary>
      Private Sub Invia(Dati As Byte())
         Dim uscita As New MemoryStream, pos = 0, id = 1
         Do
            Dim n = Math.Min(_DimPacchetto - 8, Dati.Length - pos)
            pos += n
            uscita.Write(New Byte() {4, If(pos = Dati.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            uscita.Write(Dati, pos - n, n)
            id += 1
         Loop While pos < Dati.Length
         uscita.WriteTo(_Stream)
      End Sub
#End Region

#Region "Login"
      ''' <summary>
      ''' Encryption is answered as not supported and MARS as off. A client that requires encryption
      ''' therefore fails here, while SQL Server can negotiate TLS.
      ''' </summary>
      Private Shared Sub PreLoginRisposta(w As BinaryWriter)
         ' VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS spento.
         Dim opzioni = {New Byte() {16, 0, 3, 232, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
         Dim pos = opzioni.Length * 5 + 1
         For i = 0 To opzioni.Length - 1
            w.Write(New Byte() {i, pos >> 8, pos And 255, 0, opzioni(i).Length})
            pos += opzioni(i).Length
         Next
         w.Write(CByte(&HFF))
         For Each o In opzioni
            w.Write(o)
         Next
      End Sub

      ''' <summary>Accetta qualsiasi login: LOGINACK, database, collazione, dimensione dei pacchetti, DONE.</summary>
      Private Sub Login(w As BinaryWriter, Msg As Byte())
         ' User name and password are never read, so any credentials log in. The database named in
         ' the login is echoed back without checking that it exists, and SQL Server rejects both
         ' cases.
         Dim richiesta = BitConverter.ToInt32(Msg, 8)
         Dim cchDb = BitConverter.ToUInt16(Msg, 70)
         Dim db = If(cchDb > 0, Encoding.Unicode.GetString(Msg, BitConverter.ToUInt16(Msg, 68), cchDb * 2), "master")
         ' La risposta è più corta di 512 byte: la nuova dimensione vale già per lei senza danni.
         _DimPacchetto = If(richiesta < 512, 4096, Math.Min(richiesta, 32767))
         ConLunghezza(w, TK_ENVCHANGE, Sub(t)
                                          t.Write(CByte(1)) : BVarChar(t, db) : BVarChar(t, "master")
                                       End Sub)
         ConLunghezza(w, TK_ENVCHANGE, Sub(t)
                                          t.Write(New Byte() {7, 5}) : t.Write(Collazione) : t.Write(CByte(0))
                                       End Sub)
         ConLunghezza(w, TK_LOGINACK, Sub(t)
                                         t.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(t, "Microsoft SQL Server")
                                         t.Write(New Byte() {16, 0, 3, 232})
                                      End Sub)
         ConLunghezza(w, TK_ENVCHANGE, Sub(t)
                                          t.Write(CByte(4)) : BVarChar(t, _DimPacchetto.ToString()) : BVarChar(t, "4096")
                                       End Sub)
         Done(w, TK_DONE, 0, 0, 0)
      End Sub
#End Region

#Region "Richieste"
      Private Sub Batch(w As BinaryWriter, Msg As Byte())
         Dim inizio = BitConverter.ToInt32(Msg, 0)   ' ALL_HEADERS
         Dim esiti = _Motore.EseguiBatch(Encoding.Unicode.GetString(Msg, inizio, Msg.Length - inizio), New List(Of Parametro))
         ScriviEsiti(w, esiti, TK_DONE, False)
      End Sub

      Private Sub Procedura(w As BinaryWriter, Msg As Byte())
         Dim r As New BinaryReader(New MemoryStream(Msg))
         r.BaseStream.Position = r.ReadInt32()   ' ALL_HEADERS
         Dim lung = r.ReadUInt16(), nome = "", procId = 0
         If lung = &HFFFF Then procId = r.ReadUInt16() Else nome = Encoding.Unicode.GetString(r.ReadBytes(lung * 2))
         r.ReadUInt16()   ' OptionFlags
         Dim pars As New List(Of Parametro)
         Do While r.BaseStream.Position < r.BaseStream.Length
            pars.Add(LeggiParametro(r))
         Loop
         Dim output As New List(Of Parametro)
         ' Apart from named procedures, only sp_executesql is recognised, whether by name or by
         ' procedure ID 10. For it, the first parameter is the SQL text, the second (the
         ' declarations) is skipped, and the rest are the bound parameters.
         If procId = 10 OrElse nome.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ScriviEsiti(w, _Motore.EseguiBatch(CStr(pars(0).Valore), pars.Skip(2).ToList()), TK_DONEINPROC, True)
         Else
            ScriviEsiti(w, _Motore.EseguiProcedura(nome, pars, output), TK_DONEINPROC, True)
         End If
         ' The return status sent is 0 for every call, whatever a procedure would return on SQL
         ' Server.
         w.Write(TK_RETURNSTATUS) : w.Write(0)
         For Each o In output
            ' An output parameter whose name is not among those sent is reported with ordinal 0.
            Dim ordinale = Math.Max(0, pars.FindIndex(Function(p) String.Equals(p.Nome, o.Nome, StringComparison.OrdinalIgnoreCase)))
            Dim max = Lungo(o.Tipo, o.Valore)
            w.Write(TK_RETURNVALUE) : w.Write(CUShort(ordinale)) : BVarChar(w, o.Nome)
            w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(1))   ' status output, UserType, Flags nullable
            TipoInfo(w, o.Tipo, max)
            Valore(w, o.Tipo, max, o.Valore)
         Next
         Done(w, TK_DONEPROC, 0, 0, 0)
      End Sub

      ''' <summary>Un parametro RPC: nome, stato, TYPE_INFO e valore, nei tipi che manda SqlClient.</summary>
      Private Shared Function LeggiParametro(r As BinaryReader) As Parametro
         Dim p As New Parametro With {.Nome = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))}
         p.Output = (r.ReadByte() And 1) = 1
         Dim tipo = r.ReadByte()
         Select Case tipo
            Case INTN, BITN, DATETIMN
               Dim max = r.ReadByte(), n = r.ReadByte()
               Select Case tipo
                  Case INTN
                     p.Tipo = If(max = 1, TipoSql.TinyInt, If(max = 2, TipoSql.SmallInt, If(max = 4, TipoSql.Int, TipoSql.BigInt)))
                     If n > 0 Then p.Valore = If(n = 1, r.ReadByte(), If(n = 2, r.ReadInt16(), If(n = 4, r.ReadInt32(), CObj(r.ReadInt64()))))
                  Case BITN
                     p.Tipo = TipoSql.Bit
                     If n > 0 Then p.Valore = r.ReadByte() <> 0
                  Case Else
                     p.Tipo = TipoSql.DateTime
                     If n > 0 Then p.Valore = Base1900.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadInt32() / 0.3))
               End Select
            Case NVARCHAR
               Dim max = r.ReadUInt16()
               r.ReadBytes(5)   ' collazione
               Dim b = LeggiVariabile(r, max)
               p.Tipo = TipoSql.NVarChar
               If b IsNot Nothing Then p.Valore = Encoding.Unicode.GetString(b)
            Case BIGVARBINARY, BIGBINARY
               Dim max = r.ReadUInt16()
               p.Tipo = If(tipo = BIGBINARY AndAlso max = 8, TipoSql.Binary8, TipoSql.VarBinary)
               p.Valore = LeggiVariabile(r, max)
            Case NULLTYPE
            Case Else
               Throw New NotSupportedException("Tipo TDS del parametro " & p.Nome & " non supportato: 0x" & tipo.ToString("X2"))
         End Select
         Return p
      End Function

      ''' <summary>Valore a lunghezza USHORT, o PLP se la lunghezza massima è 0xFFFF (MAX); Nothing se NULL.</summary>
      Private Shared Function LeggiVariabile(r As BinaryReader, Max As Integer) As Byte()
         If Max <> &HFFFF Then
            Dim n = r.ReadUInt16()
            Return If(n = &HFFFF, Nothing, r.ReadBytes(n))
         End If
         If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
         Dim m As New MemoryStream, pezzo = r.ReadInt32()
         Do While pezzo > 0
            m.Write(r.ReadBytes(pezzo), 0, pezzo)
            pezzo = r.ReadInt32()
         Loop
         Return m.ToArray()
      End Function
#End Region

#Region "Risposte"
      ''' <summary>Per ogni esito un result set e/o un DONE con il conteggio; DONE_MORE su tutti tranne l'ultimo.</summary>
      Private Shared Sub ScriviEsiti(w As BinaryWriter, Esiti As List(Of Esito), Token As Byte, AltroDopo As Boolean)
         For i = 0 To Esiti.Count - 1
            Dim e = Esiti(i), more = If(AltroDopo OrElse i < Esiti.Count - 1, DONE_MORE, 0)
            If e.Colonne IsNot Nothing Then
               ScriviRisultato(w, e)
               Done(w, Token, more Or DONE_COUNT, CMD_SELECT, e.Righe.Count)
            ElseIf e.RigheToccate >= 0 Then
               Done(w, Token, more Or DONE_COUNT, 0, e.RigheToccate)
            Else
               Done(w, Token, more, 0, 0)
            End If
         Next
         If Esiti.Count = 0 AndAlso Not AltroDopo Then Done(w, Token, 0, 0, 0)
      End Sub

      ''' <summary>COLMETADATA e ROW; una colonna di testo o binaria diventa MAX (PLP) solo se un valore supera 4000 caratteri o 8000 byte.</summary>
      Private Shared Sub ScriviRisultato(w As BinaryWriter, e As Esito)
         ' A text or binary column is described as an 8000-byte type unless one of its values is
         ' longer. SQL Server instead reports the column's declared length, such as 100 bytes for
         ' NVARCHAR(50).
         Dim lunghe = e.Colonne.Select(Function(c, i) e.Righe.Any(Function(riga) Lungo(c.Tipo, riga(i)))).ToArray()
         w.Write(TK_COLMETADATA) : w.Write(CUShort(e.Colonne.Count))
         For i = 0 To e.Colonne.Count - 1
            w.Write(0) : w.Write(CUShort(1))   ' UserType, Flags nullable
            TipoInfo(w, e.Colonne(i).Tipo, lunghe(i))
            BVarChar(w, e.Colonne(i).Nome)
         Next
         For Each riga In e.Righe
            w.Write(TK_ROW)
            For i = 0 To e.Colonne.Count - 1
               Valore(w, e.Colonne(i).Tipo, lunghe(i), riga(i))
            Next
         Next
      End Sub

      Private Shared Function Lungo(Tipo As TipoSql, v As Object) As Boolean
         Return (Tipo = TipoSql.NVarChar AndAlso TypeOf v Is String AndAlso CStr(v).Length > 4000) OrElse
            (Tipo = TipoSql.VarBinary AndAlso TypeOf v Is Byte() AndAlso CType(v, Byte()).Length > 8000)
      End Function

      Private Shared Function LunghezzaFissa(Tipo As TipoSql) As Byte
         Select Case Tipo
            Case TipoSql.TinyInt, TipoSql.Bit : Return 1
            Case TipoSql.SmallInt : Return 2
            Case TipoSql.Int : Return 4
            Case Else : Return 8
         End Select
      End Function

      Private Shared Sub TipoInfo(w As BinaryWriter, Tipo As TipoSql, Max As Boolean)
         Select Case Tipo
            Case TipoSql.NVarChar : w.Write(NVARCHAR) : w.Write(CUShort(If(Max, &HFFFF, 8000))) : w.Write(Collazione)
            Case TipoSql.VarBinary : w.Write(BIGVARBINARY) : w.Write(CUShort(If(Max, &HFFFF, 8000)))
            Case TipoSql.Binary8 : w.Write(BIGBINARY) : w.Write(CUShort(8))
            Case TipoSql.Bit : w.Write(New Byte() {BITN, 1})
            Case TipoSql.DateTime : w.Write(New Byte() {DATETIMN, 8})
            Case TipoSql.Float : w.Write(New Byte() {FLTN, 8})
            Case Else : w.Write(New Byte() {INTN, LunghezzaFissa(Tipo)})
         End Select
      End Sub

      Private Shared Sub Valore(w As BinaryWriter, Tipo As TipoSql, Max As Boolean, v As Object)
         Dim nullo = v Is Nothing OrElse TypeOf v Is DBNull
         Select Case Tipo
            Case TipoSql.NVarChar, TipoSql.VarBinary, TipoSql.Binary8
               Dim b As Byte() = If(nullo, Nothing, If(Tipo = TipoSql.NVarChar, Encoding.Unicode.GetBytes(Convert.ToString(v)), CType(v, Byte())))
               If Not Max Then
                  w.Write(CUShort(If(nullo, &HFFFF, b.Length)))
                  If Not nullo Then w.Write(b)
               ElseIf nullo Then
                  w.Write(ULong.MaxValue)
               Else   ' PLP: lunghezza totale, un solo pezzo, terminatore
                  w.Write(CULng(b.Length))
                  If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                  w.Write(0)
               End If
               Return
         End Select
         If nullo Then w.Write(CByte(0)) : Return
         w.Write(LunghezzaFissa(Tipo))
         Select Case Tipo
            Case TipoSql.Int : w.Write(Convert.ToInt32(v))
            Case TipoSql.BigInt : w.Write(Convert.ToInt64(v))
            Case TipoSql.SmallInt : w.Write(Convert.ToInt16(v))
            Case TipoSql.TinyInt : w.Write(Convert.ToByte(v))
            Case TipoSql.Bit : w.Write(Convert.ToBoolean(v))
            Case TipoSql.Float : w.Write(Convert.ToDouble(v))
            Case TipoSql.DateTime
               Dim d = Convert.ToDateTime(v), giorni = (d.Date - Base1900).Days
               ' The time of day is rounded to the nearest 1/300 of a second. A value that rounds
               ' up to midnight moves to day + 1 with tick 0.
               Dim tick = CInt(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))   ' 1/300 di secondo
               If tick >= 25920000 Then giorni += 1 : tick = 0
               w.Write(giorni) : w.Write(tick)
         End Select
      End Sub

      ''' <summary>ERROR (50000, classe 16) e DONE con il bit di errore: SqlClient solleva SqlException, la connessione resta buona.</summary>
      Private Shared Sub Errore(w As BinaryWriter, Messaggio As String, Token As Byte)
         ConLunghezza(w, TK_ERROR, Sub(t)
                                      t.Write(50000) : t.Write(New Byte() {1, 16})
                                      Dim testo = If(Messaggio.Length > 4000, Messaggio.Substring(0, 4000), Messaggio)
                                      t.Write(CUShort(testo.Length)) : t.Write(Encoding.Unicode.GetBytes(testo))
                                      BVarChar(t, "SqlServerStub") : BVarChar(t, "") : t.Write(1)
                                   End Sub)
         Done(w, Token, DONE_ERROR, 0, 0)
      End Sub

      Private Shared Sub Done(w As BinaryWriter, Token As Byte, Stato As Integer, CurCmd As Integer, Conteggio As Long)
         w.Write(Token) : w.Write(CUShort(Stato)) : w.Write(CUShort(CurCmd)) : w.Write(Conteggio)
      End Sub

      ''' <summary>Un token con lunghezza USHORT davanti al corpo.</summary>
      Private Shared Sub ConLunghezza(w As BinaryWriter, Token As Byte, Corpo As Action(Of BinaryWriter))
         Dim m As New MemoryStream
         Corpo(New BinaryWriter(m))
         w.Write(Token) : w.Write(CUShort(m.Length)) : w.Write(m.ToArray())
      End Sub

      Private Shared Sub BVarChar(w As BinaryWriter, s As String)
         w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
      End Sub
#End Region
   End Class
End Class
