Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml

''' <summary>
''' Answers an XML request for accommodation availability by dates and returns the reply as one XML
''' string. ObtenerRespuesta drives a fixed chain of four steps. ObtenerInfoPeticion parses the
''' request into instance fields. LoginAgencia checks the platform credentials and the optional
''' agency credentials against SQL Server. RealizaBusqueda runs one or two generated queries into
''' DsOcupacion, and GeneraRespuesta turns those rows into Item elements. The steps pass data only
''' through shared fields, so they must run in that order; a failing step sets Fallo and returns
''' False, and ObtenerRespuesta maps Fallo to one of four fixed error documents.
''' </summary>
Public Class ProcesoBelremex

    ''' <summary>
    ''' Cadena de conexion para BELREMEX
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared cad_conexion_produccion As String = "Data Source=203.0.113.25;Initial Catalog=BelreMex;Persist Security Info=True;User ID=xml;Password=PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Read connection for the platform credential check, the agency lookup, the program lookup and
    ''' the search itself. LoginAgencia and RealizaBusqueda open it just before each query and close
    ''' it right after, and the search fills leave opening and closing to SqlDataAdapter.
    ''' </summary>
    Private Conexion As New SqlConnection(cad_conexion_produccion)
    ''' <summary>
    ''' Cadena de conexion para el SERVIDOR0
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared cad_conexion_servidor0 As String = "Data Source=203.0.113.60;Initial Catalog=BdBelremex;Persist Security Info=True;User ID=xml;Password=PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Second connection, used only by LoginAgencia to stamp UltimaPeticion. The credential check
    ''' runs on Conexion, so this UPDATE changes a row only when the same Usuario and Clave pair
    ''' also exists in this database; when it does not, the UPDATE affects no rows and raises no
    ''' error.
    ''' </summary>
    Private ConexionServidor0 As New SqlConnection(cad_conexion_servidor0)


    ''' <summary>
    ''' USUARIO de BELREMEX
    ''' </summary>
    ''' <remarks></remarks>
    Private Usuario As String = ""
    ''' <summary>
    ''' CLAVE de BELREMEX
    ''' </summary>
    ''' <remarks></remarks>
    Private Clave As String = ""
    ''' <summary>
    ''' USUARIO de la AGENCIA
    ''' </summary>
    ''' <remarks></remarks>
    Private UsuarioAgencia As String = ""
    ''' <summary>
    ''' CODIGO de la Agencia
    ''' </summary>
    ''' <remarks></remarks>
    Private ClaveAgencia As String = ""
    ''' <summary>
    ''' EL codigo de la agencia a facturar en el caso que cuente con userid
    ''' </summary>
    ''' <remarks></remarks>
    Private AgenciaFacturar As String = ""
    ''' <summary>
    ''' Tipo de Agencia(M=Minorista || Individual, T=Mayorista || Mayorista)
    ''' </summary>
    ''' <remarks></remarks>
    Private Tipo As String = ""
    ''' <summary>
    ''' Codigo de producto
    ''' </summary>
    ''' <remarks></remarks>
    Private CodigoDestino As String = ""
    ''' <summary>
    ''' Tipo de Destino
    ''' </summary>
    ''' <remarks></remarks>
    Private TipoDestino As String = ""
    ''' <summary>
    ''' Fecha de Entrada
    ''' </summary>
    ''' <remarks></remarks>
    Private FechaEntrada As String = ""
    ''' <summary>
    ''' Fecha de salida
    ''' </summary>
    ''' <remarks></remarks>
    Private FechaSalida As String = ""
    ''' <summary>
    ''' Tipo de busqueda a realizar Inmediata o teorica o ambas
    ''' </summary>
    ''' <remarks></remarks>
    Private Disponibilidad As String = ""
    ''' <summary>
    ''' Colección de Codigos de Alojamientos
    ''' </summary>
    ''' <remarks></remarks>
    Private Colalojamientos As New Collection
    ''' <summary>
    ''' Colección de resultados por alojamientos
    ''' </summary>
    ''' <remarks></remarks>
    Private ColResulAloja As New Collection
    ''' <summary>
    ''' Coleccion de categorias de alojamiento
    ''' </summary>
    ''' <remarks></remarks>
    Private ColCategorias As New Collection
    ''' <summary>
    ''' Coleccion de tipos de pension de alojamiento
    ''' </summary>
    ''' <remarks></remarks>
    Private ColPensiones As New Collection
    ''' <summary>
    ''' Coleccion de Caracteristicas de Alojamientos
    ''' </summary>
    ''' <remarks></remarks>
    Private ColCaracteristicas As New Collection
    ''' <summary>
    ''' Coleccion de Tipos de Alojamientos
    ''' </summary>
    ''' <remarks></remarks>
    Private ColTiposAlojamiento As New Collection
    ''' <summary>
    ''' Coleccion de Ocupaciones
    ''' </summary>
    ''' <remarks></remarks>
    Private ColOcupacion As New Collection

    ''' <summary>
    ''' Occupancy 1 counts are stored as strings and converted with CInt at each use. The plain
    ''' fields hold what the request sent; the TMP fields hold the normalised figures passed to the
    ''' query. Pax3 and Pax4 become "1" for a third and a fourth adult, and Edad1 to Edad4 hold up
    ''' to four child ages. OC1_Individual is never assigned, so it stays "0", and only
    ''' OC1_IndividualTMP can mark a single guest.
    ''' </summary>
    Private OC1_Adultos As String = "0"
    Private OC1_Ninos As String = "0"
    Private OC1_Individual As String = "0"
    Private OC1_AdultosTMP As String = "0"
    Private OC1_NinosTMP As String = "0"
    Private OC1_IndividualTMP As String = "0"
    Private OC1_Pax3 As String = "0"
    Private OC1_Pax4 As String = "0"
    Private OC1_Edad1 As String = ""
    Private OC1_Edad2 As String = ""
    Private OC1_Edad3 As String = ""
    Private OC1_Edad4 As String = ""
    ''' <summary>
    ''' Same layout for the second occupancy. These fields keep their defaults unless the request
    ''' carries a second ListadoOcupacion element, and in that case they normalise to zero adults
    ''' and zero singles.
    ''' </summary>
    Private OC2_Adultos As String = "0"
    Private OC2_Ninos As String = "0"
    Private OC2_Individual As String = "0"
    Private OC2_AdultosTMP As String = "0"
    Private OC2_NinosTMP As String = "0"
    Private OC2_IndividualTMP As String = "0"
    Private OC2_Pax3 As String = "0"
    Private OC2_Pax4 As String = "0"
    Private OC2_Edad1 As String = ""
    Private OC2_Edad2 As String = ""
    Private OC2_Edad3 As String = ""
    Private OC2_Edad4 As String = ""
    Private EdadNinos As String = ""
    Private CadenaXML As String = ""
    Private ConsultaSQL As StringBuilder
    Private ConsultaSQL2 As StringBuilder
    ''' <summary>
    ''' Per-accommodation flag used by GeneraRespuesta. It makes the second-occupancy rooms be
    ''' written once, on the first qualifying Ocupacion1 row of that accommodation, even when the
    ''' accommodation spans several rows. It is reset whenever the accommodation code changes.
    ''' </summary>
    Private SEGUNDAOCUPACIONLISTA As Boolean
    ''' <summary>
    ''' Starts True. It becomes False only when agency credentials were given and no
    ''' agenciasdisponibilidad row matched them, and LoginAgencia then fails with ClavesIncorrectas.
    ''' </summary>
    Private PUEDOHACERBUSQUEDA As Boolean = True
    ''' <summary>
    ''' Number of occupancies read: 0 before parsing, 1 after the first ListadoOcupacion and 2 once
    ''' any further one appears. A third or later element overwrites the OC2 fields. A request
    ''' without any element leaves 0, and validation rejects it because occupancy 1 then has no
    ''' adults and no single guest.
    ''' </summary>
    Private Ocupacion As Integer
    Private Comando As SqlCommand
    Private Dr As SqlDataReader
    Private Da As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Receives the tables filled by RealizaBusqueda. SqlDataAdapter names the first result set of
    ''' each query "Ocupacion1" or "Ocupacion2", and any second result set "Ocupacion11" or
    ''' "Ocupacion21". GeneraRespuesta reads those second tables as the companion rows for package
    ''' offers.
    ''' </summary>
    Private DsOcupacion As New DataSet
    ''' <summary>
    ''' CODIGO DEL PROVEEDOR
    ''' </summary>
    ''' <remarks></remarks>
    Private CodigoAgencia As Integer
    ''' <summary>
    ''' First CODIGOPROGRAMA returned by the program lookup in RealizaBusqueda. It stays Nothing
    ''' when no row matches and is passed that way to the query generator.
    ''' </summary>
    Private CodigoPrograma As String
    Private ROW As DataRow
    ''' <summary>
    ''' Reason for the last failure, read only by ObtenerRespuesta. Its default value 0 is
    ''' PeticionIncorrecta.
    ''' </summary>
    Private Fallo As Errores
    ''' <summary>
    ''' Each value selects one of the four fixed error documents returned by ObtenerRespuesta.
    ''' </summary>
    Enum Errores
        PeticionIncorrecta = 0
        OcupacionIncorrecta = 1
        FechasIncorrectas = 2
        ClavesIncorrectas = 3
    End Enum
    ''' <summary>
    ''' Error replies are returned verbatim in place of a result list. They use the same root
    ''' element as a successful reply, so a client receives the same document type whether the
    ''' search worked or not.
    ''' </summary>
    Private ErrorPeticionIncorrecta As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
                                " <BelreMex_ListadoFecha>" & _
                                    "<Errores>La Petición No Es Correcta</Errores>" & _
                                "</BelreMex_ListadoFecha>"
    Private ErrorOcupacionIncorrecta As String = "<?xml version='1.0' encoding='UTF-8'?>Ocupacion Incorrecta <BelreMex_ListadoFecha>" & _
                                "</BelreMex_ListadoFecha>"
    Private ErrorFechasIncorrectas As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
                            " <BelreMex_ListadoFecha>" & _
                                "<Errores>Fechas Incorrectas</Errores>" & _
                            "</BelreMex_ListadoFecha>"
    Private ErrorClavesIncorrectas As String = "<?xml version='1.0' encoding='UTF-8'?>" & _
                        " <BelreMex_ListadoFecha>" & _
                            "<Errores>Los datos de usuario y clave no son correctos</Errores>" & _
                        "</BelreMex_ListadoFecha>"


    ''' <summary>
    ''' Función que obtiene toda la información enviada por el proveedor,
    ''' la información obtenida se guarda en propiedades a traves de el 
    ''' string generado
    ''' </summary>
    ''' <param name="Peticion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ObtenerInfoPeticion(ByVal Peticion As String) As Boolean

        Dim OC As XPath.XPathNodeIterator
        Dim XML As New Xml.XmlDocument

        'Cargo y creo la variable de navegación principal
        XML.XmlResolver = Nothing
        ' Malformed XML makes LoadXml throw, and ObtenerRespuesta catches any exception raised by
        ' this method and reports PeticionIncorrecta. With XmlResolver cleared beforehand, the
        ' document is loaded without resolving external resources.
        XML.LoadXml(Peticion)
        Dim Nav As XPath.XPathNavigator = XML.CreateNavigator

        'Creo los objetos de navegación
        Dim ReqPeticion As XPath.XPathNodeIterator
        Dim ReqAlojamientos As XPath.XPathNodeIterator
        Dim ReqCategorias As XPath.XPathNodeIterator
        Dim ReqPensiones As XPath.XPathNodeIterator
        Dim ReqCaracteristicas As XPath.XPathNodeIterator
        Dim ReqTiposAlojamiento As XPath.XPathNodeIterator

        'Relleno los objetos de navegación con la info del Xml
        ReqPeticion = Nav.Select("/BelreMex_BusquedaFecha")
        ' All paths are absolute from the search root element. A request with a different root
        ' therefore yields empty iterators, no occupancy is read, and the validation below rejects
        ' the request as PeticionIncorrecta.
        ReqAlojamientos = Nav.Select("/BelreMex_BusquedaFecha/CodigosAlojamiento/Alojamiento")
        ReqCategorias = Nav.Select("/BelreMex_BusquedaFecha/ListadoCategorias/CodigoCategoria")
        ReqPensiones = Nav.Select("/BelreMex_BusquedaFecha/ListadoTiposPension/CodigoTipoPension")
        ReqCaracteristicas = Nav.Select("/BelreMex_BusquedaFecha/ListadoCaracteristicas/CodigoCaracteristica")
        ReqTiposAlojamiento = Nav.Select("/BelreMex_BusquedaFecha/ListadoTiposAlojamiento/CodigoTipoAlojamiento")
        OC = Nav.Select("/BelreMex_BusquedaFecha/ListadoOcupacion")
        ' Each ListadoOcupacion fills one occupancy: the first goes to the OC1 fields and every
        ' later one to the OC2 fields. NumeroAdultos and NumeroNinos are required, because a
        ' missing node makes .Value throw. Ages are optional and are read by position 1 to 4. They
        ' pass through CInt, so a non-integer age also throws and ends as PeticionIncorrecta
        ' through the caller.
        While OC.MoveNext = True
            CadenaXML += "<ListadoOcupacion>" & OC.Current.InnerXml & "</ListadoOcupacion>"
            If Ocupacion = 0 Then
                OC1_Adultos = OC.Current.SelectSingleNode("Ocupacion/NumeroAdultos").Value
                OC1_Ninos = OC.Current.SelectSingleNode("Ocupacion/NumeroNinos").Value

                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[1]")) Then OC1_Edad1 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[1]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[2]")) Then OC1_Edad2 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[2]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[3]")) Then OC1_Edad3 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[3]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[4]")) Then OC1_Edad4 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[4]").Value)

                ' Setting Ocupacion to 1 sends the next element to the Else branch.
                Ocupacion = 1
            Else
                Ocupacion = 2
                OC2_Adultos = OC.Current.SelectSingleNode("Ocupacion/NumeroAdultos").Value
                OC2_Ninos = OC.Current.SelectSingleNode("Ocupacion/NumeroNinos").Value

                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[1]")) Then OC2_Edad1 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[1]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[2]")) Then OC2_Edad2 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[2]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[3]")) Then OC2_Edad3 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[3]").Value)
                If Not IsNothing(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[4]")) Then OC2_Edad4 = CInt(OC.Current.SelectSingleNode("Ocupacion/EdadNinos[4]").Value)

            End If

        End While

        ' Start from the raw counts, then rewrite them into the shape the generated query expects.
        OC1_AdultosTMP = OC1_Adultos
        OC1_IndividualTMP = OC1_Individual
        OC1_NinosTMP = OC1_Ninos

        ' One adult alone becomes a single guest (Individual 1, Adults 0). One adult with one
        ' child is priced as two adults with no children. One adult with more children becomes two
        ' adults and one child fewer, so 1 adult with 3 children gives AdultosTMP 2 and NinosTMP
        ' 2. Two adults keep their raw counts. Zero adults leave every TMP value at zero, which
        ' the check further down rejects.
        If CInt(OC1_Adultos) = 1 Then
            If CInt(OC1_Ninos) = 0 Then
                OC1_IndividualTMP = "1"
                OC1_AdultosTMP = "0"
            ElseIf CInt(OC1_Ninos) = 1 Then
                OC1_AdultosTMP = "2"
                OC1_IndividualTMP = "0"
                OC1_NinosTMP = "0"
            Else
                OC1_AdultosTMP = "2"
                OC1_IndividualTMP = "0"
                ' OC1_Ninos - 1 converts the string to a number implicitly, and the result is
                ' stored back as text, so "3" gives "2".
                OC1_NinosTMP = OC1_Ninos - 1
            End If

        Else
            ' Three or four adults are expressed as two adults plus the Pax3 and Pax4 flags, so 4
            ' adults becomes AdultosTMP 2, Pax3 1 and Pax4 1. Five or more adults keep their raw
            ' count and get no flags.
            If CInt(OC1_Adultos) = 3 Then
                OC1_AdultosTMP = "2"
                OC1_Pax3 = "1"
            ElseIf CInt(OC1_Adultos) = 4 Then
                OC1_AdultosTMP = "2"
                OC1_Pax3 = "1"
                OC1_Pax4 = "1"
            End If
        End If

        ' The second occupancy goes through the same rules. When it was never sent, OC2_Adultos is
        ' "0" and every OC2 TMP value stays "0".
        OC2_AdultosTMP = OC2_Adultos
        OC2_IndividualTMP = OC2_Individual
        OC2_NinosTMP = OC2_Ninos


        If CInt(OC2_Adultos) = 1 Then
            If OC2_Ninos = "0" Then
                OC2_IndividualTMP = "1"
                OC2_AdultosTMP = "0"
            ElseIf CInt(OC2_Ninos) = 1 Then
                OC2_AdultosTMP = "2"
                OC2_IndividualTMP = "0"
                OC2_NinosTMP = "0"
            Else
                OC2_AdultosTMP = "2"
                OC2_IndividualTMP = "0"
                OC2_NinosTMP = OC2_Ninos - 1
            End If
        Else
            If CInt(OC2_Adultos) = 3 Then
                OC2_AdultosTMP = "2"
                OC2_Pax3 = "1"
            ElseIf CInt(OC2_Adultos) = 4 Then
                OC2_AdultosTMP = "2"
                OC2_Pax3 = "1"
                OC2_Pax4 = "1"
            End If
        End If

        ' Occupancy 1 must end with at least one adult or a single guest, and a second occupancy,
        ' when sent, must as well; otherwise the request is PeticionIncorrecta. For example, 0
        ' adults with 2 children in either occupancy is rejected here, before any credential or
        ' date is read.
        If CInt(OC1_AdultosTMP) > 0 Or CInt(OC1_IndividualTMP) > 0 Then
            If CInt(OC2_AdultosTMP) = 0 And CInt(OC2_IndividualTMP) = 0 And Ocupacion = 2 Then
                Fallo = Errores.PeticionIncorrecta
                Return False
            End If
        Else
            Fallo = Errores.PeticionIncorrecta
            Return False
        End If

        ' The rest of the request is read only after the occupancies have been accepted.
        If CInt(OC1_AdultosTMP) > 0 Or CInt(OC2_AdultosTMP) > 0 Or CInt(OC1_IndividualTMP) > 0 Or CInt(OC2_IndividualTMP) > 0 Then

            ' The root element supplies the request header. Usuario, Clave, FechaEntrada and
            ' FechaSalida are required, because a missing node makes .Value throw and the caller
            ' then reports PeticionIncorrecta. Agency credentials, destination, code type and
            ' availability mode are optional and keep "" when absent.
            While ReqPeticion.MoveNext = True


                Me.Usuario = ReqPeticion.Current.SelectSingleNode("Usuario").Value
                Me.Clave = ReqPeticion.Current.SelectSingleNode("Clave").Value
                If Not IsNothing(ReqPeticion.Current.SelectSingleNode("UsuarioAgencia")) Then Me.UsuarioAgencia = ReqPeticion.Current.SelectSingleNode("UsuarioAgencia").Value
                If Not IsNothing(ReqPeticion.Current.SelectSingleNode("ClaveAgencia")) Then Me.ClaveAgencia = ReqPeticion.Current.SelectSingleNode("ClaveAgencia").Value
                ' CodigoDestino and TipoCodigo work as a pair. LoginAgencia blanks both when only
                ' one of them is given.
                If Not IsNothing(ReqPeticion.Current.SelectSingleNode("CodigoDestino")) Then Me.CodigoDestino = ReqPeticion.Current.SelectSingleNode("CodigoDestino").Value
                If Not IsNothing(ReqPeticion.Current.SelectSingleNode("TipoCodigo")) Then Me.TipoDestino = ReqPeticion.Current.SelectSingleNode("TipoCodigo").Value
                Me.FechaEntrada = ReqPeticion.Current.SelectSingleNode("FechaEntrada").Value
                Me.FechaSalida = ReqPeticion.Current.SelectSingleNode("FechaSalida").Value
                If Not IsNothing(ReqPeticion.Current.SelectSingleNode("Disponibilidad")) Then Me.Disponibilidad = ReqPeticion.Current.SelectSingleNode("Disponibilidad").Value

                ' A date that IsDate cannot parse under the current culture is accepted only in an
                ' 8-character compact form. Characters 0-3 are read as the year, 4-5 as the month
                ' and 6-7 as the day, and the value is rewritten as day/month/year. Any other
                ' unparseable value becomes "".
                If Not IsDate(Me.FechaEntrada) Then
                    If Me.FechaEntrada.Length = 8 Then
                        Me.FechaEntrada = Me.FechaEntrada.Substring(6, 2) & "/" & Me.FechaEntrada.Substring(4, 2) & "/" & Me.FechaEntrada.Substring(0, 4)
                    Else
                        Me.FechaEntrada = ""
                    End If
                End If
                If Not IsDate(Me.FechaSalida) Then
                    If Me.FechaSalida.Length = 8 Then
                        Me.FechaSalida = Me.FechaSalida.Substring(6, 2) & "/" & Me.FechaSalida.Substring(4, 2) & "/" & Me.FechaSalida.Substring(0, 4)
                    Else
                        Me.FechaSalida = ""
                    End If
                End If

                ' An empty date after that normalisation ends the request with FechasIncorrectas.
                ' Dates that IsDate accepted are kept exactly as sent and are echoed that way in
                ' the reply.
                If Me.FechaEntrada = "" Or Me.FechaSalida = "" Then
                    Fallo = Errores.FechasIncorrectas
                    Return False
                End If

                ' Each filter list keeps the text of every matching element in document order,
                ' duplicates included. The lists are handed unchanged to SQLXML in
                ' RealizaBusqueda. The accommodation count also decides, in LoginAgencia, whether
                ' a request without a destination is acceptable.
                While ReqAlojamientos.MoveNext
                    Me.Colalojamientos.Add(ReqAlojamientos.Current.Value)
                End While

                While ReqCategorias.MoveNext
                    Me.ColCategorias.Add(ReqCategorias.Current.Value)
                End While

                While ReqPensiones.MoveNext
                    If Not IsNothing(ReqPensiones.Current) Then
                        Me.ColPensiones.Add(ReqPensiones.Current.Value)
                    End If

                End While

                While ReqCaracteristicas.MoveNext
                    If Not IsNothing(ReqCaracteristicas.Current) Then
                        Me.ColCaracteristicas.Add(ReqCaracteristicas.Current.Value)
                    End If
                End While

                While ReqTiposAlojamiento.MoveNext
                    If Not IsNothing(ReqTiposAlojamiento.Current) Then
                        Me.ColTiposAlojamiento.Add(ReqTiposAlojamiento.Current.Value)
                    End If
                End While

            End While

        Else
            Fallo = Errores.OcupacionIncorrecta
            Return False
        End If
        ' Reaching here means the occupancies and both dates passed. Credentials are checked
        ' afterwards by LoginAgencia.
        Return True

    End Function

    ''' <summary>
    ''' Funcion que realiza el login de Belremex y de la agencia, si la 
    ''' agencia esta dada de alta en el sistema se comprueba que usuario 
    ''' y clave de agencia son los validos, si usuario y clave son correctos
    ''' se coteja el tipo de agencia para saber a cual tarifa debe tener 
    ''' acceso. En caso contrario no se tiene que aceptar la peticion
    ''' puesto que se trata de una agencia ajena a la base de datos
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LoginAgencia() As Boolean

        ' And binds tighter than Or, so the request needs either a destination code together with
        ' its type, or at least one accommodation code. For example, a destination code without a
        ' type but with two accommodation codes passes. The next block then clears the half-given
        ' destination, so only the accommodation codes filter the search.
        If Me.CodigoDestino <> "" And Me.TipoDestino <> "" Or Me.Colalojamientos.Count > 0 Then

            If Me.CodigoDestino = "" Or Me.TipoDestino = "" Then
                Me.CodigoDestino = ""
                Me.TipoDestino = ""
            End If

            ' Platform credentials are checked only when both Usuario and Clave are non-empty.
            ' Otherwise CodigoAgencia stays 0 and the request fails below with ClavesIncorrectas.
            Me.Conexion.Open()

            If Me.Usuario <> "" Then
                If Me.Clave <> "" Then
                    'Se comprueba que exista el usuario y la lave de BELREMEX
                    Me.Comando = New SqlCommand("Select CodigoAgencia from EmpresasXML where Usuario=@Usuario and Clave=@Clave", Me.Conexion)
                    ' Values are bound as parameters. ExecuteScalar yields Nothing when no
                    ' EmpresasXML row matches and DBNull when the column is null. Both cases leave
                    ' CodigoAgencia at 0, and a match stores the account's numeric code.
                    Me.Comando.Parameters.AddWithValue("@Usuario", Me.Usuario)
                    Me.Comando.Parameters.AddWithValue("@Clave", Me.Clave)
                    'Si la COLUMNA requerida trae valor y no es NULO
                    If Me.Comando.ExecuteScalar IsNot System.DBNull.Value Then
                        If Not IsNothing(Me.Comando.ExecuteScalar) Then
                            'La columna requerida si contiene datos
                            Me.CodigoAgencia = Me.Comando.ExecuteScalar
                        End If
                    End If

                End If
            End If

            ' The read connection is closed before the other server is used. A CodigoAgencia above
            ' zero is the only proof of valid platform credentials from here on.
            Me.Conexion.Close()
            'En este punto ya se ha validado el USUARIO y la CLAVE de BELREMEX
            If Me.CodigoAgencia > 0 Then

                ' Records the time of this request using the database server's getdate(), keyed on
                ' the same platform user and password.
                Me.ConexionServidor0.Open()
                Me.Comando = New SqlCommand("Update EmpresasXml set UltimaPeticion=getdate() where Usuario=@Usuario and clave=@Clave", Me.ConexionServidor0)
                Me.Comando.Parameters.AddWithValue("@Usuario", Me.Usuario)
                Me.Comando.Parameters.AddWithValue("@Clave", Me.Clave)
                Me.Comando.ExecuteNonQuery()
                Me.ConexionServidor0.Close()

                'Si el USUARIO de la AGENCIA Y la CLAVE CONTIENEN DATOS
                If Me.UsuarioAgencia <> "" Then
                    ' Agency credentials are optional. When either one is empty, no agency check
                    ' runs, Tipo and AgenciaFacturar stay "", and RealizaBusqueda treats that like
                    ' Tipo "Mayorista". A numeric agency user is left-padded to six digits, so
                    ' "42" becomes "000042" before the lookup.
                    If Me.ClaveAgencia <> "" Then
                        'Si El USUARIO de la AGENCIA es ENTERO, se rellena con ceros
                        If IsNumeric(Me.UsuarioAgencia) Then
                            'Rellenamos con ceros a la izquierda si lo hubiera ya que el dato enviado es Numerico
                            Me.UsuarioAgencia = Format(CInt(Me.UsuarioAgencia), "000000")
                        End If
                        Me.Conexion.Open()
                        Me.Comando = New SqlCommand("Select tipo,FacturarA from agenciasdisponibilidad where Usuario=@Usuario and Clave=@Clave and CodigoMayoristaXML=@CodigoMayoristaXML", Me.Conexion)
                        Me.Comando.Parameters.AddWithValue("@Usuario", Me.UsuarioAgencia)
                        Me.Comando.Parameters.AddWithValue("@Clave", Me.ClaveAgencia)
                        ' The agency must belong to this platform account. CodigoAgencia is sent
                        ' padded to six digits, so code 7 is matched as "000007" in
                        ' CodigoMayoristaXML.
                        Me.Comando.Parameters.AddWithValue("@CodigoMayoristaXML", Format(Me.CodigoAgencia, "000000"))
                        'Leemos los datos de la AGENCIA
                        Me.Dr = Me.Comando.ExecuteReader
                        ' Only the first matching row is read. Tipo decides in RealizaBusqueda
                        ' whether the search runs at all, and AgenciaFacturar, when set, selects
                        ' whose program is searched. No match blocks the search.
                        If Me.Dr.Read Then
                            'SI el login y password de la agencia son correctos
                            Me.Tipo = Me.Dr.Item("tipo")
                            ' SqlDataReader resolves column names without regard to case, so
                            ' "facturara" finds the FacturarA column selected above.
                            Me.AgenciaFacturar = Me.Dr.Item("facturara")
                        Else
                            'NO SE ACEPTA
                            Me.PUEDOHACERBUSQUEDA = False
                        End If
                        Me.Dr.Close()
                        Me.Conexion.Close()
                    End If
                End If

                ' Failed agency credentials are reported as ClavesIncorrectas, the same error as
                ' wrong platform credentials.
                If Me.PUEDOHACERBUSQUEDA = False Then
                    Fallo = Errores.ClavesIncorrectas
                    Return False
                End If

            Else
                ' No EmpresasXML row matched, or no platform credentials were sent at all.
                Fallo = Errores.ClavesIncorrectas
                Return False
            End If

        Else
            ' The request gave neither a complete destination nor any accommodation code.
            Fallo = Errores.PeticionIncorrecta
            Return False
        End If

        Return True

    End Function

    Private Function RealizaBusqueda() As Boolean

        ' The search continues only for Tipo "Mayorista" or an empty Tipo, which means no agency
        ' check ran. Any other Tipo read from agenciasdisponibilidad, "Minorista" included, ends
        ' as PeticionIncorrecta.
        If Me.Tipo = "Mayorista" Or Me.Tipo = "" Then
            Me.Conexion.Open()
            ' Chooses whose program to search. The platform account is used when the agency bills
            ' itself or names no billing agency; otherwise the billing agency is used. Its code
            ' goes through CDbl and is padded to six digits, so "123" becomes "000123", and a
            ' non-numeric AgenciaFacturar makes CDbl throw.
            If Me.AgenciaFacturar = Me.UsuarioAgencia Or Me.AgenciaFacturar = "" Then
                Me.Comando = New SqlCommand("select PROGRAMASALOJAMIENTOS.CODIGOPROGRAMA from programasalojamientos inner join programasagencias on programasalojamientos.codigoprograma=programasagencias.codigoprograma where codigoagencia='" & Format(Me.CodigoAgencia, "000000") & "'", Me.Conexion)
            Else
                Me.Comando = New SqlCommand("select PROGRAMASALOJAMIENTOS.CODIGOPROGRAMA from programasalojamientos inner join programasagencias on programasalojamientos.codigoprograma=programasagencias.codigoprograma where codigoagencia='" & Format(CDbl(Me.AgenciaFacturar), "000000") & "'", Me.Conexion)
            End If

            ' Only the first CODIGOPROGRAMA of the join is kept. With no rows, CodigoPrograma
            ' remains Nothing.
            If Me.Comando.ExecuteScalar IsNot System.DBNull.Value Then
                If Not IsNothing(Me.Comando.ExecuteScalar) Then
                    Me.CodigoPrograma = Me.Comando.ExecuteScalar
                End If
            End If
            ' Conexion is closed here because SqlDataAdapter.Fill below opens a closed connection
            ' itself and closes it again afterwards.
            Me.Conexion.Close()


            ' One filter object builds both queries, so both occupancies are searched with the
            ' same destination, accommodation, category, feature, type, pension and date filters.
            Dim SQL As New SQLXML(Me.TipoDestino, Me.CodigoDestino, _
                                  Me.Colalojamientos, Me.ColCategorias, _
                                  Me.ColCaracteristicas, Me.ColTiposAlojamiento, _
                                  Me.ColPensiones, Me.FechaEntrada, Me.FechaSalida)

            ' The query text comes back as a StringBuilder. Occupancy 1 uses its normalised counts
            ' and ages, and every call passes the availability mode and the six-digit platform
            ' code.
            Me.ConsultaSQL = SQL.GENERACONSULTA(Me.OC1_AdultosTMP, Me.OC1_IndividualTMP, Me.OC1_Pax3, Me.OC1_Pax4, Me.OC1_NinosTMP, Me.OC1_Edad1, Me.OC1_Edad2, Me.OC1_Edad3, Me.OC1_Edad4, "0", "0", Me.Ocupacion, False, Me.CodigoPrograma, Me.Disponibilidad, Format(Me.CodigoAgencia, "000000"))
            ' A second query is generated only for a second occupancy, using the OC2 values.
            If Me.Ocupacion = 2 Then
                Me.ConsultaSQL2 = SQL.GENERACONSULTA(Me.OC2_AdultosTMP, Me.OC2_IndividualTMP, Me.OC2_Pax3, Me.OC2_Pax4, Me.OC2_NinosTMP, Me.OC2_Edad1, Me.OC2_Edad2, Me.OC2_Edad3, Me.OC2_Edad4, "0", "0", Me.Ocupacion, False, Me.CodigoPrograma, Me.Disponibilidad, Format(Me.CodigoAgencia, "000000"))
            End If

            ' Ocupacion2 is filled before Ocupacion1. GeneraRespuesta needs both tables whenever
            ' Ocupacion is 2, because it reads Ocupacion2 while walking Ocupacion1.
            If Me.Ocupacion = 2 Then
                Me.Comando = New SqlCommand(Me.ConsultaSQL2.ToString, Me.Conexion)
                Me.Da = New SqlDataAdapter(Me.Comando)
                Me.Da.Fill(Me.DsOcupacion, "Ocupacion2")
            End If

            Me.Comando = New SqlCommand(Me.ConsultaSQL.ToString, Me.Conexion)
            Me.Da = New SqlDataAdapter(Me.Comando)
            ' Any extra result set from this query lands in "Ocupacion11", which GeneraRespuesta
            ' uses for package offers.
            Me.Da.Fill(Me.DsOcupacion, "Ocupacion1")

        Else

            Me.Fallo = Errores.PeticionIncorrecta
            Return False

        End If
        ' True means only that the queries ran. An empty result still produces a valid reply with
        ' no Item elements.
        Return True
    End Function

    Private Function GeneraRespuesta() As StringBuilder
        Dim SB As New StringBuilder
        ' VB gives each variable declared with As New its own StringBuilder. OS holds the current
        ' Item header, OBC the brochures, OBP the image, OBA the occupancy 1 rooms and OBA2 the
        ' occupancy 2 rooms. They are written into SB when the accommodation changes and once more
        ' after the loop.
        Dim OS, OBC, OBP, OBA, OBA2 As New StringBuilder
        Dim IMAGS() As String
        Dim OM1 As New StringBuilder
        Dim OM2 As New StringBuilder
        Dim PAXES As Boolean
        Dim DOBLEOCUPACION As Boolean
        ' Starts as Nothing, which VB string comparison treats as "". The first row therefore
        ' opens an Item without writing anything to SB first.
        Dim ALOJAMIENTOACTUAL As String


        ' The declaration and root are written once. Items are appended between them, and the root
        ' is closed at the end.
        SB.Append("<?xml version='1.0' encoding='UTF-8'?> <BelreMex_ListadoFecha>")


        ' The requested occupancy is echoed with the raw counts, not the normalised ones. The
        ' ListadoOcupaciones opened here is closed after the rooms whenever an Item is written
        ' out.
        OM1.Append("<ListadoOcupaciones>")
        OM1.Append("<Ocupacion>")
        OM1.Append("<NumeroAdultos>" & CInt(Me.OC1_Adultos) & "</NumeroAdultos>")
        OM1.Append("<NumeroNinos>" & Me.OC1_Ninos & "</NumeroNinos>")

        ' Ages are echoed only for 1 to 4 children, so five or more children produce no EdadNinos
        ' element.
        If CInt(Me.OC1_Ninos) = 1 Then OM1.Append("<EdadNinos>" & Me.OC1_Edad1 & "</EdadNinos>")
        If CInt(Me.OC1_Ninos) = 2 Then OM1.Append("<EdadNinos>" & Me.OC1_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad2 & "</EdadNinos>")
        If CInt(Me.OC1_Ninos) = 3 Then OM1.Append("<EdadNinos>" & Me.OC1_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad2 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad3 & "</EdadNinos>")
        If CInt(Me.OC1_Ninos) = 4 Then OM1.Append("<EdadNinos>" & Me.OC1_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad2 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad3 & "</EdadNinos>" & "<EdadNinos>" & Me.OC1_Edad4 & "</EdadNinos>")
        OM1.Append("</Ocupacion>")

        ' OM2 follows the same pattern. It is written only for Items that have rooms for both
        ' occupancies.
        If Me.Ocupacion = 2 Then
            OM2.Append("<ListadoOcupaciones>")
            OM2.Append("<Ocupacion>")
            OM2.Append("<NumeroAdultos>" & CInt(Me.OC2_Adultos) & "</NumeroAdultos>")
            OM2.Append("<NumeroNinos>" & Me.OC2_Ninos & "</NumeroNinos>")

            If CInt(Me.OC2_Ninos) = 1 Then OM2.Append("<EdadNinos>" & Me.OC2_Edad1 & "</EdadNinos>")
            If CInt(Me.OC2_Ninos) = 2 Then OM2.Append("<EdadNinos>" & Me.OC2_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad2 & "</EdadNinos>")
            If CInt(Me.OC2_Ninos) = 3 Then OM2.Append("<EdadNinos>" & Me.OC2_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad2 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad3 & "</EdadNinos>")
            If CInt(Me.OC2_Ninos) = 4 Then OM2.Append("<EdadNinos>" & Me.OC2_Edad1 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad2 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad3 & "</EdadNinos>" & "<EdadNinos>" & Me.OC2_Edad4 & "</EdadNinos>")
            OM2.Append("</Ocupacion>")
        End If

        ' Control break over the occupancy 1 rows. Rows of one accommodation must be consecutive,
        ' since a code that reappears after another one opens a second Item for it.
        For Each ROW As DataRow In Me.DsOcupacion.Tables("Ocupacion1").Rows


            If ROW("CODIGOALOJAMIENTO") <> ALOJAMIENTOACTUAL Then
                'La fila de iteracion ha cambiado?
                'Si es la primera vez o no

                If ALOJAMIENTOACTUAL <> "" Then

                    ' An accommodation is written only if it produced rooms. Without
                    ' second-occupancy rows it needs rooms in OBA; once second-occupancy rows were
                    ' found it needs rooms in both OBA and OBA2. Otherwise it is dropped with no
                    ' trace in the reply.
                    If DOBLEOCUPACION = False And OBA.ToString <> "" Then
                        'No se ha cumpldo la condicion de PAXES
                        'Se cierra un alojamiento para cambiar o cerrar
                        SB.Append(OS)
                        SB.Append(OM1)
                        SB.Append(OBA)
                        SB.Append("</ListadoOcupaciones>")
                        SB.Append(OBC)
                        SB.Append(OBP)
                        SB.Append("</Item>")
                    ElseIf DOBLEOCUPACION = True And OBA.ToString <> "" And OBA2.ToString <> "" Then
                        SB.Append(OS)
                        SB.Append(OM1)
                        SB.Append(OBA)
                        SB.Append("</ListadoOcupaciones>")
                        SB.Append(OM2)
                        SB.Append(OBA2)
                        SB.Append("</ListadoOcupaciones>")
                        SB.Append(OBC)
                        SB.Append(OBP)
                        SB.Append("</Item>")
                    End If


                    ' The buffers and flags are reset so the next accommodation starts empty. OS
                    ' is rebuilt just below.
                    OBC = New StringBuilder
                    OBP = New StringBuilder
                    OBA = New StringBuilder
                    OBA2 = New StringBuilder
                    PAXES = False
                    DOBLEOCUPACION = False
                End If

                'Se genera la cabecera de ITEM
                OS = New StringBuilder
                ' The Item header and destination come from the first row of the accommodation.
                ' Later rows of the same accommodation only add rooms.
                OS.Append("<Item>")
                OS.Append("<CodigoAlojamiento>" & ROW("CodigoAlojamiento") & "</CodigoAlojamiento>")           'CodigoAlojamiento
                OS.Append("<CodigoTipoAlojamiento>" & ROW("CodigoTipoAlojamiento") & "</CodigoTipoAlojamiento>")

                ' Free-text names and descriptions are wrapped in CDATA so they need no escaping.
                ' Codes are written as they come from the row.
                OS.Append("<NombreComercial><![CDATA[" & ROW("NombreComercial") & "]]></NombreComercial>")

                OS.Append("<Destino>")
                OS.Append("<CodigoMunicipio>" & ROW("codigomunicipio") & "</CodigoMunicipio>")
                OS.Append("<NombreMunicipio><![CDATA[" & ROW("NombreMunicipio") & "]]></NombreMunicipio>")
                OS.Append("<CodigoProvincia>" & ROW("CodigoProvincia") & "</CodigoProvincia>")
                OS.Append("<NombreProvincia><![CDATA[" & ROW("NombreProvincia") & "]]></NombreProvincia>")
                OS.Append("<CodigoAutonomia>" & ROW("CodigoAutonomia") & "</CodigoAutonomia>")
                OS.Append("<NombreAutonomia><![CDATA[" & ROW("NombreAutonomia") & "]]></NombreAutonomia>")
                OS.Append("<CodigoPais>" & ROW("CodigoPais") & "</CodigoPais>")
                OS.Append("<NombrePais><![CDATA[" & ROW("NombrePais") & "]]></NombrePais>")
                OS.Append("<CodigoZona>" & ROW("CodigoZona") & "</CodigoZona>")
                OS.Append("<NombreZona><![CDATA[" & ROW("NombreZona") & "]]></NombreZona>")
                OS.Append("</Destino>")

                OS.Append("<CodigoCategoria>" & ROW("Categoria") & "</CodigoCategoria>")

                OS.Append("<DescripcionAlojamiento>")
                OS.Append("<Situacion><![CDATA[" & ROW("Situacion") & "]]></Situacion>")
                OS.Append("<Habitaciones><![CDATA[" & ROW("Habitaciones") & "]]></Habitaciones>")
                OS.Append("<Servicios><![CDATA[" & ROW("Servicios") & "]]></Servicios>")
                OS.Append("</DescripcionAlojamiento>")

                ' The dates are echoed in the form kept by ObtenerInfoPeticion, so a compact
                ' eight-character date comes back as day/month/year.
                OS.Append("<FechaEntrada>" & Me.FechaEntrada & "</FechaEntrada>")
                OS.Append("<FechaSalida>" & Me.FechaSalida & "</FechaSalida>")

                ' Folletos holds "code/name" pairs separated by "|". Each "/" closes the code and
                ' opens the name, and each "|" closes one Folleto and opens the next, so
                ' "01/Uno|02/Dos" becomes two Folleto elements with codes 01 and 02.
                If ROW("Folletos") <> "" Then
                    OBC.Append("<Folleto>" & "<CodigoFolleto>" & Replace(Replace(ROW.Item("FOLLETOS"), "/", "</CodigoFolleto>" & "<NombreFolleto><![CDATA["), "|", "]]></NombreFolleto></Folleto>" & "<Folleto><CodigoFolleto>", 1, -1) & "]]></NombreFolleto></Folleto>")
                End If
                ' Only the first path of the "|"-separated Fotos list is emitted. Split always
                ' returns at least one element, so an empty Fotos gives an Imagen with an empty
                ' Ruta.
                IMAGS = CStr(ROW("Fotos")).Split("|"c)
                If IMAGS.Length > 0 Then
                    OBP.Append("<Imagen>" & "<Ruta><![CDATA[" & IMAGS(0) & "]]></Ruta>" & "</Imagen>")
                End If

                ' Remembering the code marks the start of the group. Clearing
                ' SEGUNDAOCUPACIONLISTA lets this accommodation's second-occupancy rooms be
                ' written once.
                ALOJAMIENTOACTUAL = ROW("CODIGOALOJAMIENTO")
                Me.SEGUNDAOCUPACIONLISTA = False
            End If

            ' Rooms that are not TipoA take at most four guests, counted from the normalised
            ' figures. 4 adults (2 + Pax3 + Pax4) fit, while 1 adult with 4 children (2 adults + 3
            ' children) totals 5 and keeps only TipoA rows. OC1_Individual is the term added here,
            ' and it is always "0".
            If ((CInt(Me.OC1_AdultosTMP) + CInt(Me.OC1_Individual) + CInt(Me.OC1_Pax3) + CInt(Me.OC1_Pax4) + CInt(Me.OC1_NinosTMP)) > 4 And Not CBool(ROW("TipoA"))) Then
                PAXES = False
            Else
                PAXES = True
            End If

            ' With two occupancies, a row qualifies only if both occupancies fit under the same
            ' rule.
            If Me.Ocupacion = 2 And PAXES = True Then

                If ((CInt(Me.OC2_AdultosTMP) + CInt(Me.OC2_Individual) + CInt(Me.OC2_Pax3) + CInt(Me.OC2_Pax4) + CInt(Me.OC2_NinosTMP)) > 4 And Not CBool(ROW("TipoA"))) Then
                    PAXES = False
                Else
                    PAXES = True
                End If


            End If


            ' A row that fails the capacity check writes nothing. It also skips the
            ' second-occupancy lookup on that row.
            If PAXES = True Then

                ' A row without CodigoTipoPaquete is a plain room, priced from this row alone.
                If (ROW("CodigoTipoPaquete") Is System.DBNull.Value = True) Then
                    OBA.Append("<Habitacion>")
                    'Control de Apertura de Habitacion

                    If Not ROW("TipoA") Then
                        ' TipoA rows are labelled A, with Capacidad as subcode; other rows are
                        ' labelled H, with the room type.
                        OBA.Append("<Codigo>H</Codigo>")
                        OBA.Append("<SubCodigo><![CDATA[" & ROW("Tipohabitacion") & "]]></SubCodigo>")
                    Else
                        OBA.Append("<Codigo>A</Codigo>")
                        OBA.Append("<SubCodigo><![CDATA[" & ROW("Capacidad") & "]]></SubCodigo>")
                    End If


                    If Not ROW("TipoA") Then
                        OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                    Else
                        OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                    End If

                    ' A comma in the text of IMPORTE is replaced by a dot, so "85,5" is sent as
                    ' "85.5".
                    OBA.Append("<Precio>" & CStr(ROW("IMPORTE")).Replace(",", ".") & "</Precio>")

                    ' PVPminimo is left out for Tipo "Minorista" and whenever Coste is zero or
                    ' negative.
                    If Me.Tipo <> "Minorista" Then
                        If CDbl(ROW("Coste")) > 0 Then
                            OBA.Append("<PVPminimo>" & CStr(ROW("Coste")).Replace(",", ".") & "</PVPminimo>")
                        End If
                    End If


                    ' Clave and the description come from this row. Package rows below take Clave
                    ' from the companion row instead.
                    OBA.Append("<Clave>" & ROW("Clave") & "</Clave>")
                    OBA.Append("<Descripcion><![CDATA[" & ROW("NombreHabitacion") & "]]></Descripcion>")

                    ' Incidents are also flattened into the observations text, with "#" turned
                    ' into a space and "|" into a line break.
                    If Not ROW("Incidencias") Is System.DBNull.Value Then
                        OBA.Append("<Observaciones><![CDATA[" & ROW("Observaciones") & vbCrLf & "INCIDENCIAS: " & ROW("Incidencias").replace("#", " ").replace("|", vbCrLf) & " ]]></Observaciones>")
                    Else
                        OBA.Append("<Observaciones><![CDATA[" & ROW("Observaciones") & " ]]></Observaciones>")
                    End If

                    ' Incidencias holds "from#to#text" entries separated by "|". Empty entries,
                    ' such as one after a trailing "|", are skipped. Each non-empty entry must
                    ' split into at least three parts, or DATS(2) throws.
                    If Not ROW("Incidencias") Is System.DBNull.Value Then
                        Dim INCIS As String() = CStr(ROW("Incidencias")).Split("|"c)
                        Dim DATS As String()
                        OBA.Append("<ListadoIncidencias>")

                        For Each INCI As String In INCIS
                            If INCI <> "" Then
                                DATS = INCI.Split("#"c)
                                OBA.Append("<Incidencia>")
                                OBA.Append("<FechaDesde>" & DATS(0) & "</FechaDesde>")
                                OBA.Append("<FechaHasta>" & DATS(1) & "</FechaHasta>")
                                OBA.Append("<Descripcion><![CDATA[" & DATS(2) & "]]></Descripcion>")
                                OBA.Append("</Incidencia>")
                            End If
                        Next

                        OBA.Append("</ListadoIncidencias>")
                    End If

                    ' NoReembolsable is written only when the column is not null.
                    If ROW("NoReembolsable") Is DBNull.Value = False Then
                        OBA.Append("<NoReembolsable>" & ROW("Noreembolsable") & "</NoReembolsable>")
                    End If

                    OBA.Append("</Habitacion>")
                Else

                    ' A package row is matched with companion rows from Ocupacion11. The match
                    ' uses the package code, the pension, and either the room type or, for TipoA
                    ' rows, Capacidad in the TipoHabitacion column.
                    If Not ROW("TIPOA") Then

                        Me.DsOcupacion.Tables("Ocupacion11").DefaultView.RowFilter = "CodigoPaquete='" & ROW("codigopaquete") & "' and TipoHabitacion='" & ROW("TipoHabitacion") & "' and Pension='" & ROW("Pension") & "'"
                    Else
                        Me.DsOcupacion.Tables("Ocupacion11").DefaultView.RowFilter = "CodigoPaquete='" & ROW("codigopaquete") & "' and TipoHabitacion='" & ROW("Capacidad") & "' and Pension='" & ROW("Pension") & "'"
                    End If

                    ' Each companion row yields its own Habitacion. Without companions, the Else
                    ' branch below writes the package row alone.
                    If Me.DsOcupacion.Tables("Ocupacion11").DefaultView.Count > 0 Then
                        Dim ROW2 As DataRow

                        For I As Integer = 0 To Me.DsOcupacion.Tables("Ocupacion11").DefaultView.Count - 1
                            ROW2 = Me.DsOcupacion.Tables("Ocupacion11").DefaultView.Item(I).Row
                            OBA.Append("<Habitacion>")

                            If Not ROW("TipoA") Then
                                OBA.Append("<Codigo>H</Codigo>")
                                OBA.Append("<SubCodigo><![CDATA[" & ROW("Tipohabitacion") & "]]></SubCodigo>")
                            Else
                                OBA.Append("<Codigo>A</Codigo>")
                                OBA.Append("<SubCodigo><![CDATA[" & ROW("Capacidad") & "]]></SubCodigo>")
                            End If

                            If Not ROW("TipoA") Then
                                OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                            Else
                                OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                            End If

                            ' Price adds the package row to the companion row, so 300 and 90 give
                            ' "390". CStr formats with the current culture, which is why a comma
                            ' is replaced afterwards.
                            OBA.Append("<Precio>" & CStr(CDbl(ROW("IMPORTE")) + CDbl(ROW2("IMPORTE"))).Replace(",", ".") & "</Precio>")

                            If Me.Tipo <> "Minorista" Then
                                If CDbl(ROW("Coste")) > 0 Then
                                    ' The summed PVPminimo is written whenever the package row's
                                    ' own Coste is positive, whatever the companion's Coste is.
                                    OBA.Append("<PVPminimo>" & CStr(CDbl(ROW("Coste")) + CDbl(ROW2("Coste"))).Replace(",", ".") & "</PVPminimo>")
                                End If
                            End If

                            OBA.Append("<Clave>" & ROW2("Clave") & "</Clave>")
                            ' The description joins the package nights, the package name with
                            ' "Flash" and "FLASH" removed, the room, and the extra nights in the
                            ' companion's PENSIONEXTRA.
                            OBA.Append("<Descripcion><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("Flash", "").Replace("FLASH", "") & " en " & ROW("NombreHabitacion") & " + " & ROW("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & "]]></Descripcion>")

                            ' For flash or special-rate offers, Incluye and NoIncluye are appended
                            ' to the row's OBSERVACIONES in the DataSet. This happens only on the
                            ' first companion (I = 0), so later companions reuse the text instead
                            ' of appending it again.
                            If (ROW("FLASH") Or ROW("TARIFAESPECIAL")) And I = 0 Then

                                If ROW("INCLUYE") <> "" Then
                                    ROW("OBSERVACIONES") = ROW("OBSERVACIONES") & vbCrLf & " Incluye: " & ROW("INCLUYE")
                                End If

                                If ROW("NOINCLUYE") <> "" Then
                                    ROW("OBSERVACIONES") = ROW("OBSERVACIONES") & vbCrLf & " No Incluye: " & ROW("NOINCLUYE")
                                End If
                            End If
                            ' Observations repeat the description line before the row's notes. The
                            ' edited OBSERVACIONES value appears here.
                            If Not ROW("Incidencias") Is System.DBNull.Value Then
                                OBA.Append("<Observaciones><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("Flash", "").Replace("FLASH", "") & " en " & ROW("NombreHabitacion") & " + " & ROW("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & vbCrLf & ROW("Observaciones") & vbCrLf & "INCIDENCIAS: " & ROW("Incidencias").replace("#", " ").replace("|", vbCrLf) & " ]]></Observaciones>")
                            Else
                                OBA.Append("<Observaciones><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("Flash", "").Replace("FLASH", "") & " en " & ROW("NombreHabitacion") & " + " & ROW("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & vbCrLf & ROW("Observaciones") & " ]]></Observaciones>")
                            End If


                            If Not ROW("Incidencias") Is System.DBNull.Value Then
                                Dim INCIS As String() = CStr(ROW("Incidencias")).Split("|"c)
                                Dim DATS As String()
                                OBA.Append("<ListadoIncidencias>")

                                For Each INCI As String In INCIS
                                    If INCI <> "" Then
                                        DATS = INCI.Split("#"c)
                                        OBA.Append("<Incidencia>")
                                        OBA.Append("<FechaDesde>" & DATS(0) & "</FechaDesde>")
                                        OBA.Append("<FechaHasta>" & DATS(1) & "</FechaHasta>")
                                        OBA.Append("<Descripcion><![CDATA[" & DATS(2) & "]]></Descripcion>")
                                        OBA.Append("</Incidencia>")
                                    End If
                                Next

                                OBA.Append("</ListadoIncidencias>")
                            End If

                            ' Package details are written only for regular packages. Flash and
                            ' special-rate offers carry their inclusions in the observations
                            ' instead.
                            If Not ROW("CodigoTipoPaquete") Is System.DBNull.Value And Not ROW("FLASH") And Not ROW("TARIFAESPECIAL") Then
                                OBA.Append("<Paquete>1</Paquete>")
                                OBA.Append("<DatosPaquete>")
                                OBA.Append("<CodigoTipoPaquete>" & ROW("CodigoTipoPaquete") & "</CodigoTipoPaquete>")
                                OBA.Append("<NombrePaquete><![CDATA[" & ROW("Nombre") & "]]></NombrePaquete>")
                                OBA.Append("<Incluye><![CDATA[" & ROW("Incluye") & "]]></Incluye>")
                                OBA.Append("<NoIncluye><![CDATA[" & ROW("NoIncluye") & "]]></NoIncluye>")
                                OBA.Append("<DuracionPaquete>" & ROW("Duracion") & "</DuracionPaquete>")
                                OBA.Append("<NochesSinPaquete>" & ROW("Extra") & "</NochesSinPaquete>")
                                OBA.Append("</DatosPaquete>")
                            End If

                            If ROW("NoReembolsable") Is DBNull.Value = False Then
                                OBA.Append("<NoReembolsable>" & ROW("Noreembolsable") & "</NoReembolsable>")
                            End If


                            OBA.Append("</Habitacion>")
                        Next
                    Else

                        ' A package row with no companion rows yields one Habitacion priced from
                        ' this row, described without the extra-nights part.
                        OBA.Append("<Habitacion>")

                        If Not ROW("TipoA") Then
                            OBA.Append("<Codigo>H</Codigo>")
                            OBA.Append("<SubCodigo><![CDATA[" & ROW("Tipohabitacion") & "]]></SubCodigo>")
                        Else
                            OBA.Append("<Codigo>A</Codigo>")
                            OBA.Append("<SubCodigo><![CDATA[" & ROW("Capacidad") & "]]></SubCodigo>")
                        End If

                        If Not ROW("TipoA") Then
                            OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                        Else
                            OBA.Append("<CodigoTipoPension><![CDATA[" & ROW("Pension") & "]]></CodigoTipoPension>")
                        End If

                        OBA.Append("<Precio>" & CStr(ROW("IMPORTE")).Replace(",", ".") & "</Precio>")

                        If Me.Tipo <> "Minorista" Then
                            If CDbl(ROW("Coste")) > 0 Then
                                OBA.Append("<PVPminimo>" & CStr(ROW("Coste")).Replace(",", ".") & "</PVPminimo>")
                            End If
                        End If


                        OBA.Append("<Clave>" & ROW("Clave") & "</Clave>")
                        OBA.Append("<Descripcion><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("FLASH", "").Replace("Flash", "") & " en " & ROW("NombreHabitacion") & "]]></Descripcion>")

                        ' Only one Habitacion is written here, so the inclusions are appended
                        ' without an index check.
                        If ROW("FLASH") Or ROW("TARIFAESPECIAL") Then

                            If ROW("INCLUYE") <> "" Then
                                ROW("OBSERVACIONES") = ROW("OBSERVACIONES") & vbCrLf & " Incluye: " & ROW("INCLUYE")
                            End If

                            If ROW("NOINCLUYE") <> "" Then
                                ROW("OBSERVACIONES") = ROW("OBSERVACIONES") & vbCrLf & " No Incluye: " & ROW("NOINCLUYE")
                            End If

                        End If


                        If Not ROW("Incidencias") Is System.DBNull.Value Then
                            OBA.Append("<Observaciones><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("Flash", "").Replace("FLASH", "") & " en " & ROW("NombreHabitacion") & vbCrLf & ROW("Observaciones") & vbCrLf & "INCIDENCIAS: " & ROW("Incidencias").replace("#", " ").replace("|", vbCrLf) & " ]]></Observaciones>")
                        Else
                            OBA.Append("<Observaciones><![CDATA[" & ROW("Duracion") & " Noche(s) de " & CStr(ROW("Nombre")).Replace("Flash", "").Replace("FLASH", "") & " en " & ROW("NombreHabitacion") & vbCrLf & ROW("Observaciones") & " ]]></Observaciones>")
                        End If


                        If Not ROW("Incidencias") Is System.DBNull.Value Then
                            Dim INCIS As String() = CStr(ROW("Incidencias")).Split("|"c)
                            Dim DATS As String()
                            OBA.Append("<ListadoIncidencias>")

                            For Each INCI As String In INCIS
                                If INCI <> "" Then
                                    DATS = INCI.Split("#"c)
                                    OBA.Append("<Incidencia>")
                                    OBA.Append("<FechaDesde>" & DATS(0) & "</FechaDesde>")
                                    OBA.Append("<FechaHasta>" & DATS(1) & "</FechaHasta>")
                                    OBA.Append("<Descripcion><![CDATA[" & DATS(2) & "]]></Descripcion>")
                                    OBA.Append("</Incidencia>")
                                End If
                            Next

                            OBA.Append("</ListadoIncidencias>")
                        End If

                        If Not ROW("CodigoTipoPaquete") Is System.DBNull.Value And Not ROW("FLASH") And Not ROW("TARIFAESPECIAL") Then
                            OBA.Append("<Paquete>1</Paquete>")
                            OBA.Append("<DatosPaquete>")
                            OBA.Append("<CodigoTipoPaquete>" & ROW("CodigoTipoPaquete") & "</CodigoTipoPaquete>")
                            OBA.Append("<NombrePaquete><![CDATA[" & ROW("Nombre") & "]]></NombrePaquete>")
                            OBA.Append("<Incluye><![CDATA[" & ROW("Incluye") & "]]></Incluye>")
                            OBA.Append("<NoIncluye><![CDATA[" & ROW("NoIncluye") & "]]></NoIncluye>")
                            OBA.Append("<DuracionPaquete>" & ROW("Duracion") & "</DuracionPaquete>")
                            OBA.Append("<NochesSinPaquete>" & ROW("Extra") & "</NochesSinPaquete>")
                            OBA.Append("</DatosPaquete>")
                        End If

                        If ROW("NoReembolsable") Is DBNull.Value = False Then
                            OBA.Append("<NoReembolsable>" & ROW("Noreembolsable") & "</NoReembolsable>")
                        End If

                        OBA.Append("</Habitacion>")


                    End If

                End If


                ' The second occupancy is attached per accommodation, on the first row that passed
                ' the capacity check. All Ocupacion2 rows with the same code go into OBA2, and the
                ' flag stops later rows from repeating them. Second-occupancy rows are not
                ' filtered by capacity themselves.
                If Me.Ocupacion = 2 Then

                    If Me.SEGUNDAOCUPACIONLISTA = False Then
                        ' When Ocupacion2 has no row for this accommodation, DOBLEOCUPACION stays
                        ' False. The accommodation is then written as if only one occupancy had
                        ' been requested, without OM2.
                        If Me.DsOcupacion.Tables("Ocupacion2").Rows.Count > 0 Then
                            ' DataTable.Select matches rows whose CODIGOALOJAMIENTO equals this
                            ' row's code.
                            Dim OROW2() As DataRow = Me.DsOcupacion.Tables("Ocupacion2").Select("codigoalojamiento='" & ROW("codigoalojamiento") & "'")
                            Dim HOT As DataRow

                            If OROW2.Length > 0 Then

                                For I As Integer = 0 To OROW2.Length - 1

                                    'Obtenemos la habitacion actual
                                    HOT = OROW2(I)
                                    'Tenemos que controlar que para los calculos de sumas de habitaciones

                                    If HOT("CodigoTipoPaquete") Is System.DBNull.Value Then

                                        ' Uses the same plain-room layout as occupancy 1, built
                                        ' from HOT.
                                        OBA2.Append("<Habitacion>")

                                        If Not HOT("TipoA") Then
                                            OBA2.Append("<Codigo>H</Codigo>")
                                            OBA2.Append("<SubCodigo><![CDATA[" & HOT("Tipohabitacion") & "]]></SubCodigo>")
                                        Else
                                            OBA2.Append("<Codigo>A</Codigo>")
                                            OBA2.Append("<SubCodigo><![CDATA[" & HOT("Capacidad") & "]]></SubCodigo>")
                                        End If

                                        If Not HOT("TipoA") Then
                                            OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                        Else
                                            OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                        End If

                                        OBA2.Append("<Precio>" & CStr(HOT("IMPORTE")).Replace(",", ".") & "</Precio>")

                                        If Me.Tipo <> "Minorista" Then
                                            ' Here PVPminimo is written whenever Coste is
                                            ' non-zero.
                                            If CDbl(HOT("Coste")) <> 0 Then
                                                OBA2.Append("<PVPminimo>" & CStr(HOT("Coste")).Replace(",", ".") & "</PVPminimo>")
                                            End If
                                        End If


                                        OBA2.Append("<Clave>" & HOT("Clave") & "</Clave>")
                                        OBA2.Append("<Descripcion><![CDATA[" & HOT("NombreHabitacion") & "]]></Descripcion>")

                                        If Not HOT("Incidencias") Is System.DBNull.Value Then
                                            OBA2.Append("<Observaciones><![CDATA[" & HOT("Observaciones") & vbCrLf & "INCIDENCIAS: " & HOT("Incidencias").replace("#", " ").replace("|", vbCrLf) & "]]></Observaciones>")
                                        Else
                                            OBA2.Append("<Observaciones><![CDATA[" & HOT("Observaciones") & "]]></Observaciones>")
                                        End If

                                        If Not HOT("Incidencias") Is System.DBNull.Value Then
                                            Dim INCIS As String() = CStr(HOT("Incidencias")).Split("|"c)
                                            Dim DATS As String()
                                            OBA2.Append("<ListadoIncidencias>")

                                            For Each INCI As String In INCIS
                                                If INCI <> "" Then
                                                    DATS = INCI.Split("#"c)
                                                    OBA2.Append("<Incidencia>")
                                                    OBA2.Append("<FechaDesde>" & DATS(0) & "</FechaDesde>")
                                                    OBA2.Append("<FechaHasta>" & DATS(1) & "</FechaHasta>")
                                                    OBA2.Append("<Descripcion><![CDATA[" & DATS(2) & "]]></Descripcion>")
                                                    OBA2.Append("</Incidencia>")
                                                End If
                                            Next

                                            OBA2.Append("</ListadoIncidencias>")
                                        End If

                                        If HOT("NoReembolsable") Is DBNull.Value = False Then
                                            OBA2.Append("<NoReembolsable>" & HOT("Noreembolsable") & "</NoReembolsable>")
                                        End If

                                        OBA2.Append("</Habitacion>")

                                    Else


                                        ' Companion rows for second-occupancy packages come from
                                        ' Ocupacion21 and are matched the same way as the
                                        ' Ocupacion11 rows above.
                                        If Not HOT("TIPOA") Then
                                            Me.DsOcupacion.Tables("Ocupacion21").DefaultView.RowFilter = "CodigoPaquete='" & HOT("codigopaquete") & "' and TipoHabitacion='" & HOT("TipoHabitacion") & "' and Pension='" & HOT("Pension") & "'"
                                        Else
                                            Me.DsOcupacion.Tables("Ocupacion21").DefaultView.RowFilter = "CodigoPaquete='" & HOT("codigopaquete") & "' and TipoHabitacion='" & HOT("Capacidad") & "' and Pension='" & HOT("Pension") & "'"
                                        End If

                                        If Me.DsOcupacion.Tables("Ocupacion21").DefaultView.Count > 0 Then
                                            Dim ROW2 As DataRow

                                            For J As Integer = 0 To Me.DsOcupacion.Tables("Ocupacion21").DefaultView.Count - 1
                                                ROW2 = Me.DsOcupacion.Tables("Ocupacion21").DefaultView.Item(J).Row

                                                OBA2.Append("<Habitacion>")

                                                If Not HOT("TipoA") Then
                                                    OBA2.Append("<Codigo>H</Codigo>")
                                                    OBA2.Append("<SubCodigo><![CDATA[" & HOT("Tipohabitacion") & "]]></SubCodigo>")
                                                Else
                                                    OBA2.Append("<Codigo>A</Codigo>")
                                                    OBA2.Append("<SubCodigo><![CDATA[" & HOT("Capacidad") & "]]></SubCodigo>")
                                                End If

                                                If Not HOT("TipoA") Then
                                                    OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                                Else
                                                    OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                                End If

                                                ' Base and companion prices are summed as for
                                                ' occupancy 1, so 300 and 90 give "390", and Clave
                                                ' comes from the companion row.
                                                OBA2.Append("<Precio>" & CStr(CDbl(HOT("IMPORTE")) + CDbl(ROW2("IMPORTE"))).Replace(",", ".") & "</Precio>")

                                                If Me.Tipo <> "Minorista" Then
                                                    If CDbl(HOT("Coste")) <> 0 Then
                                                        OBA2.Append("<PVPminimo>" & CStr(CDbl(HOT("Coste")) + CDbl(ROW2("Coste"))).Replace(",", ".") & "</PVPminimo>")
                                                    End If
                                                End If
                                                OBA2.Append("<Clave>" & ROW2("Clave") & "</Clave>")
                                                OBA2.Append("<Descripcion><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & " + " & HOT("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & "]]></Descripcion>")

                                                ' Inclusions go into the row's OBSERVACIONES once,
                                                ' on the first companion (J = 0).
                                                If (HOT("FLASH") Or HOT("TARIFAESPECIAL")) And J = 0 Then

                                                    If HOT("INCLUYE") <> "" Then
                                                        HOT("OBSERVACIONES") = HOT("OBSERVACIONES") & vbCrLf & " Incluye: " & HOT("INCLUYE")
                                                    End If

                                                    If HOT("NOINCLUYE") <> "" Then
                                                        HOT("OBSERVACIONES") = HOT("OBSERVACIONES") & vbCrLf & " No Incluye: " & HOT("NOINCLUYE")
                                                    End If
                                                End If

                                                If Not HOT("Incidencias") Is System.DBNull.Value Then
                                                    OBA2.Append("<Observaciones><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & " + " & HOT("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & vbCrLf & HOT("Observaciones") & vbCrLf & "INCIDENCIAS: " & HOT("Incidencias").replace("#", " ").replace("|", vbCrLf) & "]]></Observaciones>")
                                                Else
                                                    OBA2.Append("<Observaciones><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & " + " & HOT("Extra") & " Noche(s) de Alojamiento en " & ROW2("PENSIONEXTRA") & vbCrLf & HOT("Observaciones") & "]]></Observaciones>")
                                                End If


                                                If Not HOT("Incidencias") Is System.DBNull.Value Then
                                                    Dim INCISM As String() = CStr(HOT("Incidencias")).Split("|"c)
                                                    Dim DATSM As String()
                                                    OBA2.Append("<ListadoIncidencias>")

                                                    For Each INCI As String In INCISM
                                                        If INCI <> "" Then
                                                            DATSM = INCI.Split("#"c)
                                                            OBA2.Append("<Incidencia>")
                                                            OBA2.Append("<FechaDesde>" & DATSM(0) & "</FechaDesde>")
                                                            OBA2.Append("<FechaHasta>" & DATSM(1) & "</FechaHasta>")
                                                            OBA2.Append("<Descripcion><![CDATA[" & DATSM(2) & "]]></Descripcion>")
                                                            OBA2.Append("</Incidencia>")
                                                        End If
                                                    Next

                                                    OBA2.Append("</ListadoIncidencias>")
                                                End If

                                                If Not HOT("CodigoTipoPaquete") Is System.DBNull.Value And Not HOT("FLASH") And Not HOT("TARIFAESPECIAL") Then
                                                    OBA2.Append("<Paquete>1</Paquete>")
                                                    OBA2.Append("<DatosPaquete>")
                                                    OBA2.Append("<CodigoTipoPaquete>" & HOT("CodigoTipoPaquete") & "</CodigoTipoPaquete>")
                                                    OBA2.Append("<NombrePaquete><![CDATA[" & HOT("Nombre") & "]]></NombrePaquete>")
                                                    OBA2.Append("<Incluye><![CDATA[" & HOT("Incluye") & "]]></Incluye>")
                                                    OBA2.Append("<NoIncluye><![CDATA[" & HOT("NoIncluye") & "]]></NoIncluye>")
                                                    OBA2.Append("<DuracionPaquete>" & HOT("Duracion") & "</DuracionPaquete>")
                                                    OBA2.Append("<NochesSinPaquete>" & HOT("Extra") & "</NochesSinPaquete>")
                                                    OBA2.Append("</DatosPaquete>")
                                                End If


                                                If HOT("NoReembolsable") Is DBNull.Value = False Then
                                                    OBA2.Append("<NoReembolsable>" & HOT("Noreembolsable") & "</NoReembolsable>")
                                                End If


                                                OBA2.Append("</Habitacion>")

                                            Next
                                        Else

                                            ' A package without companions yields one Habitacion
                                            ' from the row alone.
                                            OBA2.Append("<Habitacion>")

                                            If Not HOT("TipoA") Then
                                                OBA2.Append("<Codigo>H</Codigo>")
                                                OBA2.Append("<SubCodigo><![CDATA[" & HOT("Tipohabitacion") & "]]></SubCodigo>")
                                            Else
                                                OBA2.Append("<Codigo>A</Codigo>")
                                                OBA2.Append("<SubCodigo><![CDATA[" & HOT("Capacidad") & "]]></SubCodigo>")
                                            End If

                                            If Not HOT("TipoA") Then
                                                OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                            Else
                                                OBA2.Append("<CodigoTipoPension><![CDATA[" & HOT("Pension") & "]]></CodigoTipoPension>")
                                            End If

                                            OBA2.Append("<Precio>" & CStr(HOT("IMPORTE")).Replace(",", ".") & "</Precio>")

                                            If Me.Tipo <> "Minorista" Then
                                                If CDbl(HOT("Coste")) <> 0 Then
                                                    OBA2.Append("<PVPminimo>" & CStr(HOT("Coste")).Replace(",", ".") & "</PVPminimo>")
                                                End If
                                            End If

                                            OBA2.Append("<Clave>" & HOT("Clave") & "</Clave>")
                                            OBA2.Append("<Descripcion><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & "]]></Descripcion>")

                                            If HOT("FLASH") Or HOT("TARIFAESPECIAL") Then

                                                If HOT("INCLUYE") <> "" Then
                                                    HOT("OBSERVACIONES") = HOT("OBSERVACIONES") & vbCrLf & " Incluye: " & HOT("INCLUYE")
                                                End If

                                                If HOT("NOINCLUYE") <> "" Then
                                                    HOT("OBSERVACIONES") = HOT("OBSERVACIONES") & vbCrLf & " No Incluye: " & HOT("NOINCLUYE")
                                                End If
                                            End If

                                            If Not HOT("Incidencias") Is System.DBNull.Value Then
                                                OBA2.Append("<Observaciones><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & vbCrLf & HOT("Observaciones") & vbCrLf & "INCIDENCIAS: " & HOT("Incidencias").replace("#", " ").replace("|", vbCrLf) & "]]></Observaciones>")
                                            Else
                                                OBA2.Append("<Observaciones><![CDATA[" & HOT("Duracion") & " Noche(s) de " & HOT("Nombre") & " en " & HOT("NombreHabitacion") & vbCrLf & HOT("Observaciones") & "]]></Observaciones>")
                                            End If


                                            If Not HOT("Incidencias") Is System.DBNull.Value Then
                                                Dim INCISM As String() = CStr(HOT("Incidencias")).Split("|"c)
                                                Dim DATSM As String()
                                                OBA2.Append("<ListadoIncidencias>")

                                                For Each INCI As String In INCISM
                                                    If INCI <> "" Then
                                                        DATSM = INCI.Split("#"c)
                                                        OBA2.Append("<Incidencia>")
                                                        OBA2.Append("<FechaDesde>" & DATSM(0) & "</FechaDesde>")
                                                        OBA2.Append("<FechaHasta>" & DATSM(1) & "</FechaHasta>")
                                                        OBA2.Append("<Descripcion><![CDATA[" & DATSM(2) & "]]></Descripcion>")
                                                        OBA2.Append("</Incidencia>")
                                                    End If
                                                Next

                                                OBA2.Append("</ListadoIncidencias>")
                                            End If

                                            If Not HOT("CodigoTipoPaquete") Is System.DBNull.Value And Not HOT("FLASH") And Not HOT("TARIFAESPECIAL") Then
                                                OBA2.Append("<Paquete>1</Paquete>")
                                                OBA2.Append("<DatosPaquete>")
                                                OBA2.Append("<CodigoTipoPaquete>" & HOT("CodigoTipoPaquete") & "</CodigoTipoPaquete>")
                                                OBA2.Append("<NombrePaquete><![CDATA[" & HOT("Nombre") & "]]></NombrePaquete>")
                                                OBA2.Append("<Incluye><![CDATA[" & HOT("Incluye") & "]]></Incluye>")
                                                OBA2.Append("<NoIncluye><![CDATA[" & HOT("NoIncluye") & "]]></NoIncluye>")
                                                OBA2.Append("<DuracionPaquete>" & HOT("Duracion") & "</DuracionPaquete>")
                                                OBA2.Append("<NochesSinPaquete>" & HOT("Extra") & "</NochesSinPaquete>")
                                                OBA2.Append("</DatosPaquete>")
                                            End If

                                            If HOT("NoReembolsable") Is DBNull.Value = False Then
                                                OBA2.Append("<NoReembolsable>" & HOT("Noreembolsable") & "</NoReembolsable>")
                                            End If
                                            OBA2.Append("</Habitacion>")
                                        End If

                                    End If

                                    ' DOBLEOCUPACION turns True as soon as one second-occupancy
                                    ' row is processed. The write-out then requires rooms in both
                                    ' lists.
                                    DOBLEOCUPACION = True
                                Next
                            End If
                            ' Marked done even when no row matched, so later rows of the same
                            ' accommodation skip the lookup.
                            Me.SEGUNDAOCUPACIONLISTA = True
                        End If

                    End If


                End If
            End If

        Next


        ' The last accommodation is written after the loop under the same rules. With no rows at
        ' all, only the empty root is returned.
        If ALOJAMIENTOACTUAL <> "" Then

            If DOBLEOCUPACION = False And OBA.ToString <> "" Then
                'No se ha cumpldo la condicion de PAXES
                'Se cierra un alojamiento para cambiar o cerrar
                SB.Append(OS)
                SB.Append(OM1)
                SB.Append(OBA)
                SB.Append("</ListadoOcupaciones>")
                SB.Append(OBC)
                SB.Append(OBP)
                SB.Append("</Item>")
            ElseIf DOBLEOCUPACION = True And OBA.ToString <> "" And OBA2.ToString <> "" Then
                SB.Append(OS)
                SB.Append(OM1)
                SB.Append(OBA)
                SB.Append("</ListadoOcupaciones>")
                SB.Append(OM2)
                SB.Append(OBA2)
                SB.Append("</ListadoOcupaciones>")
                SB.Append(OBC)
                SB.Append(OBP)
                SB.Append("</Item>")
            End If

        End If

        ' DsOcupacion is released together with the command and the reader, so this instance
        ' cannot run another search.
        SB.Append("</BelreMex_ListadoFecha>")
        Me.Dr = Nothing
        Me.Comando = Nothing
        Me.DsOcupacion = Nothing
        Return SB
    End Function

    ''' <summary>
    ''' Funcion "MAIN" que controla el flujo y outs de peticiones de la agencia a la plataforma
    ''' </summary>
    ''' <param name="Peticion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerRespuesta(ByVal Peticion As String) As String

        ' FALLOHACER records whether any step failed, and Fallo says which one.
        Dim FALLOHACER As Boolean = False
        Dim SB As New StringBuilder
        Dim INFOCORRECTA As Boolean
        ' Only parsing is inside the Try. Exceptions from the login, search or reply steps, such
        ' as database or conversion errors, reach the caller of ObtenerRespuesta.
        Try
            ' If parsing throws, INFOCORRECTA keeps its default False.
            INFOCORRECTA = ObtenerInfoPeticion(Peticion)
        Catch ex As Exception
            'Una petición mal formada o incompleta no es correcta
            Me.Fallo = Errores.PeticionIncorrecta
        End Try
        ' Each step runs only if the previous one returned True, since each reads fields the
        ' previous one set.
        If INFOCORRECTA = True Then
            If LoginAgencia() = True Then
                If RealizaBusqueda() = True Then
                    SB = GeneraRespuesta()
                Else
                    FALLOHACER = True
                End If
            Else
                FALLOHACER = True
            End If
        Else
            FALLOHACER = True
        End If

        If FALLOHACER = True Then
            ' Fallo selects which fixed error document is returned in place of a result list.
            Select Case Me.Fallo
                Case Errores.ClavesIncorrectas
                    Return Me.ErrorClavesIncorrectas
                Case Errores.FechasIncorrectas
                    Return Me.ErrorFechasIncorrectas
                Case Errores.OcupacionIncorrecta
                    Return Me.ErrorOcupacionIncorrecta
                Case Errores.PeticionIncorrecta
                    Return Me.ErrorPeticionIncorrecta
            End Select

        Else
            ' On success, the whole reply built by GeneraRespuesta is returned as one string.
            Return SB.ToString
        End If

        ' Reached only if Fallo held a value outside the four cases.
        Return Nothing

    End Function

End Class
