''' <summary>
''' Runs ProcesoBelremex.ObtenerRespuesta end to end against an in-process ServidorTds that answers
''' from Datos.xml. The shared Servidor field starts that server once, on a free loopback port. Each
''' test instance's constructor then sets the es-ES culture and points the shared connection strings
''' at that server, and this must happen before any request is answered. Responder loads the sample
''' request, lets a test edit it as an XElement and returns the response text. Items and
''' Habitaciones index that response by CodigoAlojamiento and Clave, and ToDictionary throws on a
''' repeated key, so a duplicated hotel or room also fails the test.
''' </summary>
Public Class ProcesoBelremexTests

    Private Shared ReadOnly Servidor As String = IniciarSustituto()

    ''' <summary>Arranca en este proceso el sustituto de SQL Server, puerto libre, con sus datos.</summary>
    Private Shared Function IniciarSustituto() As String
        ' Port 0 makes the OS choose a free port. The listener only reads that port and is stopped
        ' so ServidorTds can bind the same one.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        SqlServer.ServidorTds.Iniciar(puerto, Path.Combine(AppContext.BaseDirectory, "Datos.xml"))
        Return "127.0.0.1," & puerto
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so culture and the static connection strings are
    ''' set again before every test.
    ''' </summary>
    Public Sub New()
        Llamador.PonerCultura()
        Llamador.ApuntarA(Servidor)
    End Sub

    ''' <summary>Petición del ejemplo, cambiada por la prueba; la responde ObtenerRespuesta.</summary>
    Private Shared Function Responder(Optional cambiar As Action(Of XElement) = Nothing) As String
        ' The file is reloaded on every call, so one test's edits never reach another test.
        Dim peticion As XElement = XElement.Load(Path.Combine(AppContext.BaseDirectory, "Peticion.xml"))
        If cambiar IsNot Nothing Then cambiar(peticion)
        Return New ProcesoBelremex().ObtenerRespuesta(peticion.ToString())
    End Function

    ''' <summary>Un ListadoOcupacion de la petición: adultos y la edad de cada niño.</summary>
    Private Shared Function Ocupacion(adultos As Integer, ParamArray edades As Integer()) As XElement
        ' NumeroNinos comes from the number of ages. For example, Ocupacion(1, 4, 6, 9) gives one
        ' adult and three children aged 4, 6 and 9, four people in all.
        Return New XElement("ListadoOcupacion", New XElement("Ocupacion", New XElement("NumeroAdultos", adultos), New XElement("NumeroNinos", edades.Length), edades.Select(Function(e) New XElement("EdadNinos", e))))
    End Function

    Private Shared Function Items(respuesta As String) As Dictionary(Of String, XElement)
        Return XElement.Parse(respuesta).Elements("Item").ToDictionary(Function(i) i.Element("CodigoAlojamiento").Value)
    End Function

    Private Shared Function Habitaciones(listado As XElement) As Dictionary(Of String, XElement)
        Return listado.Elements("Habitacion").ToDictionary(Function(h) h.Element("Clave").Value)
    End Function

    <Fact>
    Public Sub LaBusquedaDevuelveLosHotelesPedidosConPreciosPaquetesEIncidencias()
        Dim hoteles = Items(Responder())

        Assert.Equal({"H1", "H2"}, hoteles.Keys)
        Dim listado As XElement = hoteles("H1").Elements("ListadoOcupaciones").Single()
        Assert.Equal("2", listado.Element("Ocupacion").Element("NumeroAdultos").Value)
        Dim h1 = Habitaciones(listado)
        ' The expected price uses a decimal point even though the constructor sets a culture whose
        ' decimal separator is a comma.
        Assert.Equal("120.5", h1("K1").Element("Precio").Value)
        Assert.Equal("100", h1("K1").Element("PVPminimo").Value)
        Dim incidencia As XElement = h1("K1").Element("ListadoIncidencias").Element("Incidencia")
        ' The incidence dates come out as dd/MM/yyyy, the short date pattern PonerCultura sets.
        Assert.Equal({"01/06/2026", "30/06/2026", "Piscina cerrada"}, incidencia.Elements().Select(Function(e) e.Value))
        Assert.Equal("True", h1("K2").Element("NoReembolsable").Value)
        ' habitación de paquete: el paquete y su fila de noche extra con la Clave y PENSIONEXTRA de esta
        Assert.False(h1.ContainsKey("K3"))
        Assert.Equal("260.75", h1("K4").Element("Precio").Value)
        Assert.Equal("230", h1("K4").Element("PVPminimo").Value)
        Assert.Equal("2 Noche(s) de Escapada en Doble + 1 Noche(s) de Alojamiento en PC", h1("K4").Element("Descripcion").Value)
        Assert.Equal({"T1", "Escapada", "Cena de bienvenida", "Traslados", "2", "1"}, h1("K4").Element("DatosPaquete").Elements().Select(Function(e) e.Value))
        Assert.Equal("A", hoteles("H2").Descendants("Habitacion").Single().Element("Codigo").Value)

        ' With the first Alojamiento removed, only H2's code reaches the search batch. The server
        ' keeps only rows whose CODIGOALOJAMIENTO is named as codigo='...'.
        Assert.Equal({"H2"}, Items(Responder(Sub(p) p.Descendants("Alojamiento").First().Remove())).Keys)
        ' un adulto y tres niños son cuatro personas: caben en las habitaciones de H1, no en el apartamento de tres de H2
        Assert.Equal({"H1"}, Items(Responder(Sub(p) p.Element("ListadoOcupacion").ReplaceWith(Ocupacion(1, 4, 6, 9)))).Keys)
    End Sub

    <Fact>
    Public Sub LaBusquedaPorDestinoDevuelveElHotelDelDestino()
        ' With no hotel codes, the server filters by destination, matching CODIGOMUNICIPIO against
        ' M02. Only H2's rows carry that municipality.
        Dim hoteles = Items(Responder(Sub(p)
                                          p.Element("CodigosAlojamiento").Remove()
                                          p.Add(New XElement("TipoCodigo", "M"), New XElement("CodigoDestino", "M02"))
                                      End Sub))

        Assert.Equal({"H2"}, hoteles.Keys)
    End Sub

    <Fact>
    Public Sub DosOcupacionesUnaConNinoDanDosListadosEnCadaHotel()
        ' The added occupancy goes after the original one. The response keeps that order, so
        ' listados(0) is the two-adult one and listados(1) is the one with the seven-year-old.
        Dim hoteles = Items(Responder(Sub(p) p.Add(Ocupacion(2, 7))))

        Assert.Equal({"H1", "H2"}, hoteles.Keys)
        For Each hotel As XElement In hoteles.Values
            Dim listados = hotel.Elements("ListadoOcupaciones").ToList()
            Assert.Equal(2, listados.Count)
            Assert.Equal("2", listados(0).Element("Ocupacion").Element("NumeroAdultos").Value)
            Assert.Equal("7", listados(1).Element("Ocupacion").Element("EdadNinos").Value)
            Assert.NotEmpty(listados(1).Elements("Habitacion"))
        Next
        Dim segunda = Habitaciones(hoteles("H1").Elements("ListadoOcupaciones")(1))
        Assert.Equal("True", segunda("K2").Element("NoReembolsable").Value)
        Assert.Equal("260.75", segunda("K4").Element("Precio").Value)
        Assert.Equal("2 Noche(s) de Escapada en Doble + 1 Noche(s) de Alojamiento en PC", segunda("K4").Element("Descripcion").Value)

        ' la segunda ocupación no cabe en H2, que sale con la primera sola, como saldría si fuera el primer hotel
        hoteles = Items(Responder(Sub(p) p.Add(Ocupacion(2, 5, 8))))
        Assert.Equal(2, hoteles("H1").Elements("ListadoOcupaciones").Count())
        Assert.Single(hoteles("H2").Elements("ListadoOcupaciones"))
        ' cinco personas en la primera ocupación no caben en ninguna habitación de hotel, aunque quepa la segunda
        Assert.Empty(XElement.Parse(Responder(Sub(p) p.Element("ListadoOcupacion").ReplaceWith(Ocupacion(4, 6), Ocupacion(2)))).Elements())
    End Sub

    <Theory>
    <InlineData("Clave", "mala", "<Errores>Los datos de usuario y clave no son correctos</Errores>")>
    <InlineData("ClaveAgencia", "mala", "<Errores>Los datos de usuario y clave no son correctos</Errores>")>
    <InlineData("FechaEntrada", "mañana", "<Errores>Fechas Incorrectas</Errores>")>
    <InlineData("FechaEntrada", "20260607", "<FechaEntrada>07/06/2026</FechaEntrada>")>
    <InlineData("NumeroAdultos", "0", "<Errores>La Petición No Es Correcta</Errores>")>
    <InlineData("CodigosAlojamiento", "", "<Errores>La Petición No Es Correcta</Errores>")>
    <InlineData("UsuarioAgencia", "200", "<Errores>La Petición No Es Correcta</Errores>")>
    Public Sub LasPeticionesIncorrectasDanSuError(elemento As String, valor As String, esperado As String)
        ' Setting Value replaces all child nodes with text, so the empty CodigosAlojamiento case
        ' drops every hotel code. Single also requires the sample request to hold exactly one
        ' element of each name used.
        Dim respuesta As String = Responder(Sub(p) p.Descendants(elemento).Single().Value = valor)

        Assert.Contains(esperado, respuesta)
    End Sub

End Class
