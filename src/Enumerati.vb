Namespace Global.Sydadex.Base

   Public NotInheritable Class Enumerati

      ''' <summary>
      ''' Gestioni del programma: i valori sono il campo Codice della tabella Gestioni.
      ''' </summary>
      Public Enum Gestioni As Integer
         Fidelity = 1
         HoReCa = 2
         OrdiniCliente = 3
      End Enum

   End Class

End Namespace
