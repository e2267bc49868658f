Imports System.Text
''' <summary>
''' Builds, without running it, one T-SQL batch that prices accommodation rates night by night for a
''' search. The constructor stores the destination and filter criteria. GENERACONSULTA adds the
''' party and stay parameters and returns the batch text. The batch fills table variables, applies
''' discounts, packages and free-night offers, returns two result sets (base nights, then extra
''' package nights) and inserts every chosen night into DISPOTMP.
''' </summary>
Public Class SQLXML
    ''' <summary>
    ''' Destination kind. "M" filters on MunicipiosAlojamiento.CODIGOMUNICIPIO, "P" on a province
    ''' code and "Z" on CODIGOZONA. When empty, the per-night query in GENERACONSULTA filters on
    ''' ColAlojamientos instead of a destination. Any other value adds no destination clause there.
    ''' </summary>
    Private Tipo As String
    ''' <summary>
    ''' Destination code compared with the column picked by Tipo. It is stored raw and passed
    ''' through TextoSQL at each place it is pasted into the SQL.
    ''' </summary>
    Private Codigodestino As String
    Private ColAlojamientos As Collection
    Private ColCategorias As Collection
    Private ColCaracteristicas As Collection
    ''' <summary>
    ''' Accommodation type codes, joined into an OR list on codigotipoalojamiento with no size
    ''' limit. Empty means no type filter.
    ''' </summary>
    Private ColTiposAlojamiento As Collection
    ''' <summary>
    ''' Board codes, joined into an OR list on pension in every per-night query. Empty means all
    ''' boards.
    ''' </summary>
    Private ColPensiones As Collection
    ''' <summary>
    ''' Arrival and departure dates as text. They are parsed with CDate under the current culture
    ''' and also pasted verbatim into SQL literals, so the text must be readable both by VB and by
    ''' SQL Server's date settings. Their "" defaults make CDate throw once GENERACONSULTA runs. The
    ''' number of nights is DateDiff(Day, FechaDesde, FechaHasta).
    ''' </summary>
    Private FechaDesde As String
    Private FechaHasta As String

    ''' <summary>
    ''' Keeps references to the caller's Collection objects rather than copies, so changes the
    ''' caller makes before calling GENERACONSULTA show up in the generated SQL.
    ''' </summary>
    Public Sub New(ByVal TipoDestino As String, ByVal destino As String, ByVal alojamientos As Collection, ByVal Categorias As Collection, ByVal caracteristicas As Collection, ByVal TiposAlojamientos As Collection, ByVal Pensiones As Collection, Optional ByVal Desde As String = "", Optional ByVal Hasta As String = "")
        Me.Tipo = TipoDestino
        Me.Codigodestino = destino
        Me.ColAlojamientos = alojamientos
        Me.ColCategorias = Categorias
        Me.ColCaracteristicas = caracteristicas
        Me.ColTiposAlojamiento = TiposAlojamientos
        Me.ColPensiones = Pensiones
        Me.FechaDesde = Desde
        Me.FechaHasta = Hasta

    End Sub

    ''' <summary>
    ''' Party counts arrive as numeric text and are mixed with numbers through implicit conversion,
    ''' so non-numeric text throws. Edad1 and Edad2 are age suffixes for child price columns.
    ''' Habitaciones is the room count. Disponibilidad picks package or non-package rates. The
    ''' StringBuilder is returned unexecuted. The caller runs it as one batch and reads two result
    ''' sets.
    ''' </summary>
    Public Function GENERACONSULTA(ByVal Adultos As String, ByVal Individuales As String, ByVal Pax3 As String, ByVal Pax4 As String, ByVal Ninos As String, ByVal Edad1 As String, ByVal Edad2 As String, ByVal Edad3 As String, ByVal Edad4 As String, ByVal N1 As String, ByVal N2 As String, ByVal Habitaciones As String, ByVal SOLOAPTOS As Boolean, ByVal PROGRAMA As String, ByVal Disponibilidad As String, ByVal CodigoAgencia As String) As StringBuilder
        Dim cont1 As Integer

        Dim Edades1() As String
        Dim Edades2() As String

        ' Collects every statement. vbCrLf separates statements, but SQL Server runs them all as a
        ' single batch sharing the declared table variables.
        Dim SQL As New StringBuilder()

        ' Escaped once here. TextoSQL doubles each quote, so escaping these values a second time
        ' would double the quotes again and change the literal.
        PROGRAMA = TextoSQL(PROGRAMA)
        Edad1 = TextoSQL(Edad1)
        Edad2 = TextoSQL(Edad2)
        Edad3 = TextoSQL(Edad3)
        Edad4 = TextoSQL(Edad4)

        ' Working table holding one candidate rate per night. ID joins accommodation, room type,
        ' board, package and a special-rate digit. ID2 is an identity so later statements can
        ' delete single rows. The INSERT in the loop fills the columns by position, so this column
        ' list and that SELECT list must change together.
        SQL.Append("DECLARE @DIA TABLE (ID VARCHAR(30),ID2 INT IDENTITY (1,1) PRIMARY KEY,FECHA DATETIME,CODIGOALOJAMIENTO VARCHAR(10),CODIGOPAQUETE VARCHAR(10),CONTRATO VARCHAR(10),TIPOHABITACION VARCHAR(4),PENSION VARCHAR(4),ORDEN INT,DISPONIBLE BIT,IMPORTE FLOAT,APLICACIONES INT,NOCHES INT,REGALO INT,PRIMERA BIT,ULTIMA BIT,BARATA BIT,MEDIA BIT,HAYBAR BIT,CODIGOBAR INT,PVPMINIMO BIT,MARKUP VARCHAR(10),COSTE FLOAT,PAQUETE BIT,NOCHEEXTRA BIT,DURACION INT,PENSIONEXTRA VARCHAR(4),CODIGOOFERTAVENTAANTICIPADA VARCHAR(20),CODIGOOFERTALARGAESTANCIA VARCHAR(20),CODIGOOFERTAREGALONOCHES VARCHAR(20), CODIGOOFERTAREGIMEN VARCHAR(20), NOREEMBOLSABLE BIT, TARIFAESPECIAL BIT, FLASH BIT)  ")
        SQL.Append(vbCrLf)
        ' Final rows, at most one per ID per night, with a generated CLAVE. The primary key
        ' rejects a second row with the same ID, date, contract and extra board.
        SQL.Append("DECLARE @DISPONIBILIDAD TABLE (ID VARCHAR(30),ID2 INT,FECHA DATETIME,CODIGOALOJAMIENTO VARCHAR(10),CONTRATO VARCHAR(10),CODIGOPAQUETE VARCHAR(10),TIPOHABITACION VARCHAR(4),PENSION VARCHAR(4),ORDEN INT,APLICACIONES INT,DISPONIBLE BIT,IMPORTE FLOAT,CLAVE VARCHAR(50),HAYBAR BIT,CODIGOBAR INT,PVPMINIMO BIT, MARKUP VARCHAR(10),COSTE FLOAT, PENSIONEXTRA VARCHAR(4),NOCHEEXTRA BIT,CODIGOOFERTAVENTAANTICIPADA VARCHAR(20),CODIGOOFERTALARGAESTANCIA VARCHAR(20),CODIGOOFERTAREGALONOCHES VARCHAR(20), CODIGOOFERTAREGIMEN VARCHAR(20),NOREEMBOLSABLE BIT, TARIFAESPECIAL BIT, FLASH BIT, PRIMARY KEY (ID,FECHA,CONTRATO,PENSIONEXTRA)) ")
        SQL.Append(vbCrLf)
        ' Free-night offer amounts per accommodation, room, board, package and special-rate flag.
        ' IDOFERTA lets the keep-the-largest-offer step delete the other rows.
        SQL.Append("DECLARE @OFERTA TABLE(IDOFERTA INT IDENTITY(1,1),CODIGOALOJAMIENTO VARCHAR(10),TIPOHABITACION VARCHAR(4),PENSION VARCHAR(4),IMPORTEOFERTA FLOAT,OFERTA VARCHAR(50),COSTEOFERTA FLOAT,CODIGOPAQUETE VARCHAR(10),TARIFAESPECIAL BIT, PRIMARY KEY (CODIGOALOJAMIENTO,TIPOHABITACION,PENSION,CODIGOPAQUETE,OFERTA,TARIFAESPECIAL)) ")
        SQL.Append(vbCrLf)
        ' Nights from @DISPONIBILIDAD whose rate carries a free-night offer, used as the base for
        ' @OFERTA.
        SQL.Append("DECLARE @PRUEBA TABLE(ID VARCHAR(30),FECHA DATETIME,CODIGOALOJAMIENTO VARCHAR(10),TIPOHABITACION VARCHAR(4),PENSION VARCHAR(4),NOCHES INT,REGALO INT,PRIMERA BIT,ULTIMA BIT,BARATA BIT,MEDIA BIT,PENSIONEXTRA VARCHAR(4),CODIGOOFERTAREGALONOCHES VARCHAR(20), PRIMARY KEY (ID,FECHA,PENSIONEXTRA)) ")
        SQL.Append(vbCrLf)
        ' Candidate accommodations, capped at 50 by the TOP 50 inserts below. MARGEN is the
        ' percentage later added to normal rates.
        SQL.Append("DECLARE @ALOJAMIENTOS TABLE(CODIGOALOJAMIENTO VARCHAR(10) PRIMARY KEY,CODIGOTIPOALOJAMIENTO VARCHAR(4),TIPOA BIT,NOMBRECOMERCIAL VARCHAR(150),CATEGORIA VARCHAR(4),COORDENADAS VARCHAR(50),DIRECCION VARCHAR(150),CODIGOPOSTAL VARCHAR(20),CODIGOMUNICIPIO VARCHAR(4),NOMBREMUNICIPIO VARCHAR(50),COORDENADASMUNICIPIO VARCHAR(50),CODIGOPROVINCIA VARCHAR(4),NOMBREPROVINCIA VARCHAR(20),CODIGOAUTONOMIA VARCHAR(4),NOMBREAUTONOMIA VARCHAR(50),CODIGOPAIS VARCHAR(4),NOMBREPAIS VARCHAR(50),CODIGOZONA VARCHAR(4),NOMBREZONA VARCHAR(50),SITUACION VARCHAR(MAX),HABITACIONES VARCHAR(MAX),SERVICIOS VARCHAR(MAX),FOLLETOS VARCHAR(MAX),FOTOS VARCHAR(MAX), MARGEN FLOAT) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @TMP TABLE (CODIGOALOJAMIENTO VARCHAR(10),TOTAL FLOAT,DISPONIBLE BIT) ")
        SQL.Append(vbCrLf)
        ' Scratch list of IDs to delete. Each use fills it, deletes the matching rows and then
        ' empties it, because later steps insert fresh ID lists into the same table.
        SQL.Append("DECLARE @BORRAR TABLE (ID VARCHAR(30)) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @TABLATMP TABLE (ID VARCHAR(30),FECHA DATETIME) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @TABLAPAQUETESTMP TABLE (ID VARCHAR(30),FECHA DATETIME,PENSION VARCHAR(4)) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @BORRARPAQUETES TABLE (ID VARCHAR(30),NUMERO INT) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @BORRAREXTRA TABLE (ID VARCHAR(30), EXTRA VARCHAR(4)) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @SERVICIOS TABLE (CODPQ VARCHAR(10), IMP FLOAT) ")
        SQL.Append(vbCrLf)
        ' For one literal agency code, province searches join PROVINCIASALOJAMIENTO and filter on
        ' its CODIGOPROVINCIA. Every other agency filters on the province column read straight
        ' from the main query. The M and Z texts are the same in both branches.
        If CodigoAgencia <> "013795" Then
            If Tipo = "M" Then
                SQL.Append("INSERT INTO @ALOJAMIENTOS SELECT TOP 50 CODIGO,CODIGOTIPOALOJAMIENTO,TIPOA,NOMBRECOMERCIAL,CATEGORIA,COORDENADAS,DIRECCION,CODIGOPOSTAL,Alojamientosdisponibilidad.CODIGOMUNICIPIO,NOMBREMUNICIPIO,COORDENADASMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,CONVERT(FLOAT,REPLACE(Margen,',','.')) FROM ALOJAMIENTOSDISPONIBILIDAD inner join programasalojamientos on alojamientosdisponibilidad.codigo=programasalojamientos.codigoalojamiento inner join MunicipiosAlojamiento on Alojamientosdisponibilidad.codigo=municipiosalojamiento.codigoalojamiento WHERE ACTIVO='TRUE' AND VENTAINTERNET='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' ")
            Else
                SQL.Append("INSERT INTO @ALOJAMIENTOS SELECT TOP 50 CODIGO,CODIGOTIPOALOJAMIENTO,TIPOA,NOMBRECOMERCIAL,CATEGORIA,COORDENADAS,DIRECCION,CODIGOPOSTAL,CODIGOMUNICIPIO,NOMBREMUNICIPIO,COORDENADASMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,CONVERT(FLOAT,REPLACE(Margen,',','.')) FROM ALOJAMIENTOSDISPONIBILIDAD inner join programasalojamientos on alojamientosdisponibilidad.codigo=programasalojamientos.codigoalojamiento WHERE ACTIVO='TRUE' AND VENTAINTERNET='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' ")
            End If
            Select Case Tipo
                Case "M"
                    SQL.Append(" AND MunicipiosAlojamiento.CODIGOMUNICIPIO='" & TextoSQL(Codigodestino) & "' ")
                Case "P"
                    SQL.Append(" AND CODIGOPROVINCIA='" & TextoSQL(Codigodestino) & "' ")
                Case "Z"
                    SQL.Append(" AND CODIGOZONA='" & TextoSQL(Codigodestino) & "' ")
            End Select
        Else
            If Tipo = "M" Then
                SQL.Append("INSERT INTO @ALOJAMIENTOS SELECT TOP 50 CODIGO,CODIGOTIPOALOJAMIENTO,TIPOA,NOMBRECOMERCIAL,CATEGORIA,COORDENADAS,DIRECCION,CODIGOPOSTAL,Alojamientosdisponibilidad.CODIGOMUNICIPIO,NOMBREMUNICIPIO,COORDENADASMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,CONVERT(FLOAT,REPLACE(Margen,',','.')) FROM ALOJAMIENTOSDISPONIBILIDAD inner join programasalojamientos on alojamientosdisponibilidad.codigo=programasalojamientos.codigoalojamiento inner join MunicipiosAlojamiento on Alojamientosdisponibilidad.codigo=municipiosalojamiento.codigoalojamiento WHERE ACTIVO='TRUE' AND VENTAINTERNET='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' ")
            ElseIf Tipo = "P" Then
                SQL.Append("INSERT INTO @ALOJAMIENTOS SELECT TOP 50 CODIGO,CODIGOTIPOALOJAMIENTO,TIPOA,NOMBRECOMERCIAL,CATEGORIA,COORDENADAS,DIRECCION,CODIGOPOSTAL,Alojamientosdisponibilidad.CODIGOMUNICIPIO,NOMBREMUNICIPIO,COORDENADASMUNICIPIO,PROVINCIASALOJAMIENTO.CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,CONVERT(FLOAT,REPLACE(Margen,',','.')) FROM ALOJAMIENTOSDISPONIBILIDAD inner join programasalojamientos on alojamientosdisponibilidad.codigo=programasalojamientos.codigoalojamiento inner join PROVINCIASALOJAMIENTO on Alojamientosdisponibilidad.codigo=PROVINCIASALOJAMIENTO.CODIGOALOJAMIENTO WHERE ACTIVO='TRUE' AND VENTAINTERNET='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' ")
            Else
                SQL.Append("INSERT INTO @ALOJAMIENTOS SELECT TOP 50 CODIGO,CODIGOTIPOALOJAMIENTO,TIPOA,NOMBRECOMERCIAL,CATEGORIA,COORDENADAS,DIRECCION,CODIGOPOSTAL,CODIGOMUNICIPIO,NOMBREMUNICIPIO,COORDENADASMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,CONVERT(FLOAT,REPLACE(Margen,',','.')) FROM ALOJAMIENTOSDISPONIBILIDAD inner join programasalojamientos on alojamientosdisponibilidad.codigo=programasalojamientos.codigoalojamiento WHERE ACTIVO='TRUE' AND VENTAINTERNET='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' ")
            End If
            Select Case Tipo
                Case "M"
                    SQL.Append(" AND MunicipiosAlojamiento.CODIGOMUNICIPIO='" & TextoSQL(Codigodestino) & "' ")
                Case "P"
                    SQL.Append(" AND PROVINCIASALOJAMIENTO.CODIGOPROVINCIA='" & TextoSQL(Codigodestino) & "' ")
                Case "Z"
                    SQL.Append(" AND CODIGOZONA='" & TextoSQL(Codigodestino) & "' ")
            End Select
        End If
        ' Keeps only rows flagged TIPOA, which the pricing below treats as the unit-priced kind of
        ' accommodation.
        If SOLOAPTOS = True Then SQL.Append(" AND TIPOA='TRUE' ")
        ' Appends an OR list of at most 50 codes, the same cap as TOP 50. With 60 codes, the 51st
        ' sets numero to 50 and the loop exits, so the last 10 are ignored here.
        If ColAlojamientos.Count > 0 Then
            SQL.Append(" and (")
            Dim numero As Integer
            For Each cod As String In ColAlojamientos
                If numero < 50 Then
                    If numero = 0 Then
                        SQL.Append(" codigo='" & TextoSQL(cod) & "' ")
                    Else
                        SQL.Append(" or codigo='" & TextoSQL(cod) & "' ")
                    End If
                    numero = numero + 1
                Else
                    Exit For
                End If
            Next
            SQL.Append(") ")
        End If

        ' Unlike the accommodation list, every type code is appended. Values are escaped with
        ' TextoSQL.
        If ColTiposAlojamiento.Count > 0 Then
            SQL.Append(" and (")
            Dim numero As Integer
            For Each cod As String In ColTiposAlojamiento
                If numero = 0 Then
                    SQL.Append(" codigotipoalojamiento='" & TextoSQL(cod) & "' ")
                Else
                    SQL.Append(" or codigotipoalojamiento='" & TextoSQL(cod) & "' ")
                End If
                numero = numero + 1
            Next
            SQL.Append(") ")
        End If

        SQL.Append(vbCrLf)
        ' @NUM counts the chosen accommodations. When it is zero the whole pricing block up to END
        ' is skipped, and the final SELECTs run against empty tables, returning empty result sets.
        SQL.Append("DECLARE @NUM INT ")
        SQL.Append("SELECT @NUM=COUNT(CODIGOALOJAMIENTO) FROM @ALOJAMIENTOS ")
        SQL.Append(" IF @NUM > 0 ")
        SQL.Append(" BEGIN ")
        ' Runs once per night from arrival to the night before departure. For 01/07 to 04/07,
        ' DateDiff(01/07, 03/07) = 2, so cont1 takes 0..2 for the nights of the 1st, 2nd and 3rd.
        ' If departure equals arrival the upper bound is -1 and no night is generated.
        For cont1 = 0 To DateDiff(DateInterval.Day, CDate(FechaDesde), DateAdd(DateInterval.Day, -1, CDate(FechaHasta)))
            Dim fecha As String
            ' The night's date as CStr text in the current culture. It is written into @DIA and
            ' compared with FECHA, so SQL Server must parse it as the same day.
            fecha = CStr(DateAdd(DateInterval.Day, cont1, CDate(FechaDesde)))
            ' Weekday name of the arrival date, not of the night being generated, with é and á
            ' removed. It is glued into column names such as <day>VA, <day>LE, <day>NR and
            ' ENTRADA<day>, so the culture must produce names that match those columns.
            Dim dia2 As String = Format(CDate(FechaDesde), "dddd").Replace("é", "e").Replace("á", "a")
            ' One INSERT per night. Rows sharing every GROUP BY column collapse into one with
            ' summed IMPORTE. ID example: accommodation H1, room DBL, board AD, empty package and
            ' NULL special flag give H1DBLAD0. FECHA is the loop's night; the remaining columns
            ' follow the @DIA order.
            SQL.Append("INSERT INTO @DIA Select D.CODIGOALOJAMIENTO + TIPOHABITACION + PENSION + D.CODIGOPAQUETE + CONVERT(VARCHAR(1),ISNULL(TARIFAESPECIAL,'0')), '" & fecha & "',D.CodigoAlojamiento,D.CODIGOPAQUETE,CONTRATO,Tipohabitacion,Pension,Orden,DISPONIBLE,")
            ' IMPORTE is a nested CASE with four outcomes. Both the early-booking and the
            ' long-stay discount apply (the long stay only if ACUMULATIVALE), early booking only,
            ' long stay only, or neither. Each outcome prices hotel rows (TIPOA FALSE) per person
            ' and unit rows per unit plus board.
            SQL.Append("(SUM(CASE ")
            ' Early-booking rule, always checked against the arrival date. The discount text must
            ' be non-empty. Today must be at least DIASANTELACION days before arrival, and
            ' FECHALIMITEVA must be empty or not yet passed. The stay must fit the minimum and
            ' maximum, where '0' or empty means no maximum. Finally, either the weekday flag is
            ' set (MESOSEMANAVA TRUE) or the arrival day of month is one of DIA1VA..DIA6VA.
            SQL.Append("   WHEN DESCUENTOVENTAANTICIPADA <>'' AND (DIASANTELACION <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITEVA = '' OR CONVERT(DATETIME,FECHALIMITEVA) >= CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMAVA='' OR ESTANCIAMINIMAVA <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMAVA='' OR ESTANCIAMAXIMAVA = '0' OR ESTANCIAMAXIMAVA >= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANAVA='TRUE' AND " & dia2 & "VA='TRUE') OR (MESOSEMANAVA='FALSE' AND (DIA1VA='" & CDate(FechaDesde).Day & "' OR DIA2VA='" & CDate(FechaDesde).Day & "' OR DIA3VA='" & CDate(FechaDesde).Day & "' OR DIA4VA='" & CDate(FechaDesde).Day & "' OR DIA5VA='" & CDate(FechaDesde).Day & "' OR DIA6VA='" & CDate(FechaDesde).Day & "'))) THEN ")
            SQL.Append(" " & vbTab & " CASE ")
            ' Long-stay rule, the same shape as early booking, plus NOCHESLE up to the stay
            ' length. Inside the early-booking branch it also needs ACUMULATIVALE='TRUE', because
            ' only then are both discounts multiplied together.
            SQL.Append(vbTab & vbTab & "WHEN DESCUENTOLARGAESTANCIA <> '' AND (NOCHESLE <= " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & ") AND (DIASANTELACIONLE <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITELE='' OR CONVERT(DATETIME,FECHALIMITELE)>= CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMALE='' OR ESTANCIAMINIMALE <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMALE='' OR ESTANCIAMAXIMALE='0' OR ESTANCIAMAXIMALE >=DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANALE='TRUE' AND " & dia2 & "LE='TRUE') OR (MESOSEMANALE='FALSE' AND (DIA1LE='" & CDate(FechaDesde).Day & "' OR DIA2LE='" & CDate(FechaDesde).Day & "' OR DIA3LE='" & CDate(FechaDesde).Day & "' OR DIA4LE='" & CDate(FechaDesde).Day & "' OR DIA5LE='" & CDate(FechaDesde).Day & "' OR DIA6LE='" & CDate(FechaDesde).Day & "'))) AND ACUMULATIVALE='TRUE' THEN ")
            SQL.Append(vbTab & vbTab & vbTab & "CASE TIPOA ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & "WHEN 'FALSE' THEN ")
            ' Per-person hotel price. (ImporteCostePax + ImporteCostePaxAlimenticio) × Adultos,
            ' plus the single, third-person and fourth-person supplements times their counts, plus
            ' child columns. With Pax 40, board 10 and 2 adults, the base term is 100.
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "((((((ImporteCostePax + ImporteCostePaxAlimenticio) * " & Adultos & " ) ")
            ' Individuales is text compared with 0, so VB converts it to a number. Zero counts
            ' leave their term out of the SQL entirely.
            If Individuales > 0 Then SQL.Append(" + ((ImporteCosteIndividual) * " & Individuales & ")")
            If Pax3 > 0 Then SQL.Append(" + (ImporteCoste3PAX * " & Pax3 & ")")
            If Pax4 > 0 Then SQL.Append(" + (ImporteCoste4Pax * " & Pax4 & ")")
            ' Child prices come from columns named by age. With Edad1 "5" the term is
            ' [ImporteCosteN15]. ColumnaSQL brackets the name so the age text cannot end the
            ' identifier.
            If Ninos > 0 Then SQL.Append("  + " & ColumnaSQL("ImporteCosteN1" & Edad1))
            ' A second child is priced from the N2 column when there are exactly two adults,
            ' otherwise again from the N1 column. Children beyond the second add no term.
            If Ninos > 1 Then
                If Adultos = 2 Then
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN2" & Edad2))
                Else
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN1" & Edad2))
                End If
            End If
            ' Applies both discounts in sequence, with comma decimals turned into points first. A
            ' base of 200 with early booking 10 and long stay 5 gives 200 × 0.9 × 0.95 = 171.
            SQL.Append(") * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOVENTAANTICIPADA,',','.')) / 100))) ) * (1 - (CONVERT(FLOAT,REPLACE(DESCUENTOLARGAESTANCIA,',','.'))/100))) ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & "ELSE ")
            ' Unit price: ImporteCostePax once, plus ImporteCostePaxAlimenticio per person. The +
            ' binds tighter than &, so the person count is summed in VB and pasted as one number.
            ' For 2 adults and 1 child the SQL reads × 3.
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "((((((ImporteCostePax + (ImporteCostePaxAlimenticio * " & CInt(Adultos) + CInt(Individuales) + CInt(Pax3) + CInt(Pax4) + CInt(Ninos) & ")))) * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOVENTAANTICIPADA,',','.')) / 100))) ) * (1 - (CONVERT(FLOAT,REPLACE(DESCUENTOLARGAESTANCIA,',','.'))/100))) ")
            SQL.Append("                End ")
            ' The early-booking rule held but the cumulative long-stay rule did not, so only the
            ' early-booking factor is applied.
            SQL.Append(vbTab & vbTab & vbTab & "ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & "CASE TIPOA ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "WHEN 'FALSE' THEN ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "((((ImporteCostePax + ImporteCostePaxAlimenticio) * " & Adultos & " ) ")
            If Individuales > 0 Then SQL.Append(" + (ImporteCosteIndividual * " & Individuales & ") ")
            If Pax3 > 0 Then SQL.Append(" + (ImporteCoste3PAX * " & Pax3 & ")")
            If Pax4 > 0 Then SQL.Append(" + (ImporteCoste4Pax * " & Pax4 & ")")
            If Ninos > 0 Then SQL.Append("  + " & ColumnaSQL("ImporteCosteN1" & Edad1))
            If Ninos > 1 Then
                If Adultos = "2" Then
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN2" & Edad2))
                Else
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN1" & Edad2))
                End If
            End If
            ' Early-booking factor alone. A base of 200 at 10 gives 180.
            SQL.Append(" ) * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOVENTAANTICIPADA,',','.')) / 100))) ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "   ((((ImporteCostePax + (ImporteCostePaxAlimenticio * " & CInt(Adultos) + CInt(Individuales) + CInt(Pax3) + CInt(Pax4) + CInt(Ninos) & ")))) * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOVENTAANTICIPADA,',','.')) / 100))) ")
            SQL.Append("                    End ")
            SQL.Append("            End ")
            ' Early booking did not apply. Here the long-stay rule is tested without
            ' ACUMULATIVALE, because there is nothing to stack it with.
            SQL.Append(vbTab & "    ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & "CASE ")
            SQL.Append(vbTab & vbTab & vbTab & "    WHEN DESCUENTOLARGAESTANCIA <> '' AND (NOCHESLE <= " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & ") AND (DIASANTELACIONLE <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITELE='' OR CONVERT(DATETIME,FECHALIMITELE)>=CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMALE='' OR ESTANCIAMINIMALE <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMALE='' OR ESTANCIAMAXIMALE='0' OR ESTANCIAMAXIMALE >=DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANALE='TRUE' AND " & dia2 & "LE='TRUE') OR (MESOSEMANALE='FALSE' AND (DIA1LE='" & CDate(FechaDesde).Day & "' OR DIA2LE='" & CDate(FechaDesde).Day & "' OR DIA3LE='" & CDate(FechaDesde).Day & "' OR DIA4LE='" & CDate(FechaDesde).Day & "' OR DIA5LE='" & CDate(FechaDesde).Day & "' OR DIA6LE='" & CDate(FechaDesde).Day & "'))) THEN ")
            SQL.Append("  " & vbTab & vbTab & vbTab & vbTab & "    CASE TIPOA ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "    WHEN 'FALSE' THEN ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "    ((((ImporteCostePax + ImporteCostePaxAlimenticio) * " & Adultos & " ) ")
            If Individuales > 0 Then SQL.Append(" + (ImporteCosteIndividual * " & Individuales & ") ")
            If Pax3 > 0 Then SQL.Append(" + (ImporteCoste3PAX * " & Pax3 & ")")
            If Pax4 > 0 Then SQL.Append(" + (ImporteCoste4Pax * " & Pax4 & ")")
            If Ninos > 0 Then SQL.Append("  + " & ColumnaSQL("ImporteCosteN1" & Edad1))
            If Ninos > 1 Then
                If Adultos = "2" Then
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN2" & Edad2))
                Else
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN1" & Edad2))
                End If
            End If
            ' Long-stay factor alone. A base of 200 at 5 gives 190.
            SQL.Append(") * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOLARGAESTANCIA,',','.')) / 100))) ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "    ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "    ((((ImporteCostePax + (ImporteCostePaxAlimenticio * " & CInt(Adultos) + CInt(Individuales) + CInt(Pax3) + CInt(Pax4) + CInt(Ninos) & ")))) * (1- (CONVERT(FLOAT,REPLACE(DESCUENTOLARGAESTANCIA,',','.')) / 100))) ")
            SQL.Append("                        End ")
            ' No discount applies, so the undiscounted per-person or per-unit sum is used.
            SQL.Append(vbTab & vbTab & "            ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & "            CASE TIPOA ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & "            WHEN 'FALSE' THEN ")
            SQL.Append("            " & vbTab & vbTab & vbTab & vbTab & vbTab & "(((ImporteCostePax + ImporteCostePaxAlimenticio) * " & Adultos & " ) ")
            If Individuales > 0 Then SQL.Append(" + (ImporteCosteIndividual * " & Individuales & ") ")
            If Pax3 > 0 Then SQL.Append(" + (ImporteCoste3PAX * " & Pax3 & ")")
            If Pax4 > 0 Then SQL.Append(" + (ImporteCoste4Pax * " & Pax4 & ")")
            If Ninos > 0 Then SQL.Append("  + " & ColumnaSQL("ImporteCosteN1" & Edad1))
            If Ninos > 1 Then
                If Adultos = "2" Then
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN2" & Edad2))
                Else
                    SQL.Append(" + " & ColumnaSQL("ImporteCosteN1" & Edad2))
                End If
            End If
            SQL.Append(") ")
            SQL.Append(vbTab & vbTab & vbTab & "            " & vbTab & "ELSE ")
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "            (((ImporteCostePax + (ImporteCostePaxAlimenticio * " & CInt(Adultos) + CInt(Individuales) + CInt(Pax3) + CInt(Pax4) + CInt(Ninos) & ")))) ")
            SQL.Append("                            End ")
            SQL.Append("                    End ")
            SQL.Append(vbTab & "    END))  AS IMPORTE,")
            ' APLICACIONES records which discounts shaped IMPORTE, using the same conditions. 1
            ' means both, 2 early booking only, 3 long stay only, 0 none. The offer-code updates
            ' and the observation texts decode these numbers.
            SQL.Append("        ((CASE ")
            SQL.Append("             WHEN DESCUENTOVENTAANTICIPADA <>'' AND (DIASANTELACION <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITEVA = '' OR CONVERT(DATETIME,FECHALIMITEVA) >= CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMAVA='' OR ESTANCIAMINIMAVA <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMAVA='' OR ESTANCIAMAXIMAVA = '0' OR ESTANCIAMAXIMAVA >= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANAVA='TRUE' AND " & dia2 & "VA='TRUE') OR (MESOSEMANAVA='FALSE' AND (DIA1VA='" & CDate(FechaDesde).Day & "' OR DIA2VA='" & CDate(FechaDesde).Day & "' OR DIA3VA='" & CDate(FechaDesde).Day & "' OR DIA4VA='" & CDate(FechaDesde).Day & "' OR DIA5VA='" & CDate(FechaDesde).Day & "' OR DIA6VA='" & CDate(FechaDesde).Day & "'))) THEN ")
            SQL.Append("            " & vbTab & "CASE ")
            SQL.Append("                    WHEN DESCUENTOLARGAESTANCIA <> '' AND (NOCHESLE <= " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & ") AND (DIASANTELACIONLE <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITELE='' OR CONVERT(DATETIME,FECHALIMITELE)>=CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMALE='' OR ESTANCIAMINIMALE <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMALE='' OR ESTANCIAMAXIMALE='0' OR ESTANCIAMAXIMALE >=DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANALE='TRUE' AND " & dia2 & "LE='TRUE') OR (MESOSEMANALE='FALSE' AND (DIA1LE='" & CDate(FechaDesde).Day & "' OR DIA2LE='" & CDate(FechaDesde).Day & "' OR DIA3LE='" & CDate(FechaDesde).Day & "' OR DIA4LE='" & CDate(FechaDesde).Day & "' OR DIA5LE='" & CDate(FechaDesde).Day & "' OR DIA6LE='" & CDate(FechaDesde).Day & "'))) AND ACUMULATIVALE='TRUE' THEN ")
            SQL.Append("                        1 ")
            SQL.Append("            " & vbTab & vbTab & "ELSE ")
            SQL.Append("                        2 ")
            SQL.Append("                    End ")
            SQL.Append("            ELSE ")
            SQL.Append("            " & vbTab & "CASE ")
            SQL.Append("            " & vbTab & vbTab & "WHEN DESCUENTOLARGAESTANCIA <> '' AND (NOCHESLE <= " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & ") AND (DIASANTELACIONLE <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITELE='' OR CONVERT(DATETIME,FECHALIMITELE)>=CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMALE='' OR ESTANCIAMINIMALE <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMALE='' OR ESTANCIAMAXIMALE='0' OR ESTANCIAMAXIMALE >=DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANALE='TRUE' AND " & dia2 & "LE='TRUE') OR (MESOSEMANALE='FALSE' AND (DIA1LE='" & CDate(FechaDesde).Day & "' OR DIA2LE='" & CDate(FechaDesde).Day & "' OR DIA3LE='" & CDate(FechaDesde).Day & "' OR DIA4LE='" & CDate(FechaDesde).Day & "' OR DIA5LE='" & CDate(FechaDesde).Day & "' OR DIA6LE='" & CDate(FechaDesde).Day & "'))) THEN ")
            SQL.Append("                        3 ")
            SQL.Append("            " & vbTab & vbTab & "ELSE ")
            SQL.Append("                        0 ")
            SQL.Append("                    End ")
            SQL.Append("            END))  AS APLICACIONES,")
            SQL.Append("  NOCHES,")

            ' REGALO holds free nights when the free-night offer's advance, deadline, stay and day
            ' rules hold. Otherwise it is '', which becomes 0 when stored in the INT column.
            SQL.Append(" ((CASE ")
            SQL.Append(vbTab & "WHEN NOCHES <>'' AND (DIASANTELACIONNR <= DATEDIFF(DAY,GETDATE(),'" & FechaDesde & "')) AND (FECHALIMITENR = '' OR CONVERT(DATETIME,FECHALIMITENR) >= CONVERT(VARCHAR(10),GETDATE(),103)) AND (ESTANCIAMINIMANR='' OR ESTANCIAMINIMANR <= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND (ESTANCIAMAXIMANR='' OR ESTANCIAMAXIMANR = '0' OR ESTANCIAMAXIMANR >= DATEDIFF(DAY,'" & FechaDesde & "','" & FechaHasta & "')) AND ((MESOSEMANANR='TRUE' AND " & dia2 & "NR='TRUE') OR (MESOSEMANANR='FALSE' AND (DIA1NR='" & CDate(FechaDesde).Day & "' OR DIA2NR='" & CDate(FechaDesde).Day & "' OR DIA3NR='" & CDate(FechaDesde).Day & "' OR DIA4NR='" & CDate(FechaDesde).Day & "' OR DIA5NR='" & CDate(FechaDesde).Day & "' OR DIA6NR='" & CDate(FechaDesde).Day & "'))) THEN ")
            ' Free nights = NOCHES − FACTURABLES. A 7-night offer billing 6 gives 1.
            SQL.Append("       Convert(VARCHAR(2), Convert(Int, NOCHES) - Convert(Int, FACTURABLES))")
            SQL.Append("    ELSE ")
            SQL.Append("       '' ")
            SQL.Append("    END)) AS REGALO,")
            ' The FROM clause is chosen to match the destination filter below. "M" joins
            ' MUNICIPIOSALOJAMIENTO as M, and "P" for the special agency joins
            ' PROVINCIASALOJAMIENTO as P. Other cases read the province or zone columns from D
            ' itself.
            If Tipo = "M" Then
                ' The literal '0' fills COSTE, which stays 0 until the markup update. Column order
                ' must match @DIA.
                SQL.Append("PRIMERA,ULTIMA,BARATA,MEDIA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,'0',PAQUETE,NOCHEEXTRA,DURACION,PENSIONEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN, NOREEMBOLSABLE,ISNULL(TARIFAESPECIAL,'FALSE'), ISNULL(FLASH,'FALSE') From DISPONIBILIDADALOJAMIENTOSWEB as D WITH (NOLOCK) INNER JOIN MUNICIPIOSALOJAMIENTO AS M ON D.CODIGOALOJAMIENTO=M.CODIGOALOJAMIENTO WHERE ")
            ElseIf Tipo = "P" Then
                If CodigoAgencia <> "013795" Then
                    SQL.Append("PRIMERA,ULTIMA,BARATA,MEDIA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,'0',PAQUETE,NOCHEEXTRA,DURACION,PENSIONEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN,NOREEMBOLSABLE,ISNULL(TARIFAESPECIAL,'FALSE'), ISNULL(FLASH,'FALSE') From DISPONIBILIDADALOJAMIENTOSWEB as D WITH (NOLOCK) WHERE ")
                Else
                    SQL.Append("PRIMERA,ULTIMA,BARATA,MEDIA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,'0',PAQUETE,NOCHEEXTRA,DURACION,PENSIONEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN,NOREEMBOLSABLE,ISNULL(TARIFAESPECIAL,'FALSE'), ISNULL(FLASH,'FALSE') From DISPONIBILIDADALOJAMIENTOSWEB as D WITH (NOLOCK) INNER JOIN PROVINCIASALOJAMIENTO AS P ON D.CODIGOALOJAMIENTO=P.CODIGOALOJAMIENTO WHERE ")
                End If
            Else
                SQL.Append("PRIMERA,ULTIMA,BARATA,MEDIA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,'0',PAQUETE,NOCHEEXTRA,DURACION,PENSIONEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN,NOREEMBOLSABLE,ISNULL(TARIFAESPECIAL,'FALSE'), ISNULL(FLASH,'FALSE') From DISPONIBILIDADALOJAMIENTOSWEB as D WITH (NOLOCK) WHERE ")
            End If
            ' A destination, when given, replaces the accommodation list in this per-night filter.
            ' Only an empty Tipo falls back to ColAlojamientos.
            If Tipo <> "" Then
                Select Case Tipo
                    Case "M"
                        SQL.Append("M.CODIGOMUNICIPIO='" & TextoSQL(Codigodestino) & "' ")
                    Case "P"
                        If CodigoAgencia <> "013795" Then
                            SQL.Append("CODIGOPROVINCIA='" & TextoSQL(Codigodestino) & "' ")
                        Else
                            SQL.Append("P.CODIGOPROVINCIA='" & TextoSQL(Codigodestino) & "' ")
                        End If
                    Case "Z"
                        SQL.Append("CODIGOZONA='" & TextoSQL(Codigodestino) & "' ")
                End Select
            Else
                ' Unlike the @ALOJAMIENTOS filter, every code is listed here. Rows for
                ' accommodations outside @ALOJAMIENTOS are later dropped by the joins on it.
                If ColAlojamientos.Count > 0 Then
                    SQL.Append(" (")
                    Dim numero As Integer = 0
                    For Each cod As String In ColAlojamientos
                        If numero = 0 Then
                            SQL.Append(" D.codigoalojamiento='" & TextoSQL(cod) & "' ")
                        Else
                            SQL.Append(" or D.codigoalojamiento='" & TextoSQL(cod) & "' ")
                        End If
                        numero = numero + 1
                    Next
                    SQL.Append(") ")
                End If
            End If
            If SOLOAPTOS = True Then SQL.Append(" AND TIPOA='TRUE' ")
            ' "E" keeps non-package rates plus special and flash rates. "P" keeps packages only.
            ' Any other value keeps both.
            Select Case Disponibilidad
                Case "E"
                    SQL.Append(" AND (PAQUETE='FALSE' OR TARIFAESPECIAL='TRUE' OR FLASH='TRUE') ")
                Case "P"
                    SQL.Append(" AND PAQUETE='TRUE' ")
            End Select

            If ColPensiones.Count > 0 Then
                SQL.Append(" and (")
                Dim numero As Integer = 0
                For Each cod As String In ColPensiones
                    If numero = 0 Then
                        SQL.Append(" pension='" & TextoSQL(cod) & "' ")
                    Else
                        SQL.Append(" or pension='" & TextoSQL(cod) & "' ")
                    End If
                    numero = numero + 1
                Next
                SQL.Append(") ")
            End If
            ' Only available rows for this exact night. FECHA is compared with the
            ' culture-formatted date text.
            SQL.Append(" AND FECHA='" & fecha & "' ")
            SQL.Append(" AND DISPONIBLE='TRUE' ")
            Dim personas As Integer
            SQL.Append(" AND ((MINIMOPAX >= ")
            ' personas is the total party size in both branches. Unit rows need MINIMOPAX at least
            ' that size; hotel rows skip the check. 2 adults and 1 child give 3.
            If CDbl(Adultos & Pax3 & Pax4 & Individuales & Ninos) Mod CDbl(Habitaciones) > 0 Then
                personas = CInt(Adultos) + CInt(Pax3) + CInt(Pax4) + CInt(Individuales) + CInt(Ninos)
            Else
                personas = CInt(Adultos) + CInt(Pax3) + CInt(Pax4) + CInt(Individuales) + CInt(Ninos)
            End If
            SQL.Append(personas & " AND TIPOA='TRUE') OR TIPOA='FALSE') ")
            ' Hotel rows must allow the room use the party needs: singles need PERMITEIND, a third
            ' person or any child needs PERMITETRI, and exactly four people need PERMITECUAD. Unit
            ' rows pass regardless.
            If CInt(Individuales) > 0 Then SQL.Append(" AND ((PERMITEIND='TRUE' and TIPOA='FALSE') OR TIPOA='TRUE') ")
            If CInt(Pax3) > 0 Or CInt(Ninos) > 0 Then SQL.Append(" AND ((PERMITETRI='TRUE' AND TIPOA='FALSE') OR TIPOA='TRUE')")
            If CInt(Individuales) + CInt(Adultos) + CInt(Pax3) + CInt(Pax4) + CInt(Ninos) = 4 Then SQL.Append(" AND ((PERMITECUAD='TRUE' AND TIPOA='FALSE') OR TIPOA='TRUE')")
            ' Requires a price in every column the IMPORTE formula will read for this party, so a
            ' hotel rate is not priced from a NULL supplement or child column.
            If Adultos > 0 Then SQL.Append(" AND IMPORTECOSTEPAX > 0 ")
            If Individuales > 0 Then SQL.Append(" AND ((IMPORTECOSTEINDIVIDUAL IS NOT NULL AND IMPORTECOSTEINDIVIDUAL > 0 AND TIPOA='FALSE') OR TIPOA='TRUE')")
            If Pax3 > 0 Then SQL.Append(" AND ((IMPORTECOSTE3PAX IS NOT NULL  AND TIPOA='FALSE') OR TIPOA='TRUE')")
            If Pax4 > 0 Then SQL.Append("And ((IMPORTECOSTE4PAX IS NOT NULL AND TIPOA='FALSE') OR TIPOA='TRUE')")
            If Ninos > 0 Then SQL.Append(" AND ((" & ColumnaSQL("IMPORTECOSTEN1" & Edad1) & " IS NOT NULL AND TIPOA='FALSE') OR TIPOA='TRUE')")
            If Ninos > 1 Then
                If Adultos = "2" Then
                    SQL.Append(" AND ((" & ColumnaSQL("IMPORTECOSTEN2" & Edad2) & " IS NOT NULL AND TIPOA='FALSE') OR TIPOA='TRUE')")
                Else
                    SQL.Append(" AND ((" & ColumnaSQL("IMPORTECOSTEN1" & Edad2) & " IS NOT NULL AND TIPOA='FALSE') OR TIPOA='TRUE')")
                End If
            End If
            ' Stay length must lie within EstanciaMinima and EstanciaMaxima, with empty meaning no
            ' limit. A 4-night stay fails a minimum of 5.
            SQL.Append(" AND (EstanciaMinima ='' or " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & ">= Convert(int,Estanciaminima)) ")
            SQL.Append(" AND (EstanciaMaxima ='' or " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & "<= Convert(Int,EstanciaMaxima)) ")
            ' Release: today must be at least Release days before arrival. An empty value means no
            ' release limit.
            SQL.Append(" AND (Release = '' or (Convert(int,Release) <= datediff(day,getdate(),convert(datetime,'" & CDate(FechaDesde) & "')))) ")
            ' Cupo, when set, must cover the requested room count.
            SQL.Append(" AND (Cupo='' or Convert(int,Cupo) >= " & Habitaciones & ") ")
            ' Arrival is allowed when the weekday column ENTRADA<day> is TRUE. Otherwise the
            ' arrival day of month must match one of ENTRADADIA1..6, where '0' marks an unused
            ' slot.
            SQL.Append(" AND (ENTRADA" & dia2 & "='TRUE' OR ((ENTRADADIA1<>'0' AND ENTRADADIA1='" & CDate(FechaDesde).Day & "') OR (ENTRADADIA2<>'0' AND ENTRADADIA2='" & CDate(FechaDesde).Day & "') OR (ENTRADADIA3<>'0' AND ENTRADADIA3='" & CDate(FechaDesde).Day & "') OR (ENTRADADIA4<>'0' AND ENTRADADIA4='" & CDate(FechaDesde).Day & "') OR (ENTRADADIA5<>'0' AND ENTRADADIA5='" & CDate(FechaDesde).Day & "') OR (ENTRADADIA6<>'0' AND ENTRADADIA6='" & CDate(FechaDesde).Day & "'))) ")
            ' Package rates need the stay length between DURACION and DURACION + NUMEXTRA. With
            ' DURACION 5 and NUMEXTRA 2, stays of 5 to 7 nights qualify.
            SQL.Append(" AND (( ('" & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & "' BETWEEN DURACION AND (DURACION + NUMEXTRA)) AND PAQUETE='TRUE') OR PAQUETE='FALSE') ")
            ' When HABITACIONESDIAPERMITE is above 0, habitacionesdia must cover the requested
            ' rooms. At 0 there is no per-day room limit.
            SQL.Append(" AND (((CONVERT(INT,HABITACIONESDIAPERMITE) > 0) AND (Convert(int,habitacionesdia) >= " & Habitaciones & ")) OR (CONVERT(INT,HABITACIONESDIAPERMITE) = 0))")
            ' Groups by every column the SELECT reads outside SUM, including the weekday columns
            ' built from dia2. Identical rates are therefore merged and their IMPORTE summed.
            SQL.Append(" GROUP BY D.codigoalojamiento,CONTRATO,tipohabitacion,pension,Orden,DISPONIBLE,DESCUENTOVENTAANTICIPADA,DIASANTELACION,FECHALIMITEVA,ESTANCIAMINIMAVA,ESTANCIAMAXIMAVA,MESOSEMANAVA," & dia2 & "VA,DIA1VA,DIA2VA,DIA3VA,DIA4VA,DIA5VA,DIA6VA,DESCUENTOLARGAESTANCIA,NOCHESLE,DIASANTELACIONLE,FECHALIMITELE,ESTANCIAMINIMALE,ESTANCIAMAXIMALE,MESOSEMANALE," & dia2 & "LE,DIA1LE,DIA2LE,DIA3LE,DIA4LE,DIA5LE,DIA6LE,ACUMULATIVALE,NOCHES,FACTURABLES,DIASANTELACIONNR,FECHALIMITENR,ESTANCIAMINIMANR,ESTANCIAMAXIMANR,MESOSEMANANR," & dia2 & "NR,DIA1NR,DIA2NR,DIA3NR,DIA4NR,DIA5NR,DIA6NR,PRIMERA,ULTIMA,BARATA,MEDIA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,PAQUETE,NOCHEEXTRA,DURACION,CODIGOPAQUETE,PENSIONEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN,NOREEMBOLSABLE,ISNULL(TARIFAESPECIAL,'FALSE'),ISNULL(FLASH,'FALSE'),CONVERT(VARCHAR(1),ISNULL(D.TARIFAESPECIAL,'0'))")
            SQL.Append(vbCrLf)
        Next
        ' Removes special-rate rows whose contract is not a special-rate contract of this program
        ' covering that night. It also removes flash rows whose contract has no flash package and
        ' program period covering that night.
        SQL.Append("DELETE @DIA WHERE ID2 IN (SELECT ID2 FROM @DIA AS D WHERE TARIFAESPECIAL='TRUE' AND CONTRATO NOT IN (SELECT CODIGOCONTRATO FROM PROGRAMACONTRATO INNER JOIN CONTRATOS ON PROGRAMACONTRATO.CODIGOCONTRATO=CONTRATOS.CODIGO INNER JOIN PERIODOSPROGRAMACONTRATO ON PROGRAMACONTRATO.CODIGO=PERIODOSPROGRAMACONTRATO.CODIGOPROGRAMACONTRATO WHERE CONTRATOS.TARIFAESPECIAL='TRUE' AND CODIGOPROGRAMA='" & PROGRAMA & "' AND D.FECHA BETWEEN CONVERT(DATETIME,FECHADESDE) AND CONVERT(DATETIME,FECHAHASTA))) OR ID2 IN (SELECT ID2 FROM @DIA AS D WHERE FLASH='TRUE' AND CONTRATO NOT IN (SELECT PROGRAMACONTRATO.CODIGOCONTRATO FROM PROGRAMACONTRATO INNER JOIN CONTRATOS ON PROGRAMACONTRATO.CODIGOCONTRATO=CONTRATOS.CODIGO INNER JOIN PERIODOSPROGRAMACONTRATO ON PROGRAMACONTRATO.CODIGO=PERIODOSPROGRAMACONTRATO.CODIGOPROGRAMACONTRATO INNER JOIN PAQUETESFLASH ON CONTRATOS.CODIGO=PAQUETESFLASH.CODIGOCONTRATO WHERE CODIGOPROGRAMA='" & PROGRAMA & "' AND D.FECHA BETWEEN CONVERT(DATETIME,FECHADESDE) AND CONVERT(DATETIME,FECHAHASTA))) ")
        SQL.Append(vbCrLf)
        ' An extra-night row is kept only when its extra board equals its own board.
        SQL.Append("DELETE @DIA WHERE PENSIONEXTRA <> PENSION AND NOCHEEXTRA='TRUE'")
        SQL.Append(vbCrLf)
        ' '-1' marks an early-booking offer that was not applied (APLICACIONES 3 or 0). Such
        ' nights also lose the non-refundable flag. The next update does the same for long stay
        ' when APLICACIONES is 2 or 0.
        SQL.Append("UPDATE @DIA SET CODIGOOFERTAVENTAANTICIPADA='-1',NOREEMBOLSABLE='FALSE' WHERE CODIGOOFERTAVENTAANTICIPADA IS NULL OR (APLICACIONES='3' OR APLICACIONES='0') ")
        SQL.Append(vbCrLf)
        SQL.Append("UPDATE @DIA SET CODIGOOFERTALARGAESTANCIA='-1' WHERE CODIGOOFERTALARGAESTANCIA IS NULL OR (APLICACIONES='2' OR APLICACIONES='0') ")
        SQL.Append(vbCrLf)
        SQL.Append("UPDATE @DIA SET CODIGOOFERTAREGIMEN='-1' WHERE CODIGOOFERTAREGIMEN IS NULL")
        SQL.Append(vbCrLf)
        ' A package needs one row per night of its DURACION. An ID with DURACION 3 but only 2
        ' dates is deleted entirely.
        SQL.Append("INSERT INTO @BORRAR SELECT ID FROM @DIA WHERE PAQUETE='TRUE' AND NOCHEEXTRA='FALSE' GROUP BY ID,DURACION HAVING COUNT(FECHA) < DURACION ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D INNER JOIN @BORRAR AS B ON D.ID=B.ID ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @BORRAR ")
        SQL.Append(vbCrLf)
        ' Extra-night rows survive only when their ID also has base package nights.
        SQL.Append("INSERT INTO @BORRAR SELECT DISTINCT ID FROM @DIA WHERE CODIGOPAQUETE<>'' AND NOCHEEXTRA='FALSE' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D LEFT JOIN @BORRAR AS B ON D.ID=B.ID  WHERE B.ID IS NULL AND NOCHEEXTRA='TRUE' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @BORRAR ")
        SQL.Append(vbCrLf)
        ' For each package ID and night among base rows, deletes one row whose IMPORTE differs
        ' from the group minimum, preferring higher REGALO and then fewer NOCHES. Each run removes
        ' at most one row per group. The next statement repeats this for extra-night rows.
        SQL.Append("DELETE @DIA WHERE ID2 IN (SELECT (SELECT TOP 1 ID2 FROM @DIA AS F WHERE F.ID=D.ID AND F.IMPORTE<>MIN(D.IMPORTE) AND F.FECHA=D.FECHA AND F.PENSIONEXTRA=D.PENSIONEXTRA AND F.NOCHEEXTRA=D.NOCHEEXTRA ORDER BY REGALO DESC, NOCHES ASC) FROM @DIA AS D WHERE DISPONIBLE='TRUE' AND NOCHEEXTRA='FALSE' AND CODIGOPAQUETE <> '' GROUP BY ID,FECHA,CODIGOALOJAMIENTO,TIPOHABITACION,PENSION,ORDEN,PENSIONEXTRA,NOCHEEXTRA )")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @DIA WHERE ID2 IN (SELECT (SELECT TOP 1 ID2 FROM @DIA AS F WHERE F.ID=D.ID AND F.IMPORTE<>MIN(D.IMPORTE) AND F.FECHA=D.FECHA AND F.PENSIONEXTRA=D.PENSIONEXTRA AND F.NOCHEEXTRA=D.NOCHEEXTRA ORDER BY REGALO DESC, NOCHES ASC) FROM @DIA AS D WHERE DISPONIBLE='TRUE' AND NOCHEEXTRA='TRUE' AND CODIGOPAQUETE <> '' GROUP BY ID,FECHA,CODIGOALOJAMIENTO,TIPOHABITACION,PENSION,ORDEN,PENSIONEXTRA,NOCHEEXTRA )")
        SQL.Append(vbCrLf)
        ' For packages with more dates than DURACION, NUMERO is DURACION − dates. Five dates and
        ' DURACION 3 give −2.
        SQL.Append("INSERT INTO @BORRARPAQUETES SELECT ID,(COUNT(FECHA) - DURACION) * -1 FROM @DIA WHERE CODIGOPAQUETE <>'' AND NOCHEEXTRA='FALSE' GROUP BY ID,PAQUETE,DURACION HAVING COUNT(FECHA) > DURACION  ")
        SQL.Append(vbCrLf)
        ' Deletes the surplus nights at the end of the stay. With departure 06/07 and NUMERO −2,
        ' the range runs from 04/07 to 06/07, so the nights of the 4th and 5th go and 3 nights
        ' remain.
        SQL.Append("INSERT INTO @TABLATMP SELECT D.ID,FECHA FROM @DIA AS D INNER JOIN @BORRARPAQUETES AS B ON D.ID=B.ID WHERE NOCHEEXTRA='FALSE' AND D.FECHA BETWEEN DATEADD(DAY,B.NUMERO + 1 ,'" & DateAdd(DateInterval.Day, -1, CDate(FechaHasta)) & "') AND '" & FechaHasta & "' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D INNER JOIN @TABLATMP AS T ON D.ID=T.ID AND D.FECHA=T.FECHA WHERE D.NOCHEEXTRA='FALSE' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @TABLATMP ")
        SQL.Append(vbCrLf)
        ' An extra-night row is dropped when a base package row already covers that ID, date and
        ' board.
        SQL.Append("INSERT INTO @TABLAPAQUETESTMP SELECT ID,FECHA,PENSION FROM @DIA WHERE CODIGOPAQUETE <> '' AND NOCHEEXTRA='FALSE' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D INNER JOIN @TABLAPAQUETESTMP AS T ON D.ID=T.ID AND D.FECHA=T.FECHA AND D.PENSION=T.PENSION WHERE D.NOCHEEXTRA='TRUE' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @TABLAPAQUETESTMP ")
        SQL.Append(vbCrLf)
        ' After trimming, a package must still have at least DURACION rows, otherwise all its rows
        ' are removed.
        SQL.Append("INSERT INTO @BORRAR SELECT ID FROM @DIA WHERE CODIGOPAQUETE <> '' AND NOCHEEXTRA='FALSE' GROUP BY ID,DURACION HAVING COUNT(ID) > = DURACION  ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D LEFT JOIN @BORRAR AS B ON D.ID=B.ID WHERE B.ID IS NULL AND CODIGOPAQUETE <> '' ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @BORRAR ")
        SQL.Append(vbCrLf)
        ' Extra nights plus base nights of the same package, board and room must cover the whole
        ' stay. Otherwise that ID's extra rows for that extra board are deleted.
        SQL.Append("INSERT INTO @BORRAREXTRA SELECT ID,PENSIONEXTRA FROM @DIA AS D WHERE CODIGOPAQUETE <> '' AND NOCHEEXTRA='TRUE' GROUP BY ID,NOCHEEXTRA,PENSIONEXTRA,CODIGOPAQUETE,PENSION,TIPOHABITACION HAVING COUNT(FECHA) + (SELECT COUNT(FECHA) FROM @DIA AS J WHERE D.CODIGOPAQUETE=J.CODIGOPAQUETE AND NOCHEEXTRA='FALSE' AND D.PENSION=J.PENSION AND D.TIPOHABITACION=J.TIPOHABITACION GROUP BY ID,NOCHEEXTRA,PENSIONEXTRA) < " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)))
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D INNER JOIN @BORRAREXTRA AS B ON D.ID=B.ID AND D.PENSIONEXTRA=B.EXTRA WHERE D.NOCHEEXTRA='TRUE' ")
        SQL.Append(vbCrLf)
        ' Package service cost per package. IMPORTEPAX × NUMEROAPLICACIONES × adult-type persons,
        ' counted as adults, singles, third and fourth persons. Children are added separately
        ' below.
        SQL.Append("INSERT INTO @SERVICIOS SELECT SERVICIOPAQUETE.CODIGOPAQUETE,SUM(((CONVERT(FLOAT,REPLACE(IMPORTEPAX,',','.')) * CONVERT(FLOAT,REPLACE(NUMEROAPLICACIONES,',','.'))) * " & CInt(Individuales) + CInt(Adultos) + CInt(Pax3) + CInt(Pax4) & ")) ")
        ' Ages separated by '|' each add an IMPORTEN<age> term. Edad1 "5|8" adds [IMPORTEN5] and
        ' [IMPORTEN8]. Empty pieces are skipped.
        Edades1 = Edad1.Split("|"c)
        Edades2 = Edad2.Split("|"c)
        If Ninos > 0 Then
            If Edad1 <> "" Then
                For Each Edad As String In Edades1
                    If Edad <> "" Then SQL.Append(" + SUM(((CONVERT(FLOAT,REPLACE(" & ColumnaSQL("IMPORTEN" & Edad.Replace("|", "")) & ",',','.')) * CONVERT(FLOAT,REPLACE(NUMEROAPLICACIONES,',','.'))) * 1)) ")
                Next
            End If
            If Edad2 <> "" Then
                For Each Edad As String In Edades2
                    If Edad <> "" Then SQL.Append(" + SUM(((CONVERT(FLOAT,REPLACE(" & ColumnaSQL("IMPORTEN" & Edad.Replace("|", "")) & ",',','.')) * CONVERT(FLOAT,REPLACE(NUMEROAPLICACIONES,',','.'))) * 1)) ")
                Next
            End If

        End If
        ' Service days count from arrival, with day 1 being FechaDesde, and '0' disables a slot.
        ' DIA1 = 2 matches the night after arrival. The service provider's availability must exist
        ' for that same date.
        SQL.Append(" FROM SERVICIOPAQUETE INNER JOIN @DIA AS D ON SERVICIOPAQUETE.CODIGOPAQUETE=D.CODIGOPAQUETE INNER JOIN DISPONIBILIDADSERVICIOPAQUETE ON SERVICIOPAQUETE.CODIGOPROVEEDOR=DISPONIBILIDADSERVICIOPAQUETE.CODIGOPROVEEDOR WHERE ((D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA1 - 1,'" & FechaDesde & "') AND DIA1 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA2 - 1,'" & FechaDesde & "') AND DIA2 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA3 - 1,'" & FechaDesde & "') AND DIA3 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA4 - 1,'" & FechaDesde & "') AND DIA4 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA5 - 1,'" & FechaDesde & "') AND DIA5 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA6 - 1,'" & FechaDesde & "') AND DIA6 <> '0')) AND CONVERT(DATETIME,D.FECHA) = CONVERT(DATETIME,DISPONIBILIDADSERVICIOPAQUETE.FECHA)  GROUP BY SERVICIOPAQUETE.CODIGOPAQUETE")
        SQL.Append(vbCrLf)
        ' Adds the package's service total to IMPORTE on matching nights. An available night
        ' becomes unavailable when the provider's service is unavailable or CUPO − VENDIDAS is 0
        ' or less.
        SQL.Append("UPDATE @DIA SET DISPONIBLE=CASE D.DISPONIBLE WHEN 'TRUE' THEN CASE DISPONIBILIDADSERVICIOPAQUETE.DISPONIBLE WHEN 'TRUE' THEN CASE WHEN (DISPONIBILIDADSERVICIOPAQUETE.CUPO - DISPONIBILIDADSERVICIOPAQUETE.VENDIDAS) <=0 THEN 'FALSE' ELSE DISPONIBILIDADSERVICIOPAQUETE.DISPONIBLE  END ELSE DISPONIBILIDADSERVICIOPAQUETE.DISPONIBLE END ELSE D.DISPONIBLE END,IMPORTE = CONVERT(FLOAT,REPLACE(IMPORTE,',','.')) + (S.IMP)  FROM SERVICIOPAQUETE INNER JOIN @DIA AS D ON SERVICIOPAQUETE.CODIGOPAQUETE=D.CODIGOPAQUETE INNER JOIN DISPONIBILIDADSERVICIOPAQUETE ON SERVICIOPAQUETE.CODIGOPROVEEDOR=DISPONIBILIDADSERVICIOPAQUETE.CODIGOPROVEEDOR INNER JOIN @SERVICIOS AS S ON S.CODPQ=D.CODIGOPAQUETE WHERE ((D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA1 - 1,'" & FechaDesde & "') AND DIA1 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA2 - 1,'" & FechaDesde & "') AND DIA2 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA3 - 1,'" & FechaDesde & "') AND DIA3 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA4 - 1,'" & FechaDesde & "') AND DIA4 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA5 - 1,'" & FechaDesde & "') AND DIA5 <> '0') OR (D.FECHA=DATEADD(DAY,SERVICIOPAQUETE.DIA6 - 1,'" & FechaDesde & "') AND DIA6 <> '0')) AND CONVERT(DATETIME,D.FECHA) = CONVERT(DATETIME,DISPONIBILIDADSERVICIOPAQUETE.FECHA) ")
        SQL.Append(vbCrLf)
        ' Normal rates only. SET expressions read the values from before the update, so COSTE uses
        ' IMPORTE before the margin. IMPORTE 100, MARKUP 10 and MARGEN 20 give COSTE 110 and
        ' IMPORTE 120. A MARKUP of 0 sets COSTE to 0.
        SQL.Append("UPDATE @DIA SET COSTE= CASE CONVERT(FLOAT,REPLACE(MARKUP,',','.')) WHEN 0 THEN 0 ELSE IMPORTE * (1 + ( CONVERT(FLOAT,REPLACE(MARKUP,',','.')) / 100)) END , IMPORTE = IMPORTE  * (1 + ( MARGEN / 100)) FROM @DIA AS D INNER JOIN @ALOJAMIENTOS AS A ON D.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO WHERE TARIFAESPECIAL='FALSE' AND FLASH='FALSE' ")
        SQL.Append(vbCrLf)
        ' Special and flash rates take the same formulas. MARGEN is not in @DIA and @ALOJAMIENTOS
        ' is not joined here, so it comes from the joined program-contract tables for the period
        ' containing the night.
        SQL.Append("UPDATE @DIA SET COSTE= CASE CONVERT(FLOAT,REPLACE(MARKUP,',','.')) WHEN 0 THEN 0 ELSE IMPORTE * (1 + ( CONVERT(FLOAT,REPLACE(MARKUP,',','.')) / 100)) END , IMPORTE = IMPORTE  * (1 + ( MARGEN / 100)) FROM PROGRAMACONTRATO AS P INNER JOIN PERIODOSPROGRAMACONTRATO AS PR ON P.CODIGO = PR.CODIGOPROGRAMACONTRATO INNER JOIN @DIA AS D ON P.CODIGOCONTRATO=D.CONTRATO WHERE (TARIFAESPECIAL='TRUE' OR FLASH='TRUE') AND CODIGOPROGRAMA='" & PROGRAMA & "' AND FECHA BETWEEN FECHADESDE AND FECHAHASTA ")
        SQL.Append(vbCrLf)
        ' After all deletions, an ID must still have a row for every night of the stay. For a
        ' 3-night stay, an ID with 2 distinct dates is removed.
        SQL.Append("INSERT INTO @TABLATMP SELECT DISTINCT ID,FECHA FROM @DIA ")
        SQL.Append(vbCrLf)
        SQL.Append("INSERT INTO @BORRAR SELECT DISTINCT ID FROM @TABLATMP GROUP BY ID HAVING COUNT(FECHA) < " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DIA AS D INNER JOIN @BORRAR AS B ON D.ID=B.ID ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE FROM @BORRAR ")
        SQL.Append(vbCrLf)

        SQL.Append("DECLARE  @TEMPORAL  TABLE (ID2 INT ) ")
        SQL.Append(vbCrLf)
        SQL.Append("DECLARE @MINIMOS TABLE (ID VARCHAR(30),IMPORTE FLOAT,FECHA DATETIME )")
        SQL.Append(vbCrLf)
        ' Cheapest available price per ID and night, keeping special and flash rates apart.
        SQL.Append("INSERT INTO @MINIMOS SELECT ID,MIN(IMPORTE) AS IMP,FECHA FROM @DIA WHERE DISPONIBLE='TRUE' GROUP BY ID,FECHA,CODIGOALOJAMIENTO,TIPOHABITACION,PENSION,ORDEN,PENSIONEXTRA,TARIFAESPECIAL,FLASH  ")
        SQL.Append(vbCrLf)
        ' Takes one ID2 per minimum so that ties at the same price yield a single row.
        SQL.Append("INSERT INTO @TEMPORAL SELECT (SELECT TOP 1 ID2 FROM @DIA AS F WHERE F.ID=D.ID AND F.IMPORTE=D.IMPORTE AND F.FECHA=D.FECHA) FROM @MINIMOS AS D ")
        SQL.Append(vbCrLf)
        SQL.Append(vbCrLf)
        ' Copies the chosen rows as available. CLAVE combines a RAND value seeded by the
        ' accommodation code, clock parts, a second RAND, the special digit, '/', the package code
        ' as an integer ('' becomes 0) and '.', then the extra board. Dots from the decimal text
        ' are removed first.
        SQL.Append("INSERT INTO @DISPONIBILIDAD  SELECT ID,D.ID2,FECHA,CODIGOALOJAMIENTO,CONTRATO,CODIGOPAQUETE,TIPOHABITACION,PENSION,ORDEN,APLICACIONES,'TRUE',IMPORTE,REPLACE(RIGHT(CONVERT(VARCHAR(15),RAND(D.CODIGOALOJAMIENTO)),5)+ convert(varchar(10),datepart(s,getdate())) +  convert(varchar(10),datepart(ms,getdate())) +  convert(varchar(10),datepart(mi,getdate())),'.','') + CONVERT(VARCHAR(5),CONVERT(INT,RAND() * 100)) + CONVERT(VARCHAR(1),TARIFAESPECIAL) + '/' + Convert(varchar(10),Convert(int,CODIGOPAQUETE)) + '.' + PENSIONEXTRA,HAYBAR,CODIGOBAR,PVPMINIMO,MARKUP,COSTE,PENSIONEXTRA,NOCHEEXTRA,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CODIGOOFERTAREGALONOCHES,CODIGOOFERTAREGIMEN,NOREEMBOLSABLE,TARIFAESPECIAL,FLASH FROM @DIA AS D INNER JOIN @TEMPORAL AS T ON D.ID2=T.ID2 WHERE DISPONIBLE='TRUE' ")
        SQL.Append(vbCrLf)
        ' Rechecks full coverage on the final rows: an ID with fewer rows than nights is deleted.
        SQL.Append("INSERT INTO @BORRAR SELECT DISTINCT ID FROM @DISPONIBILIDAD GROUP BY ID HAVING COUNT(ID) < " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " ")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE D FROM @DISPONIBILIDAD AS D INNER JOIN @BORRAR AS B ON D.ID=B.ID ")
        SQL.Append(vbCrLf)

        ' Only nights whose rate has free-night terms (NOCHES > 0 and REGALO not 0) feed the offer
        ' calculation.
        SQL.Append("INSERT INTO @PRUEBA SELECT F.ID,F.FECHA,F.CODIGOALOJAMIENTO,F.TIPOHABITACION,F.PENSION,D.NOCHES,REGALO,PRIMERA, ULTIMA, BARATA, MEDIA, F.PENSIONEXTRA,F.CODIGOOFERTAREGALONOCHES FROM @DISPONIBILIDAD AS F INNER JOIN @DIA AS D ON F.ID2=D.ID2 WHERE D.NOCHES > 0 and D.REGALO <> ''")
        SQL.Append(vbCrLf)
        ' IMPORTEOFERTA = reference night price × (offer nights ÷ NOCHES) × REGALO. Both counts
        ' are integers, so the division truncates. A 7-night stay on a 4 X 3 offer gives 7/4 = 1
        ' free night; 8 nights give 2.
        SQL.Append("INSERT INTO @OFERTA SELECT F.CODIGOALOJAMIENTO,F.TIPOHABITACION,F.PENSION,")
        SQL.Append("(( ")
        SQL.Append("    CASE REGALO ")
        SQL.Append("        WHEN 0 THEN ")
        SQL.Append("            0")
        SQL.Append("        ELSE ")
        ' The reference price is chosen by flags in order. PRIMERA uses the first offer night,
        ' ULTIMA the last, BARATA the cheapest and MEDIA the average over the offer nights. With
        ' no flag set the reference is 0.
        SQL.Append("         CASE PRIMERA ")
        SQL.Append(vbTab & " " & vbTab & "     WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & vbTab & vbTab & "     (SELECT TOP 1 IMPORTE  FROM @DISPONIBILIDAD AS R WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL AND FECHA=(SELECT TOP 1 FECHA FROM @PRUEBA AS P WHERE P.ID=F.ID ORDER BY FECHA ASC)) ")
        SQL.Append("        " & vbTab & " ELSE ")
        SQL.Append("        " & vbTab & vbTab & " CASE ULTIMA ")
        SQL.Append(vbTab & vbTab & "        " & vbTab & " WHEN 'TRUE' THEN ")
        SQL.Append("    " & vbTab & vbTab & vbTab & "        (SELECT TOP 1 IMPORTE  FROM @DISPONIBILIDAD AS R WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL AND FECHA=(SELECT TOP 1 FECHA FROM @PRUEBA AS P WHERE P.ID=F.ID ORDER BY FECHA DESC)) ")
        SQL.Append("         " & vbTab & vbTab & vbTab & " ELSE ")
        SQL.Append(vbTab & "                " & vbTab & " CASE BARATA ")
        SQL.Append(vbTab & "                " & vbTab & vbTab & " WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & "                " & vbTab & vbTab & vbTab & "(SELECT TOP 1 MIN(IMPORTE)  FROM @DISPONIBILIDAD AS R INNER JOIN @PRUEBA AS P ON R.ID=P.ID AND R.FECHA=P.FECHA WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL) ")
        SQL.Append(" " & vbTab & "                " & vbTab & vbTab & " ELSE ")
        SQL.Append(vbTab & "                        " & vbTab & " CASE MEDIA ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & "WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & vbTab & "(SELECT TOP 1 (SUM(F.IMPORTE) / (SELECT COUNT(ID) FROM @PRUEBA AS P WHERE P.ID=F.ID GROUP BY P.ID))  FROM @DISPONIBILIDAD AS R INNER JOIN @PRUEBA AS P ON R.ID=P.ID AND R.FECHA=P.FECHA WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL) ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & "ELSE ")
        SQL.Append("                                         0 ")
        SQL.Append("                                    End ")
        SQL.Append("                             End ")
        SQL.Append("                     End ")
        SQL.Append("              End ")
        SQL.Append("         End ")
        ' OFERTA reads as "NOCHES X paid nights", for example 4 X 3.
        SQL.Append(")) * (((SELECT COUNT(ID) FROM @PRUEBA AS P WHERE P.ID=F.ID AND P.CODIGOOFERTAREGALONOCHES=F.CODIGOOFERTAREGALONOCHES GROUP BY P.ID)/NOCHES) * REGALO)  as IMPORTEOFERTA, CONVERT(VARCHAR(2),NOCHES) + ' X ' + CONVERT(VARCHAR(2), NOCHES - REGALO) AS OFERTA, ")
        ' Same rule applied to COSTE, giving the free nights' cost side.
        SQL.Append("(( ")
        SQL.Append("    CASE REGALO ")
        SQL.Append("        WHEN 0 THEN ")
        SQL.Append("            0")
        SQL.Append("        ELSE ")
        SQL.Append("         CASE PRIMERA ")
        SQL.Append(vbTab & " " & vbTab & "     WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & vbTab & vbTab & "     (SELECT TOP 1 COSTE  FROM @DISPONIBILIDAD AS R WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL AND FECHA=(SELECT TOP 1 FECHA FROM @PRUEBA AS P WHERE P.ID=F.ID ORDER BY FECHA ASC)) ")
        SQL.Append("        " & vbTab & " ELSE ")
        SQL.Append("        " & vbTab & vbTab & " CASE ULTIMA ")
        SQL.Append(vbTab & vbTab & "        " & vbTab & " WHEN 'TRUE' THEN ")
        SQL.Append("    " & vbTab & vbTab & vbTab & "        (SELECT TOP 1 COSTE  FROM @DISPONIBILIDAD AS R WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL AND FECHA=(SELECT TOP 1 FECHA FROM @PRUEBA AS P WHERE P.ID=F.ID ORDER BY FECHA DESC)) ")
        SQL.Append("         " & vbTab & vbTab & vbTab & " ELSE ")
        SQL.Append(vbTab & "                " & vbTab & " CASE BARATA ")
        SQL.Append(vbTab & "                " & vbTab & vbTab & " WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & "                " & vbTab & vbTab & vbTab & "(SELECT TOP 1 MIN(COSTE)  FROM @DISPONIBILIDAD AS R INNER JOIN @PRUEBA AS P ON R.ID=P.ID AND R.FECHA=P.FECHA WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL) ")
        SQL.Append(" " & vbTab & "                " & vbTab & vbTab & " ELSE ")
        SQL.Append(vbTab & "                        " & vbTab & " CASE MEDIA ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & "WHEN 'TRUE' THEN ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & vbTab & "(SELECT TOP 1 (SUM(F.COSTE) / (SELECT COUNT(ID) FROM @PRUEBA AS P WHERE P.ID=F.ID GROUP BY P.ID))  FROM @DISPONIBILIDAD AS R INNER JOIN @PRUEBA AS P ON R.ID=P.ID AND R.FECHA=P.FECHA WHERE R.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND R.TIPOHABITACION=F.TIPOHABITACION AND R.PENSION=F.PENSION AND R.CODIGOPAQUETE=F.CODIGOPAQUETE AND R.TARIFAESPECIAL=F.TARIFAESPECIAL) ")
        SQL.Append(vbTab & "                        " & vbTab & vbTab & "ELSE ")
        SQL.Append("                                         0 ")
        SQL.Append("                                    End ")
        SQL.Append("                             End ")
        SQL.Append("                     End ")
        SQL.Append("              End ")
        SQL.Append("         End ")
        SQL.Append(")) * (((SELECT COUNT(ID) FROM @PRUEBA AS P WHERE P.ID=F.ID AND P.CODIGOOFERTAREGALONOCHES=F.CODIGOOFERTAREGALONOCHES GROUP BY P.ID)/NOCHES) * REGALO)  as COSTEOFERTA,F.CODIGOPAQUETE,F.TARIFAESPECIAL ")
        ' Offers are computed only when the stay holds at least NOCHES offer nights.
        SQL.Append(" FROM @DISPONIBILIDAD AS F INNER JOIN @PRUEBA AS D ON F.ID=D.ID and f.fecha=d.fecha GROUP BY F.ID,F.CODIGOALOJAMIENTO,F.TIPOHABITACION,F.PENSION,F.CODIGOPAQUETE,D.NOCHES,D.REGALO,PRIMERA,ULTIMA,BARATA,MEDIA,F.CODIGOOFERTAREGALONOCHES,F.TARIFAESPECIAL HAVING (COUNT(D.NOCHES) >= D.NOCHES) ")
        SQL.Append(vbCrLf)
        ' Per accommodation, room, board, package and special flag, keeps only the offer row with
        ' the largest IMPORTEOFERTA.
        SQL.Append(" DELETE FROM @OFERTA WHERE IDOFERTA NOT IN (SELECT (SELECT IDOFERTA FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO=F.CODIGOALOJAMIENTO AND O.TIPOHABITACION=F.TIPOHABITACION AND O.PENSION=F.PENSION AND O.CODIGOPAQUETE=F.CODIGOPAQUETE AND O.TARIFAESPECIAL=F.TARIFAESPECIAL AND O.IMPORTEOFERTA=MAX(F.IMPORTEOFERTA)) FROM @OFERTA AS F GROUP BY CODIGOALOJAMIENTO,TIPOHABITACION,PENSION,CODIGOPAQUETE,TARIFAESPECIAL) ")
        SQL.Append(vbCrLf)
        ' Total price per accommodation, room, board and package minus its offer discount, ordered
        ' by ORDEN.
        SQL.Append("INSERT INTO @TMP SELECT D.CODIGOALOJAMIENTO,SUM(D.IMPORTE) - (SELECT CASE  WHEN SUM(O.IMPORTEOFERTA) IS NULL THEN 0 ELSE SUM(O.IMPORTEOFERTA) END FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO=D.CODIGOALOJAMIENTO AND O.TIPOHABITACION=D.TIPOHABITACION AND O.PENSION = D.PENSION AND O.CODIGOPAQUETE=D.CODIGOPAQUETE AND O.TARIFAESPECIAL=D.TARIFAESPECIAL) AS TOTAL,DISPONIBLE FROM @DISPONIBILIDAD AS D  GROUP BY D.CODIGOALOJAMIENTO,D.TIPOHABITACION,D.PENSION,D.CODIGOPAQUETE,D.TARIFAESPECIAL,D.ORDEN,D.DISPONIBLE ORDER BY ORDEN ")
        SQL.Append(vbCrLf)
        ' If any night of an ID is non-refundable, every night of that ID is marked
        ' non-refundable.
        SQL.Append("INSERT INTO @BORRAR SELECT ID FROM @DISPONIBILIDAD WHERE NOREEMBOLSABLE='TRUE'")
        SQL.Append(vbCrLf)
        SQL.Append("UPDATE @DISPONIBILIDAD SET NOREEMBOLSABLE='TRUE' FROM @DISPONIBILIDAD AS D1 INNER JOIN @BORRAR AS D2 ON D1.ID=D2.ID")
        SQL.Append(vbCrLf)
        SQL.Append("DELETE @BORRAR")
        SQL.Append(vbCrLf)
        ' Closes the IF @NUM > 0 block. The SELECTs and the INSERT below run in every case.
        SQL.Append(" END ")

        ' First result set: one row per ID for base nights. IMPORTE and COSTE are the sums minus
        ' the offer amount. The text combines the discount label, the offer label and this year's
        ' contract notes. Incidents overlapping the stay are joined as "from#to#text|" by FOR XML
        ' PATH. Package data comes from PAQUETESFLASH for flash rows, else PAQUETES. EXTRA is
        ' nights minus package duration, so 7 nights on a 5-night package gives 2.
        SQL.Append("SELECT A.CODIGOALOJAMIENTO,A.CODIGOTIPOALOJAMIENTO,A.TIPOA,A.NOMBRECOMERCIAL,SUBSTRING(CATEGORIA,1,1) AS CATEGORIA,CODIGOMUNICIPIO,NOMBREMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,D.TIPOHABITACION AS TIPOHABITACION,CASE TIPOA WHEN 'FALSE' THEN " & vbTab & "(SELECT DESCRIPCION FROM TIPOHABITACIONES AS T WHERE T.CODIGO=D.TIPOHABITACION) ELSE (SELECT NOMBRE FROM CAPACIDADES AS C WHERE C.CODIGO=D.TIPOHABITACION) END AS NOMBREHABITACION,D.PENSION,D.TIPOHABITACION AS CAPACIDAD,CLAVE,SUM(D.IMPORTE) - (SELECT CASE  WHEN SUM(O.IMPORTEOFERTA) IS NULL THEN 0 ELSE SUM(O.IMPORTEOFERTA) END FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO=D.CODIGOALOJAMIENTO AND O.TIPOHABITACION=D.TIPOHABITACION AND O.PENSION = D.PENSION AND O.CODIGOPAQUETE=D.CODIGOPAQUETE AND O.TARIFAESPECIAL=D.TARIFAESPECIAL) AS IMPORTE,DISPONIBLE,ORDEN,(SELECT TOP 1 CASE APLICACIONES WHEN 1 THEN 'Dto Venta Anticipada y Dto Larga Estancia' WHEN 2 THEN 'Dto Venta Anticipada' WHEN 3 THEN 'Dto Larga Estancia' WHEN 0 THEN  ' ' END FROM @DISPONIBILIDAD AS G WHERE G.ID=D.ID) + ' ' +  ISNULL((SELECT ISNULL(O.OFERTA,'') FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO + O.TIPOHABITACION + O.PENSION + O.CODIGOPAQUETE + CONVERT(VARCHAR(1),O.TARIFAESPECIAL) = D.ID GROUP BY  OFERTA),'') + ' ' + ISNULL(CASE TIPOA WHEN 'FALSE' THEN (SELECT TOP 1 CN.OBSERVACIONES FROM CONTRATOS AS CN LEFT JOIN CONTRATOSPAQUETE AS CNP ON CN.CODIGO=CNP.CODIGOCONTRATO WHERE CN.TARIFAPLANA='FALSE' AND CN.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO AND CN.CODIGOTIPOHABITACION=D.TIPOHABITACION AND ISNULL(CNP.CODIGOPAQUETE,'')=D.CODIGOPAQUETE AND  CONVERT(INT,CN.ANO) >= YEAR(GETDATE()) ) ELSE (SELECT TOP 1 CN.OBSERVACIONES FROM CONTRATOS AS CN LEFT JOIN CONTRATOSPAQUETE AS CNP ON CN.CODIGO=CNP.CODIGOCONTRATO  WHERE CN.TARIFAPLANA='FALSE' AND CN.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO AND CN.CODIGOTIPOHABITACION='-1' AND ISNULL(CNP.CODIGOPAQUETE,'')=D.CODIGOPAQUETE AND CONVERT(INT,CN.ANO) >= YEAR(GETDATE())) END,'') AS OBSERVACIONES,'' AS HABS,SUM(D.COSTE) - (SELECT CASE  WHEN SUM(O.COSTEOFERTA) IS NULL THEN 0 ELSE SUM(O.COSTEOFERTA) END FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO=D.CODIGOALOJAMIENTO AND O.TIPOHABITACION=D.TIPOHABITACION AND O.PENSION = D.PENSION AND O.CODIGOPAQUETE=D.CODIGOPAQUETE AND O.TARIFAESPECIAL=D.TARIFAESPECIAL) AS COSTE,(SELECT Fechadesde + '#' + fechahasta + '#' + Convert(varchar(255),Incidencia) + '|' FROM IncidenciaAlojamiento as  I WHERE I.codigoalojamiento = A.codigoalojamiento  and (I.codigoTipopension = D.Pension Or I.CodigoTipoPension='-1') and I.mostrar='true' and ('" & FechaDesde & "' Between Convert(datetime,I.Fechadesde) and Convert(datetime,I.Fechahasta) OR '" & FechaHasta & "' Between Convert(datetime,I.Fechadesde) and Convert(Datetime,I.Fechahasta) OR Convert(datetime,I.Fechadesde) between '" & FechaDesde & "' and '" & FechaHasta & "') FOR XML PATH('') ) AS INCIDENCIAS,CASE FLASH WHEN 'TRUE' THEN PF.CODIGOTIPOPAQUETE ELSE P.CODIGOTIPOPAQUETE END AS CODIGOTIPOPAQUETE,CASE FLASH WHEN 'TRUE' THEN PF.NOMBRE ELSE P.NOMBRE END AS NOMBRE, CASE FLASH WHEN 'TRUE' THEN PF.INCLUYE ELSE P.INCLUYE END AS INCLUYE,CASE FLASH WHEN 'TRUE' THEN PF.NOINCLUYE ELSE P.NOINCLUYE END AS NOINCLUYE,CASE FLASH WHEN 'TRUE' THEN PF.DURACION ELSE P.DURACION END AS DURACION, CASE FLASH WHEN 'TRUE' THEN " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " - CONVERT(INT,PF.DURACION) ELSE " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " - CONVERT(INT,P.DURACION) END AS EXTRA,CODIGOPAQUETE,NOCHEEXTRA,PENSIONEXTRA,NOREEMBOLSABLE,D.TARIFAESPECIAL,FLASH   FROM @DISPONIBILIDAD AS D INNER JOIN @ALOJAMIENTOS AS A  ON D.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO LEFT JOIN PAQUETES AS P ON D.CODIGOPAQUETE=P.CODIGO LEFT JOIN PAQUETESFLASH AS PF ON D.CODIGOPAQUETE=PF.CODIGO WHERE NOCHEEXTRA='FALSE' GROUP BY A.CODIGOALOJAMIENTO,A.CODIGOTIPOALOJAMIENTO,A.TIPOA,A.NOMBRECOMERCIAL,A.DIRECCION,A.CODIGOPOSTAL,A.CATEGORIA,A.CODIGOMUNICIPIO,A.NOMBREMUNICIPIO,A.CODIGOPROVINCIA,A.NOMBREPROVINCIA,A.CODIGOAUTONOMIA,A.NOMBREAUTONOMIA,A.CODIGOPAIS,A.NOMBREPAIS,A.CODIGOZONA,A.NOMBREZONA,A.SITUACION,A.HABITACIONES,A.SERVICIOS,A.FOLLETOS,A.FOTOS,D.CODIGOALOJAMIENTO,D.TIPOHABITACION,D.PENSION,D.ORDEN,D.ID,D.DISPONIBLE,CLAVE,CASE FLASH WHEN 'TRUE' THEN PF.CODIGOTIPOPAQUETE ELSE P.CODIGOTIPOPAQUETE END, CASE FLASH WHEN 'TRUE' THEN PF.NOMBRE ELSE P.NOMBRE END, CASE FLASH WHEN 'TRUE' THEN PF.INCLUYE ELSE P.INCLUYE END,CASE FLASH WHEN 'TRUE' THEN PF.NOINCLUYE ELSE P.NOINCLUYE END,CASE FLASH WHEN 'TRUE' THEN PF.DURACION ELSE P.DURACION END,PF.DURACION,P.DURACION,NOCHEEXTRA,CODIGOPAQUETE,PENSIONEXTRA,NOREEMBOLSABLE,D.TARIFAESPECIAL,FLASH ORDER BY CODIGOALOJAMIENTO,TIPOHABITACION,ORDEN ASC ")
        SQL.Append(vbCrLf)
        ' Second result set: the same shape for extra package nights. Offers are not subtracted
        ' here.
        SQL.Append("SELECT A.CODIGOALOJAMIENTO,A.CODIGOTIPOALOJAMIENTO,A.TIPOA,A.NOMBRECOMERCIAL,SUBSTRING(CATEGORIA,1,1) AS CATEGORIA,CODIGOMUNICIPIO,NOMBREMUNICIPIO,CODIGOPROVINCIA,NOMBREPROVINCIA,CODIGOAUTONOMIA,NOMBREAUTONOMIA,CODIGOPAIS,NOMBREPAIS,CODIGOZONA,NOMBREZONA,SITUACION,HABITACIONES,SERVICIOS,FOLLETOS,FOTOS,D.TIPOHABITACION AS TIPOHABITACION,CASE TIPOA WHEN 'FALSE' THEN " & vbTab & "(SELECT DESCRIPCION FROM TIPOHABITACIONES AS T WHERE T.CODIGO=D.TIPOHABITACION) ELSE (SELECT NOMBRE FROM CAPACIDADES AS C WHERE C.CODIGO=D.TIPOHABITACION) END AS NOMBREHABITACION,D.PENSION,D.TIPOHABITACION AS CAPACIDAD,CLAVE,SUM(D.IMPORTE) AS IMPORTE,DISPONIBLE,ORDEN,(SELECT TOP 1 CASE APLICACIONES WHEN 1 THEN 'Dto Venta Anticipada y Dto Larga Estancia' WHEN 2 THEN 'Dto Venta Anticipada' WHEN 3 THEN 'Dto Larga Estancia' WHEN 0 THEN  ' ' END FROM @DISPONIBILIDAD AS G WHERE G.ID=D.ID) + ' ' +  ISNULL((SELECT ISNULL(O.OFERTA,'') FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO + O.TIPOHABITACION + O.PENSION + O.CODIGOPAQUETE + CONVERT(VARCHAR(1),O.TARIFAESPECIAL) = D.ID GROUP BY  OFERTA),'') + ' ' + ISNULL(CASE TIPOA WHEN 'FALSE' THEN (SELECT TOP 1 CN.OBSERVACIONES FROM CONTRATOS AS CN LEFT JOIN CONTRATOSPAQUETE AS CNP ON CN.CODIGO=CNP.CODIGOCONTRATO WHERE CN.TARIFAPLANA='FALSE' AND CN.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO AND CN.CODIGOTIPOHABITACION=D.TIPOHABITACION AND ISNULL(CNP.CODIGOPAQUETE,'')=D.CODIGOPAQUETE AND  CONVERT(INT,CN.ANO) >= YEAR(GETDATE()) ) ELSE (SELECT TOP 1 CN.OBSERVACIONES FROM CONTRATOS AS CN LEFT JOIN CONTRATOSPAQUETE AS CNP ON CN.CODIGO=CNP.CODIGOCONTRATO  WHERE CN.TARIFAPLANA='FALSE' AND CN.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO AND CN.CODIGOTIPOHABITACION='-1' AND ISNULL(CNP.CODIGOPAQUETE,'')=D.CODIGOPAQUETE AND CONVERT(INT,CN.ANO) >= YEAR(GETDATE())) END,'') AS OBSERVACIONES,'' AS HABS,SUM(D.COSTE) AS COSTE,(SELECT Fechadesde + '#' + fechahasta + '#' + Convert(varchar(255),Incidencia) + '|' FROM IncidenciaAlojamiento as  I WHERE I.codigoalojamiento = A.codigoalojamiento  and (I.codigoTipopension = D.Pension Or I.CodigoTipoPension='-1') and I.mostrar='true' and ('" & FechaDesde & "' Between Convert(datetime,I.Fechadesde) and Convert(datetime,I.Fechahasta) OR '" & FechaHasta & "' Between Convert(datetime,I.Fechadesde) and Convert(Datetime,I.Fechahasta) OR Convert(datetime,I.Fechadesde) between '" & FechaDesde & "' and '" & FechaHasta & "') FOR XML PATH('') ) AS INCIDENCIAS,CASE FLASH WHEN 'TRUE' THEN PF.CODIGOTIPOPAQUETE ELSE P.CODIGOTIPOPAQUETE END AS CODIGOTIPOPAQUETE,CASE FLASH WHEN 'TRUE' THEN PF.NOMBRE ELSE P.NOMBRE END AS NOMBRE, CASE FLASH WHEN 'TRUE' THEN PF.INCLUYE ELSE P.INCLUYE END AS INCLUYE,CASE FLASH WHEN 'TRUE' THEN PF.NOINCLUYE ELSE P.NOINCLUYE END AS NOINCLUYE,CASE FLASH WHEN 'TRUE' THEN PF.DURACION ELSE P.DURACION END AS DURACION, CASE FLASH WHEN 'TRUE' THEN " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " - CONVERT(INT,PF.DURACION) ELSE " & DateDiff(DateInterval.Day, CDate(FechaDesde), CDate(FechaHasta)) & " - CONVERT(INT,P.DURACION) END AS EXTRA,CODIGOPAQUETE,NOCHEEXTRA,PENSIONEXTRA,NOREEMBOLSABLE,D.TARIFAESPECIAL,FLASH   FROM @DISPONIBILIDAD AS D INNER JOIN @ALOJAMIENTOS AS A  ON D.CODIGOALOJAMIENTO=A.CODIGOALOJAMIENTO LEFT JOIN PAQUETES AS P ON D.CODIGOPAQUETE=P.CODIGO LEFT JOIN PAQUETESFLASH AS PF ON D.CODIGOPAQUETE=PF.CODIGO WHERE NOCHEEXTRA='TRUE' GROUP BY A.CODIGOALOJAMIENTO,A.CODIGOTIPOALOJAMIENTO,A.TIPOA,A.NOMBRECOMERCIAL,A.DIRECCION,A.CODIGOPOSTAL,A.CATEGORIA,A.CODIGOMUNICIPIO,A.NOMBREMUNICIPIO,A.CODIGOPROVINCIA,A.NOMBREPROVINCIA,A.CODIGOAUTONOMIA,A.NOMBREAUTONOMIA,A.CODIGOPAIS,A.NOMBREPAIS,A.CODIGOZONA,A.NOMBREZONA,A.SITUACION,A.HABITACIONES,A.SERVICIOS,A.FOLLETOS,A.FOTOS,D.CODIGOALOJAMIENTO,D.TIPOHABITACION,D.PENSION,D.ORDEN,D.ID,D.DISPONIBLE,CLAVE,CASE FLASH WHEN 'TRUE' THEN PF.CODIGOTIPOPAQUETE ELSE P.CODIGOTIPOPAQUETE END, CASE FLASH WHEN 'TRUE' THEN PF.NOMBRE ELSE P.NOMBRE END, CASE FLASH WHEN 'TRUE' THEN PF.INCLUYE ELSE P.INCLUYE END,CASE FLASH WHEN 'TRUE' THEN PF.NOINCLUYE ELSE P.NOINCLUYE END,CASE FLASH WHEN 'TRUE' THEN PF.DURACION ELSE P.DURACION END,PF.DURACION,P.DURACION,NOCHEEXTRA,CODIGOPAQUETE,PENSIONEXTRA,NOREEMBOLSABLE,D.TARIFAESPECIAL,FLASH ORDER BY CODIGOALOJAMIENTO,TIPOHABITACION,ORDEN ASC ")
        SQL.Append(vbCrLf)
        ' Stores every chosen night in DISPOTMP by column position, with check-in and check-out
        ' formatted dd/mm/yyyy and the request's party values. The free-night offer code becomes
        ' '-1' when the ID's offers sum to 0.
        SQL.Append("INSERT INTO DISPOTMP WITH (ROWLOCK) SELECT TIPOHABITACION,PENSION,PENSION,CONTRATO,IMPORTE,CONVERT(VARCHAR(10),FECHA,103),CONVERT(VARCHAR(10),DATEADD(DAY,1,FECHA),103),CLAVE,GETDATE(),(SELECT TOP 1 CASE APLICACIONES WHEN 1 THEN 'Dto Venta Anticipada y Dto Larga Estancia' WHEN 2 THEN 'Dto Venta Anticipada' WHEN 3 THEN 'Dto Larga Estancia' WHEN 0 THEN  ' ' END FROM @DISPONIBILIDAD AS G WHERE G.ID=D.ID) + ' ' + (SELECT TOP 1 CASE NOREEMBOLSABLE WHEN 'TRUE' THEN 'Tarifa No Reembolsable' ELSE '' END FROM @DISPONIBILIDAD AS R WHERE R.ID=D.ID) + ' ' +  ISNULL((SELECT ISNULL(O.OFERTA,'') FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO + O.TIPOHABITACION + O.PENSION + O.CODIGOPAQUETE + CONVERT(VARCHAR(1),O.TARIFAESPECIAL) = D.ID GROUP BY  OFERTA),'') AS OBSERVACIONES,HAYBAR,CODIGOBAR,(SELECT CASE  WHEN SUM(O.IMPORTEOFERTA) IS NULL THEN 0 ELSE SUM(O.IMPORTEOFERTA) END FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO=D.CODIGOALOJAMIENTO AND O.TIPOHABITACION=D.TIPOHABITACION AND O.PENSION = D.PENSION AND O.CODIGOPAQUETE=D.CODIGOPAQUETE AND O.TARIFAESPECIAL=D.TARIFAESPECIAL AND FECHA='" & FechaDesde & "'),D.CODIGOALOJAMIENTO,PENSIONEXTRA,NOCHEEXTRA,CODIGOPAQUETE,'" & Individuales & "' AS INDIVIDUALES,'" & Adultos & "' AS ADULTOS,'" & Pax3 & "' AS PAX3,'" & Pax4 & "' AS PAX4,'" & Ninos & "' AS NINOS,'" & Edad1 & "' AS EDAD1,'" & Edad2 & "','" & Edad3 & "' AS EDAD3,'" & Edad4 & "' AS EDAD4,CODIGOOFERTAVENTAANTICIPADA,CODIGOOFERTALARGAESTANCIA,CASE (SELECT ISNULL(SUM(O.IMPORTEOFERTA),0) FROM @OFERTA AS O WHERE O.CODIGOALOJAMIENTO + O.TIPOHABITACION + O.PENSION + O.CODIGOPAQUETE + CONVERT(VARCHAR(1),O.TARIFAESPECIAL)=D.ID) WHEN 0 THEN '-1' ELSE CODIGOOFERTAREGALONOCHES END,CODIGOOFERTAREGIMEN FROM @DISPONIBILIDAD AS D ")
        ' Only the text is returned; the caller must execute it in one batch so the table
        ' variables survive between statements.
        Return SQL

    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal: a'b becomes a''b.
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function TextoSQL(ByVal valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Brackets a column name and doubles any ']', so x]y becomes [x]]y]. Nothing gives [].
    ''' </summary>
    Private Shared Function ColumnaSQL(ByVal nombre As String) As String
        If nombre Is Nothing Then nombre = ""
        Return "[" & nombre.Replace("]", "]]") & "]"
    End Function

End Class
