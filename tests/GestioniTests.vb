Imports Sydadex.Base

''' <summary>
''' Checks Gestioni, which reads and writes the enabling code of each row of the Gestioni table and
''' lists those rows together with their module description. The code is stored encrypted with
''' ENCRYPTBYPASSPHRASE. The constructor seeds two modules and three gestioni whose Codice values
''' match the Enumerati.Gestioni members used below, and Abilita writes an encrypted code straight
''' to the table without going through the class.
''' </summary>
Public Class GestioniTests
   Implements IDisposable

   Private ReadOnly Db As New Database

   Sub New()
      Db.Esegui("INSERT INTO Moduli (IDModulo, Descrizione) VALUES (1, 'Vendite'), (2, 'Ristorazione')")
      Db.Esegui("INSERT INTO Gestioni (IDModulo, Codice, Descrizione, Ordinamento) VALUES (1, 1, 'Fidelity', 2), (2, 2, 'HoReCa', 1), (1, 3, 'Ordini', 3)")
   End Sub

   Private Sub Abilita(ByVal Codice As Integer, ByVal PassPhrase As String, ByVal CodAbilitazione As String)
      Db.Esegui("UPDATE Gestioni SET CodAbilitazione = ENCRYPTBYPASSPHRASE(@p0, @p1) WHERE Codice = @p2", PassPhrase, CodAbilitazione, Codice)
   End Sub

   <Fact>
   Sub GetCodAbilitazione_LeggeIlCodiceDecifrato()
      ' The pass phrase is the Codice as text, and a decrypted 1 means enabled; a row with no code
      ' reads as not enabled.
      Abilita(2, "2", "1")
      Using Gest As New Gestioni(Db.DBParams)
         Assert.True(Gest.GetCodAbilitazione(Enumerati.Gestioni.HoReCa))
         Assert.False(Gest.GetCodAbilitazione(Enumerati.Gestioni.Fidelity))
      End Using
   End Sub

   <Fact>
   Sub GetCodAbilitazione_SenzaCodiceValidoNonAbilitata()
      ' Value 0, a code encrypted with another row's pass phrase and a deleted row all read as not
      ' enabled, without errors.
      Abilita(1, "1", "0")
      Abilita(2, "1", "1")
      Db.Esegui("DELETE FROM Gestioni WHERE Codice = 3")
      Using Gest As New Gestioni(Db.DBParams)
         Assert.False(Gest.GetCodAbilitazione(Enumerati.Gestioni.Fidelity))
         Assert.False(Gest.GetCodAbilitazione(Enumerati.Gestioni.HoReCa))
         Assert.False(Gest.GetCodAbilitazione(Enumerati.Gestioni.OrdiniCliente))
      End Using
   End Sub

   <Fact>
   Sub SetCodAbilitazione_UnaNuovaIstanzaLaVede()
      Using Gest As New Gestioni(Db.DBParams)
         ' Setting 1 and then 0 leaves OrdiniCliente disabled, so each call overwrites the stored
         ' code, and a new instance sees the result.
         Gest.SetCodAbilitazione(Enumerati.Gestioni.Fidelity, 1)
         Gest.SetCodAbilitazione(Enumerati.Gestioni.OrdiniCliente, 1)
         Gest.SetCodAbilitazione(Enumerati.Gestioni.OrdiniCliente, 0)
      End Using
      Using Gest As New Gestioni(Db.DBParams)
         Assert.True(Gest.GetCodAbilitazione(Enumerati.Gestioni.Fidelity))
         Assert.False(Gest.GetCodAbilitazione(Enumerati.Gestioni.OrdiniCliente))
      End Using
   End Sub

   <Fact>
   Sub ItemList_ConModuloEFlagDecifrato()
      Using Gest As New Gestioni(Db.DBParams)
         Gest.SetCodAbilitazione(Enumerati.Gestioni.HoReCa, 1)
         ' Nothing for the fields returns all of them, and sorting on Ordinamento puts HoReCa (1)
         ' before Fidelity (2).
         Dim dt As DataTable = Gest.ItemList(Nothing, "IDModulo = 2 OR Codice = 1", Gestioni.TableField_Ordinamento)
         Assert.Equal({"HoReCa", "Fidelity"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(Gestioni.TableField_Descrizione)))
         Assert.Equal("Ristorazione", CStr(dt.Rows(0)(Gestioni.TableField_DescrModulo)))
         ' CodAbilitazioneEncoded holds the decrypted flag, or DBNull where no code was ever set.
         Assert.True(CBool(dt.Rows(0)(Gestioni.TableField_CodAbilitazioneEncoded)))
         Assert.True(IsDBNull(dt.Rows(1)(Gestioni.TableField_CodAbilitazioneEncoded)))
         Assert.Equal(Gestioni.TableField_ID, dt.PrimaryKey.Single().ColumnName)
      End Using
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Db.Dispose()
   End Sub
End Class
