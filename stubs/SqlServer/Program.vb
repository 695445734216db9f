' Stand-in for SQL Server (not the real server): dotnet run --project stubs/SqlServer -- PORT FILE.sql...
Module Program
   Sub Main(ByVal Args As String())
      Dim Motore As New Motore
      For Each File As String In Args.Skip(1)
         Motore.EseguiFile(File)
      Next
      Dim Server As New Server(Motore, CInt(Args(0)))
      Server.Avvia()
      Console.WriteLine("Stand-in for SQL Server listening on 127.0.0.1,{0}", Server.Porta)
      Threading.Thread.Sleep(Threading.Timeout.Infinite)
   End Sub
End Module
