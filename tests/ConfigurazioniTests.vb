''' <summary>
''' Checks how Configurazioni reads, converts and writes rows of the Configurazioni table. Each row
''' is keyed by a TipoConf value and a Codice and holds a text Valore, a numeric ValoreNum and an
''' encrypted ValoreBinary. Every test seeds rows on its own fresh Database through Aggiungi or
''' direct SQL before it constructs Configurazioni. Updates are checked both on the instance that
''' made them and on a new one, so both reads must reflect the change.
''' </summary>
Public Class ConfigurazioniTests
   Implements IDisposable

   Private ReadOnly Db As New Database

   Private Sub Aggiungi(ByVal CodTipo As Configurazioni.TipoConf, ByVal Codice As Integer, ByVal Valore As String, ByVal ValoreNum As Long)
      Db.Esegui("INSERT INTO Configurazioni (CodTipo, Codice, Valore, ValoreNum) VALUES (@p0, @p1, @p2, @p3)", CInt(CodTipo), Codice, Valore, ValoreNum)
   End Sub

   <Fact>
   Sub GetVal_LeggePerTipoECodice()
      Aggiungi(Configurazioni.TipoConf.Generiche, 4, "", 25)
      Aggiungi(Configurazioni.TipoConf.Fidelity, 4, " smtp.local ", 0)
      Aggiungi(Configurazioni.TipoConf.ImportExport, 5, "/t|/v", 0)
      Aggiungi(Configurazioni.TipoConf.ArtGiacenzePV, 1, "1|2", 0)
      ' ValoreNum holds the date as its year, month and day digits, which GetValDate turns into a
      ' Date.
      Aggiungi(Configurazioni.TipoConf.ArtTabacchi, 3, "", 20261130)
      ' 1250 reads as 12.5 with the default scale and as 1.25 with 3 decimals, so GetValDecimal
      ' divides ValoreNum by ten to the number of decimals, with 2 as the default.
      Aggiungi(Configurazioni.TipoConf.ArtTabacchi, 1, "", 1250)
      Aggiungi(Configurazioni.TipoConf.Fidelity, 2, "", 1)
      Using Conf As New Configurazioni(Db.DBParams)
         Assert.Equal(25L, Conf.GetValInt64(Configurazioni.TipoConf.Generiche, 4))
         Assert.Equal(25, Conf.GetValInt32(Configurazioni.TipoConf.Generiche, 4))
         ' Valore comes back trimmed of its surrounding spaces.
         Assert.Equal("smtp.local", Conf.GetValString(Configurazioni.TipoConf.Fidelity, 4))
         ' Valore is split on the vertical bar, into strings here and into integers for
         ' GetValCollectionInteger.
         Assert.Equal({"/t", "/v"}, Conf.GetValArrayString(Configurazioni.TipoConf.ImportExport, 5))
         Assert.Equal({1, 2}, Conf.GetValCollectionInteger(Configurazioni.TipoConf.ArtGiacenzePV, 1))
         Assert.Equal(#11/30/2026#, Conf.GetValDate(Configurazioni.TipoConf.ArtTabacchi, 3))
         Assert.Equal(12.5D, Conf.GetValDecimal(Configurazioni.TipoConf.ArtTabacchi, 1))
         Assert.Equal(1.25D, Conf.GetValDecimal(Configurazioni.TipoConf.ArtTabacchi, 1, 3))
         Assert.True(Conf.GetValBoolean(Configurazioni.TipoConf.Fidelity, 2))
      End Using
   End Sub

   <Fact>
   Sub GetValBinary_DecifraConLaPassPhrase()
      ' Row 1 is encrypted with the pass phrase the class decrypts with, row 2 with another one,
      ' and row 3 is NULL; rows with CodTipo 1 are read back as Sicurezza, and the trailing space
      ' of the secret is dropped on reading.
      Db.Esegui("INSERT INTO Configurazioni (CodTipo, Codice, ValoreBinary) VALUES (1, 1, ENCRYPTBYPASSPHRASE('<PASSPHRASE>', @p0)), " &
                "(1, 2, ENCRYPTBYPASSPHRASE('altra', @p0)), (1, 3, NULL)", "segreto ")
      Using Conf As New Configurazioni(Db.DBParams)
         Assert.Equal("segreto", Conf.GetValBinary(Configurazioni.TipoConf.Sicurezza, 1))
         ' A wrong pass phrase, a NULL value and a missing row all give an empty string, not an
         ' error.
         Assert.Equal("", Conf.GetValBinary(Configurazioni.TipoConf.Sicurezza, 2))
         Assert.Equal("", Conf.GetValBinary(Configurazioni.TipoConf.Sicurezza, 3))
         Assert.Equal("", Conf.GetValBinary(Configurazioni.TipoConf.Sicurezza, 4))
      End Using
   End Sub

   <Fact>
   Sub Upd_CambiaDatabaseECopia()
      Aggiungi(Configurazioni.TipoConf.Generiche, 4, "", 25)
      Aggiungi(Configurazioni.TipoConf.Generiche, 3, "vecchio", 7)
      Aggiungi(Configurazioni.TipoConf.Fidelity, 2, "x", 0)
      Aggiungi(Configurazioni.TipoConf.Offerte, 2, "", 0)
      Using Conf As New Configurazioni(Db.DBParams)
         Conf.UpdNum(Configurazioni.TipoConf.Generiche, 4, 587)
         ' UpdStr trims the value, keeps the single quote intact and resets ValoreNum to 0, as the
         ' checks on Generiche 3 show.
         Conf.UpdStr(Configurazioni.TipoConf.Generiche, 3, " nuovo's ")
         ' UpdBool stores the flag in ValoreNum and clears Valore, so the old x reads back empty.
         Conf.UpdBool(Configurazioni.TipoConf.Fidelity, 2, True)
         ' UpdItem writes both the text and the number at once.
         Conf.UpdItem(Configurazioni.TipoConf.Offerte, 2, "PRE", 9)
         ' PortaleWEB 2 was never seeded, so UpdNum inserts a missing key instead of failing.
         Conf.UpdNum(Configurazioni.TipoConf.PortaleWEB, 2, 4)
         ' The same checks run on the updating instance and on a new one, which proves the changes
         ' reach the table and the instance's own reads.
         For Each Copia As Configurazioni In {Conf, New Configurazioni(Db.DBParams)}
            Assert.Equal(587, Copia.GetValInt32(Configurazioni.TipoConf.Generiche, 4))
            Assert.Equal("nuovo's", Copia.GetValString(Configurazioni.TipoConf.Generiche, 3))
            Assert.Equal(0L, Copia.GetValInt64(Configurazioni.TipoConf.Generiche, 3))
            Assert.True(Copia.GetValBoolean(Configurazioni.TipoConf.Fidelity, 2))
            Assert.Equal("", Copia.GetValString(Configurazioni.TipoConf.Fidelity, 2))
            Assert.Equal("PRE", Copia.GetValString(Configurazioni.TipoConf.Offerte, 2))
            Assert.Equal(9L, Copia.GetValInt64(Configurazioni.TipoConf.Offerte, 2))
            Assert.Equal(4, Copia.GetValInt32(Configurazioni.TipoConf.PortaleWEB, 2))
         Next
      End Using
   End Sub

   <Fact>
   Sub ItemList_CampiFiltroEOrdinamento()
      Aggiungi(Configurazioni.TipoConf.Fidelity, 2, "b", 0)
      Aggiungi(Configurazioni.TipoConf.Fidelity, 1, "a", 0)
      Aggiungi(Configurazioni.TipoConf.Generiche, 1, "g", 0)
      Using Conf As New Configurazioni(Db.DBParams)
         ' Takes the columns, a filter and a sort; the filter keeps only the two Fidelity rows,
         ' and the descending sort puts Codice 2 before 1.
         Dim dt As DataTable = Conf.ItemList({"CodTipo", "Codice", "Valore"}, "CodTipo = 70", "Codice DESC")
         Assert.Equal({"b", "a"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Valore")))
         Assert.Equal(3, dt.Columns.Count)
         ' Find works on CodTipo plus Codice, so that pair is the returned table's primary key.
         Assert.Equal("a", CStr(dt.Rows.Find({70, 1})("Valore")))
         ' With no arguments, every row comes back.
         Assert.Equal(3, Conf.ItemList().Rows.Count)
      End Using
   End Sub

   <Fact>
   Sub Regole_DefaultEValoriMancanti()
      Aggiungi(Configurazioni.TipoConf.Fidelity, 1, "", 2)
      Aggiungi(Configurazioni.TipoConf.Fidelity, 2, "tieni", 0)
      Aggiungi(Configurazioni.TipoConf.ArtGiacenzePV, 1, "1||3|", 0)
      Aggiungi(Configurazioni.TipoConf.ArtGiacenzePV, 2, "a|b|", 0)
      Using Conf As New Configurazioni(Db.DBParams)
         ' Solo 1 è vero; il Default vale solo se la riga manca.
         Assert.False(Conf.GetValBoolean(Configurazioni.TipoConf.Fidelity, 1, True))
         ' Only ValoreNum 1 counts as true: 2 is false, and text in Valore has no effect.
         Assert.False(Conf.GetValBoolean(Configurazioni.TipoConf.Fidelity, 2, True))
         Assert.True(Conf.GetValBoolean(Configurazioni.TipoConf.Fidelity, 9, True))
         ' Empty pieces between bars are skipped when parsing integers, while GetValArrayString
         ' keeps the trailing empty piece, and a missing row gives one empty string.
         Assert.Equal({1, 3}, Conf.GetValCollectionInteger(Configurazioni.TipoConf.ArtGiacenzePV, 1))
         Assert.Equal({"a", "b", ""}, Conf.GetValArrayString(Configurazioni.TipoConf.ArtGiacenzePV, 2))
         Assert.Equal({""}, Conf.GetValArrayString(Configurazioni.TipoConf.ArtGiacenzePV, 9))
         ' A missing row reads as 0, which GetValDate cannot turn into a date, hence the
         ' FormatException.
         Assert.Equal(0L, Conf.GetValInt64(Configurazioni.TipoConf.Generiche, 9))
         Assert.Throws(Of FormatException)(Function() Conf.GetValDate(Configurazioni.TipoConf.Generiche, 9))
         ' UpdStr fails on Nothing before anything is written, as the new instance below still
         ' reads the old value.
         Assert.Throws(Of NullReferenceException)(Sub() Conf.UpdStr(Configurazioni.TipoConf.Fidelity, 2, Nothing))
      End Using
      Using Conf As New Configurazioni(Db.DBParams)
         Assert.Equal("tieni", Conf.GetValString(Configurazioni.TipoConf.Fidelity, 2))
      End Using
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Db.Dispose()
   End Sub
End Class
