Namespace Global.Sydadex.DB.SqlServer

   ''' <summary>
   ''' Definisce la chiamata di una stored procedure.
   ''' </summary>
   Public Class SqlDBStoredProc

#Region "Exported"
      Public ReadOnly Name As String
      ''' <summary>
      ''' Parametro di output con il TimeStamp della riga (rowversion).
      ''' </summary>
      Public ReadOnly TimeStampParam As String
      ''' <summary>
      ''' Parametro di output con l'ID della riga.
      ''' </summary>
      Public ReadOnly IDParam As String
      Public ParamNames As String()
      Public ParamValues As Object()
      Public IDFieldValue As Object = Nothing
      Public TimeStampFieldValue As Object = Nothing
#End Region

#Region "Inizializzazione"
      Sub New(ByVal Name As String, Optional ByVal TimeStampParam As String = Nothing, Optional ByVal IDParam As String = Nothing)
         Me.Name = Name
         Me.TimeStampParam = TimeStampParam
         Me.IDParam = IDParam
      End Sub
#End Region

   End Class

End Namespace
