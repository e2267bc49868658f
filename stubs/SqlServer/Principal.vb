' Arranque del sustituto de SQL Server (no el servidor real): dotnet run --project stubs/SqlServer [puerto, 14330]
Module Principal

    Sub Main(args As String())
        Dim puerto As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        ServidorTds.Iniciar(puerto, Path.Combine(AppContext.BaseDirectory, "Datos.xml"))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & puerto)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
