' Stand-in for SQL Server (not the real server): what the SQL engine hands to the TDS layer.

''' <summary>
''' Tipi SQL Server con cui le colonne e i parametri di output vanno al client.
''' </summary>
Public Enum TipoSql
   Int
   BigInt
   SmallInt
   TinyInt
   Bit
   DateTime
   Float
   NVarChar
   VarBinary
   ''' <summary>ROWVERSION o BINARY(8).</summary>
   Binary8
End Enum

Public Class Colonna
   Public Nome As String
   Public Tipo As TipoSql
End Class

''' <summary>
''' Esito di un'istruzione: un result set (Colonne non Nothing) oppure il numero di righe toccate.
''' </summary>
Public Class Esito
   Public Colonne As List(Of Colonna) = Nothing
   Public Righe As New List(Of Object())
   Public RigheToccate As Integer = -1
End Class

''' <summary>
''' Parametro di una chiamata RPC, o di output di una procedura.
''' </summary>
Public Class Parametro
   Public Nome As String
   Public Valore As Object
   Public Output As Boolean
   Public Tipo As TipoSql
End Class
