''' <summary>
''' Checks ToolbarComandi, which stores toolbar commands in TPPos_ToolbarComandi, lists them through
''' a view and keeps their Posizione values contiguous when one is moved. Updates and deletes are
''' guarded by the row's TimeStamp. Comando is copied on assignment, and the concurrency tests rely
''' on that to keep a stale copy. Each test gets a new database and ToolbarComandi, and Dispose
''' releases the toolbar first.
''' </summary>
Public Class ToolbarComandiTests
   Implements IDisposable

   Private ReadOnly Db As New Database
   Private ReadOnly Toolbar As ToolbarComandi

   Sub New()
      Toolbar = New ToolbarComandi(Db.DBParams)
   End Sub

   ''' <summary>
   ''' Fills the required Descrizione and Casuale, so CheckItem would pass, and returns the copy
   ''' into which AddItem wrote the ID and TimeStamp.
   ''' </summary>
   Private Function Aggiungi(ByVal Casuale As String, ByVal Posizione As Byte) As ToolbarComandi.Comando
      Dim Item As New ToolbarComandi.Comando
      Item.SetDefault()
      Item.Casuale = Casuale
      Item.Descrizione = "Avvia " & Casuale
      Item.Posizione = Posizione
      Toolbar.AddItem(Item)
      Return Item
   End Function

   Private Function Posizioni() As String
      ' The Comando column holds the Casuale values, joined in Posizione order, for example
      ' a,d,b,c.
      Return String.Join(",", Toolbar.ItemList({"Comando"}, Nothing, "Posizione").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
   End Function

   <Fact>
   Sub AddItem_RestituisceIDETimeStamp()
      Dim Primo As ToolbarComandi.Comando = Aggiungi("calc", 1)
      Dim Secondo As ToolbarComandi.Comando = Aggiungi("notepad", 2)
      Assert.True(Secondo.ID > Primo.ID AndAlso Primo.ID > 0)
      ' TimeStamp is the row's 8-byte version, and TimeStampCol reads it back unchanged.
      Assert.Equal(8, CType(Primo.TimeStamp, Byte()).Length)
      Assert.Equal(Primo.TimeStamp, Db.Esegui("SELECT TimeStampCol FROM TPPos_ToolbarComandi WHERE IDComando = @p0", Primo.ID))
   End Sub

   <Fact>
   Sub GetItem_LeggeTuttiICampi()
      Dim Item As New ToolbarComandi.Comando With {.Casuale = "cmd", .Parametri = "/c dir", .StileEsecuzione = AppWinStyle.MaximizedFocus, .TempoAttesa = 30,
         .Posizione = 200, .Descrizione = "Elenco", .ToolTip = "Elenca", .Icona = "dir.ico", .FLAttivo = False, .FLAttendiTermine = True, .WaitMsg = "Attendere", .FLOnlyAdmin = True}
      Toolbar.AddItem(Item)
      Dim Letto As ToolbarComandi.Comando = Toolbar.GetItem(Item.ID)
      ' Every field survives the round trip; TimeStamp is compared first and then copied across so
      ' the two structures compare equal.
      Assert.Equal(Item.TimeStamp, Letto.TimeStamp)
      Letto.TimeStamp = Item.TimeStamp
      Assert.Equal(Item, Letto)
      ' A missing ID gives back an item whose ID is -1.
      Assert.Equal(-1, Toolbar.GetItem(Item.ID + 1).ID)
   End Sub

   <Fact>
   Sub UpdItem_ConTimeStamp()
      Dim Item As ToolbarComandi.Comando = Aggiungi("calc", 1)
      Dim Vecchio As Object = Item.TimeStamp
      Item.Descrizione = "Calcolatrice"
      Toolbar.UpdItem(Item)
      ' A successful UpdItem writes the new TimeStamp back into Item.
      Assert.NotEqual(Vecchio, Item.TimeStamp)
      Assert.Equal(Item.TimeStamp, Toolbar.GetItem(Item.ID).TimeStamp)
      Dim Superato As ToolbarComandi.Comando = Item
      Superato.TimeStamp = Vecchio
      Superato.Descrizione = "Superato"
      ' With the old TimeStamp the update is skipped without an error, so the stored description
      ' stays Calcolatrice.
      Toolbar.UpdItem(Superato)
      Assert.Equal("Calcolatrice", Toolbar.GetItem(Item.ID).Descrizione)
   End Sub

   <Fact>
   Sub DelItem_ConTimeStamp()
      Dim Item As ToolbarComandi.Comando = Aggiungi("calc", 1)
      Dim Superato As ToolbarComandi.Comando = Item
      Toolbar.UpdItem(Item)
      ' Superato still holds the TimeStamp from before UpdItem, so this delete does nothing, and
      ' only the delete with the current TimeStamp succeeds.
      Toolbar.DelItem(Superato)
      Assert.Equal(Item.ID, Toolbar.GetItem(Item.ID).ID)
      Toolbar.DelItem(Item)
      Assert.Equal(-1, Toolbar.GetItem(Item.ID).ID)
   End Sub

   <Fact>
   Sub ItemList_DallaVista()
      Dim Item As ToolbarComandi.Comando = Aggiungi("calc", 1)
      Item.StileEsecuzione = AppWinStyle.MinimizedNoFocus
      Toolbar.UpdItem(Item)
      Aggiungi("notepad", 2)
      Dim dt As DataTable = Toolbar.ItemList(Nothing, "FLAttivo = 1", "Posizione DESC")
      ' DescrStileEsecuzione is the AppWinStyle name; SetDefault gives NormalFocus, and Posizione
      ' DESC puts notepad first.
      Assert.Equal({"NormalFocus", "MinimizedNoFocus"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(ToolbarComandi.TableField_DescrStileEsecuzione)))
   End Sub

   <Fact>
   Sub CambiaPosizione_SpostaEScalaGliAltri()
      Aggiungi("a", 1)
      Aggiungi("b", 2)
      Aggiungi("c", 3)
      Aggiungi("d", 4)
      ' Moving position 4 to 2 pushes b and c down by one, moving 1 to 3 pulls the two in between
      ' up by one, and a position with no command changes nothing, so positions stay 1 to 4.
      Toolbar.CambiaPosizione(4, 2)
      Assert.Equal("a,d,b,c", Posizioni())
      Toolbar.CambiaPosizione(1, 3)
      Assert.Equal("d,b,a,c", Posizioni())
      Toolbar.CambiaPosizione(9, 1)
      Assert.Equal("d,b,a,c", Posizioni())
      Assert.Equal("1,2,3,4", String.Join(",", Toolbar.ItemList({"Posizione"}, Nothing, "Posizione").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
   End Sub

   <Fact>
   Sub CheckItem_TreEsiti()
      Dim Item As New ToolbarComandi.Comando
      Item.SetDefault()
      ' Descrizione is checked before Casuale, so an empty item reports the missing description
      ' first.
      Assert.Equal(ToolbarComandi.CheckItemResult.DescrizioneObbligatoria, Toolbar.CheckItem(Item))
      Item.Descrizione = "Calcolatrice"
      Assert.Equal(ToolbarComandi.CheckItemResult.ComandoObbligatorio, Toolbar.CheckItem(Item))
      Item.Casuale = "calc"
      Assert.Equal(ToolbarComandi.CheckItemResult.OK, Toolbar.CheckItem(Item))
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Toolbar.Dispose()
      Db.Dispose()
   End Sub
End Class
