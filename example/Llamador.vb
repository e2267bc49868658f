' El llamador: LANBEVIK_SERVIDOR=127.0.0.1,14330 dotnet run --project example -- example/Peticion.xml
Public Module Llamador

    Sub Main(args As String())
        Dim servidor As String = Environment.GetEnvironmentVariable("LANBEVIK_SERVIDOR")
        If String.IsNullOrEmpty(servidor) Then
            Console.Error.WriteLine("LANBEVIK_SERVIDOR must name the SQL Server, e.g. 127.0.0.1,14330")
            Environment.Exit(1)
        End If
        PonerCultura()
        ApuntarA(servidor)
        Console.WriteLine(New ProcesoBelremex().ObtenerRespuesta(File.ReadAllText(args(0))))
    End Sub

    ''' <summary>La cultura es-ES que supone la biblioteca: fechas dd/mm/yyyy, días en español, coma decimal.</summary>
    Public Sub PonerCultura()
        Dim cultura As New CultureInfo("es-ES")
        cultura.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        CultureInfo.CurrentCulture = cultura
    End Sub

    ''' <summary>Apunta las dos cadenas de conexión compartidas al servidor dado; solo cambia su Data Source.</summary>
    Public Sub ApuntarA(servidor As String)
        ProcesoBelremex.cad_conexion_produccion = New SqlConnectionStringBuilder(ProcesoBelremex.cad_conexion_produccion) With {.DataSource = servidor}.ConnectionString
        ProcesoBelremex.cad_conexion_servidor0 = New SqlConnectionStringBuilder(ProcesoBelremex.cad_conexion_servidor0) With {.DataSource = servidor}.ConnectionString
    End Sub

End Module
