''' <summary>
''' Checks LogFlussi, which adds, reads, counts, pages, flags and deletes entries of the LogFlussi
''' table and lists them through a view joined with PuntiVendita. The constructor seeds two sales
''' points before it creates the LogFlussi instance that each test shares. Dispose releases that
''' instance before it shuts the database down.
''' </summary>
Public Class LogFlussiTests
   Implements IDisposable

   Private ReadOnly Db As New Database
   Private ReadOnly Log As LogFlussi

   Sub New()
      Db.Esegui("INSERT INTO PuntiVendita (IDPV, CodPV, Descrizione) VALUES (1, 'PV01', 'Centro'), (2, 'PV02', 'Stazione')")
      Log = New LogFlussi(Db.DBParams)
   End Sub

   ''' <summary>
   ''' Registra una voce per ogni giorno indicato di dicembre 2026, alle 8:30.
   ''' </summary>
   Private Function Registra(ByVal IDPV As Integer, ParamArray Giorni As Integer()) As Long()
      ' Each entry gets the IDPV, a type, a Data on the given day with 120 milliseconds, and a
      ' DataFlusso on the same day of the previous month; AddItem writes the new ID back into
      ' Item, and the IDs are collected in argument order.
      Return Giorni.Select(Function(g)
                              Dim Item As LogFlussi.LogFlusso
                              Item.SetDefault()
                              Item.IDPV = IDPV
                              Item.CodTipo = LogFlussi.Tipo.OffDaAttivare
                              Item.Data = New DateTime(2026, 12, g, 8, 30, 0, 120)
                              Item.DataFlusso = New DateTime(2026, 11, g)
                              Log.AddItem(Item)
                              Return Item.ID
                           End Function).ToArray()
   End Function

   <Fact>
   Sub AddItem_RestituisceIlNuovoID()
      Dim IDs As Long() = Registra(1, 1, 2)
      Assert.True(IDs(1) > IDs(0) AndAlso IDs(0) > 0)
      Assert.Equal(2, CInt(Db.Esegui("SELECT COUNT(*) FROM LogFlussi WHERE IDPV = 1")))
   End Sub

   <Fact>
   Sub GetItem_GetItemID_GetItemIDs()
      ' Days 3, 1 and 2 in that order, so IDs(1) has the earliest Data and IDs(2) the next one.
      Dim IDs As Long() = Registra(2, 3, 1, 2)
      Dim Item As LogFlussi.LogFlusso = Log.GetItem(IDs(0))
      Assert.Equal({IDs(0), 2L, CLng(LogFlussi.Tipo.OffDaAttivare)}, {Item.ID, CLng(Item.IDPV), CLng(Item.CodTipo)})
      ' The milliseconds survive the round trip.
      Assert.Equal(New DateTime(2026, 12, 3, 8, 30, 0, 120), Item.Data)
      Assert.Equal(#11/3/2026#, Item.DataFlusso)
      ' An unknown ID and an unmatched search both return -1 instead of failing.
      Assert.Equal(-1L, Log.GetItem(999).ID)
      ' GetItemID matches IDPV, type and Data exactly, so the same Data with the other IDPV gives
      ' -1.
      Assert.Equal(IDs(2), Log.GetItemID(2, LogFlussi.Tipo.OffDaAttivare, New DateTime(2026, 12, 2, 8, 30, 0, 120)))
      Assert.Equal(-1L, Log.GetItemID(1, LogFlussi.Tipo.OffDaAttivare, New DateTime(2026, 12, 2, 8, 30, 0, 120)))
      ' The filter keeps the first two days, and the sort orders them by Data.
      Assert.Equal({IDs(1), IDs(2)}, Log.GetItemIDs("Data < '20261203'", "Data"))
   End Sub

   <Fact>
   Sub ItemList_Count_DallaVista()
      Registra(1, 1, 2)
      Dim ID As Long = Registra(2, 3)(0)
      ' The view adds CodPV, DescrPV and the type's name as DescrTipo, and the table's key is the
      ' ID.
      Dim dt As DataTable = Log.ItemList(Nothing, "CodPV = 'PV02'")
      Assert.Equal(New Object() {"PV02", "Stazione", "OffDaAttivare"}, {dt.Rows(0)("CodPV"), dt.Rows(0)("DescrPV"), dt.Rows(0)("DescrTipo")})
      Assert.NotNull(dt.Rows.Find(ID))
      Assert.Equal(2, Log.Count("IDPV = 1"))
      Assert.Equal(3, Log.Count())
   End Sub

   <Fact>
   Sub GetPageCount_GetPageIDs()
      Assert.Equal(0, Log.GetPageCount(2))
      ' IDs(0) has day 5 down to IDs(4) with day 1, and five entries make 3 pages of 2 or 1 page
      ' of 5.
      Dim IDs As Long() = Registra(1, 5, 4, 3, 2, 1)
      Assert.Equal(3, Log.GetPageCount(2))
      Assert.Equal(1, Log.GetPageCount(5))
      ' Pages count from 1, so page 2 of size 2 returns IDs(2) and IDs(1) as strings; with Data
      ' DESC, page 3 is the partial last page holding only IDs(4), and page 4 is empty.
      Assert.Equal({IDs(2).ToString(), IDs(1).ToString()}, Log.GetPageIDs(2, 2))
      Assert.Equal({IDs(4).ToString()}, Log.GetPageIDs(3, 2, Nothing, "Data DESC"))
      Assert.Empty(Log.GetPageIDs(4, 2))
   End Sub

   <Fact>
   Sub SetExportFlag_SegnaLaVoce()
      Dim IDs As Long() = Registra(1, 1, 2)
      Log.SetExportFlag(IDs(1))
      Assert.Equal({IDs(1)}, Log.GetItemIDs("FLEsportato = 1"))
   End Sub

   <Fact>
   Sub DelItem_CancellaLaVoce()
      Dim IDs As Long() = Registra(1, 1, 2)
      Log.DelItem(IDs(0))
      Assert.Equal({IDs(1)}, Log.GetItemIDs())
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Log.Dispose()
      Db.Dispose()
   End Sub
End Class
