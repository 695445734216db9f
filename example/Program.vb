''' <summary>
''' Esempio della libreria: una chiamata per ogni area, sul server indicato (default 127.0.0.1,14330).
''' </summary>
Module Program

   Sub Main(ByVal Args As String())
      Dim DBParams As New MSSqlServer.DBParams(If(Args.Length > 0, Args(0), "127.0.0.1,14330"), "Negozio", "sa", "sa")

#Region "Configurazioni"
      Using Conf As New Configurazioni(DBParams)
         ' Each of these lines reads one setting through a different typed getter, and each
         ' addresses it by a TipoConf area plus the constant for that setting.
         Console.WriteLine("Server SMTP: {0}:{1}", Conf.GetValString(Configurazioni.TipoConf.Generiche, Configurazioni.Generiche_SMTPServer),
                           Conf.GetValInt32(Configurazioni.TipoConf.Generiche, Configurazioni.Generiche_SMTPServerPort))
         Console.WriteLine("Parametri scarico: {0}", String.Join(" ", Conf.GetValArrayString(Configurazioni.TipoConf.ImportExport, Configurazioni.ImportExport_CMDScaricoTermParams)))
         Console.WriteLine("Punti vendita selezionati: {0}", String.Join(",", Conf.GetValCollectionInteger(Configurazioni.TipoConf.ArtGiacenzePV, Configurazioni.ArtGiacenzePV_IDsPVSel)))
         Console.WriteLine("Ultima anagrafica tabacchi: {0:dd/MM/yyyy}", Conf.GetValDate(Configurazioni.TipoConf.ArtTabacchi, Configurazioni.ArticoliTabacchi_DataUltimaAnagImp))
         Console.WriteLine("Percentuale aggio: {0}", Conf.GetValDecimal(Configurazioni.TipoConf.ArtTabacchi, Configurazioni.ArticoliTabacchi_PercentualeAgio))
         Console.WriteLine("EMail cliente obbligatoria: {0}", Conf.GetValBoolean(Configurazioni.TipoConf.Fidelity, Configurazioni.Fidelity_ClienteEMailObbligatoria))
         Console.WriteLine("Stringa di identificazione (cifrata): {0}", Conf.GetValBinary(Configurazioni.TipoConf.Sicurezza, Configurazioni.Sicurezza_StringID))
         ' Writes 587 as the SMTP port. The second Using block below reads it back through a new
         ' Configurazioni instance, so what it prints comes from a fresh object.
         Conf.UpdNum(Configurazioni.TipoConf.Generiche, Configurazioni.Generiche_SMTPServerPort, 587)
         ' Only the Codice field is requested, with the filter CodTipo = 0 and the sort Codice.
         ' Only the row count of the result is printed.
         Console.WriteLine("Impostazioni Generiche: {0}", Conf.ItemList({Configurazioni.TableField_Codice}, "CodTipo = 0", "Codice").Rows.Count)
      End Using
      Using Conf As New Configurazioni(DBParams)
         Console.WriteLine("Porta SMTP cambiata: {0}", Conf.GetValInt32(Configurazioni.TipoConf.Generiche, Configurazioni.Generiche_SMTPServerPort))
      End Using
#End Region

#Region "Gestioni"
      Using Gest As New Gestioni(DBParams)
         Console.WriteLine("HoReCa abilitata: {0}", Gest.GetCodAbilitazione(Sydadex.Base.Enumerati.Gestioni.HoReCa))
         ' Sets HoReCa (value 2 in Enumerati.Gestioni, the Codice of its row) to 1. The next block
         ' reads it back on a new Gestioni instance.
         Gest.SetCodAbilitazione(Sydadex.Base.Enumerati.Gestioni.HoReCa, 1)
      End Using
      Using Gest As New Gestioni(DBParams)
         Console.WriteLine("HoReCa abilitata dopo SetCodAbilitazione: {0}", Gest.GetCodAbilitazione(Sydadex.Base.Enumerati.Gestioni.HoReCa))
         ' Nothing is passed for the first two arguments, and the rows are sorted by Ordinamento.
         For Each Row As DataRow In Gest.ItemList(Nothing, Nothing, Gestioni.TableField_Ordinamento).Rows
            Console.WriteLine("   {0} ({1}): {2}", Row(Gestioni.TableField_Descrizione), Row(Gestioni.TableField_DescrModulo), Row(Gestioni.TableField_CodAbilitazioneEncoded))
         Next
      End Using
#End Region

#Region "LogFlussi"
      Using Log As New LogFlussi(DBParams)
         ' Three flows are logged. Days 1 and 2 of December 2026 go to IDPV 1 and day 3 goes to
         ' IDPV 2, each at 08:30, with DataFlusso one hour earlier at 07:30.
         For i As Integer = 1 To 3
            Dim Item As LogFlussi.LogFlusso
            Item.SetDefault()
            Item.IDPV = If(i = 3, 2, 1)
            Item.CodTipo = LogFlussi.Tipo.VarArt
            Item.Data = New DateTime(2026, 12, i, 8, 30, 0)
            Item.DataFlusso = Item.Data.AddHours(-1)
            Log.AddItem(Item)
            Console.WriteLine("Log registrato: ID {0}", Item.ID)
         Next
         ' The key used here is IDPV 1, VarArt, 1 December 2026 at 08:30. It matches the item
         ' written in the first loop pass, and the ID found for it is what SetExportFlag receives.
         Log.SetExportFlag(Log.GetItemID(1, LogFlussi.Tipo.VarArt, New DateTime(2026, 12, 1, 8, 30, 0)))
         For Each Row As DataRow In Log.ItemList(Nothing, Nothing, LogFlussi.TableField_Data).Rows
            Console.WriteLine("   {0} {1} {2:dd/MM/yyyy HH:mm} {3} esportato {4}", Row(LogFlussi.TableField_ID), Row(LogFlussi.TableField_DescrPV),
                              Row(LogFlussi.TableField_Data), Row(LogFlussi.TableField_DescrTipo), Row(LogFlussi.TableField_FLEsportato))
         Next
         ' The line prints three separate results: a count filtered on CodPV = 'PV01',
         ' GetPageCount(2), and the IDs from GetPageIDs(2, 2) joined with commas.
         Console.WriteLine("Log del PV01: {0}, pagine da 2: {1}, pagina 2: {2}", Log.Count("CodPV = 'PV01'"), Log.GetPageCount(2),
                           String.Join(",", Log.GetPageIDs(2, 2)))
      End Using
#End Region

#Region "ToolbarComandi"
      Using Toolbar As New ToolbarComandi(DBParams)
         Dim Comandi As New List(Of ToolbarComandi.Comando)
         For Each Voce As String() In {New String() {"notepad", "Note"}, New String() {"calc", "Calcolatrice"}}
            Dim Item As New ToolbarComandi.Comando
            Item.SetDefault()
            Item.Casuale = Voce(0)
            Item.Descrizione = Voce(1)
            ' Comandi.Count is read before the item is added to the list, so notepad gets
            ' Posizione 1 and calc gets Posizione 2.
            Item.Posizione = CByte(Comandi.Count + 1)
            Toolbar.AddItem(Item)
            Comandi.Add(Item)
         Next
         ' CambiaPosizione(2, 1) runs before the listing. The listing is sorted by Posizione, so
         ' the printed order is the one after this call.
         Toolbar.CambiaPosizione(2, 1)
         For Each Row As DataRow In Toolbar.ItemList(Nothing, Nothing, ToolbarComandi.TableField_Posizione).Rows
            Console.WriteLine("   {0}. {1} ({2})", Row(ToolbarComandi.TableField_Posizione), Row(ToolbarComandi.TableField_Descrizione), Row(ToolbarComandi.TableField_DescrStileEsecuzione))
         Next
         ' Takes the notepad command kept in Comandi and empties its Descrizione. The value
         ' printed is what CheckItem returns for a command with no description.
         Dim Vuoto As ToolbarComandi.Comando = Comandi(0)
         Vuoto.Descrizione = String.Empty
         Console.WriteLine("Comando senza descrizione: {0}", Toolbar.CheckItem(Vuoto))
      End Using
#End Region
   End Sub

End Module
