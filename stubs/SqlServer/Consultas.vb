' Parte del sustituto de SQL Server (no el servidor real): las tablas de su archivo de datos y un evaluador solo de
' las sentencias que envía ProcesoBelremex. No ejecuta T-SQL: al lote de búsqueda de SQLXML.GENERACONSULTA responde
' con las filas guardadas en Disponibilidad para los hoteles, o si no el destino, que nombra el lote, y de los
' apartamentos (TIPOA) solo los de MINIMOPAX no menor que las personas del lote, como su condición MINIMOPAX >=.
Public Class Consultas

    Private ReadOnly Datos As New DataSet()

    Private Shared ReadOnly Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly SelectSimple As New Regex("^\s*select\s+(?<columnas>[\w.,\s]+?)\s+from\s+(?<tabla>\w+)(\s+inner\s+join\s+(?<tabla2>\w+)\s+on\s+(?<izquierda>[\w.]+)\s*=\s*(?<derecha>[\w.]+))?(\s+where\s+(?<donde>.+?))?\s*$", Opciones)
    Private Shared ReadOnly UpdateSimple As New Regex("^\s*update\s+(?<tabla>\w+)\s+set\s+(?<columna>\w+)\s*=\s*getdate\(\)(\s+where\s+(?<donde>.+?))?\s*$", Opciones)
    Private Shared ReadOnly Igualdad As New Regex("^\s*(?<columna>[\w.]+)\s*=\s*(@(?<parametro>\w+)|'(?<literal>(?:[^']|'')*)')\s*$", Opciones)
    Private Shared ReadOnly Columnas As String() = {"CODIGOMUNICIPIO", "CODIGOPROVINCIA", "CODIGOZONA"}

    Public Sub New(archivo As String)
        Datos.ReadXml(archivo, XmlReadMode.ReadSchema)
    End Sub

    ''' <summary>Devuelve los resultados de una sentencia como DataTable(), o cuántas filas cambió un update.</summary>
    Public Function Ejecutar(texto As String, parametros As Dictionary(Of String, Object)) As Object
        SyncLock Datos
            If texto.TrimStart().StartsWith("DECLARE @DIA TABLE", StringComparison.OrdinalIgnoreCase) Then Return Busqueda(texto)
            Dim m As Match = SelectSimple.Match(texto)
            If m.Success Then Return New DataTable() {Seleccionar(m, parametros)}
            m = UpdateSimple.Match(texto)
            If m.Success Then Return Actualizar(m, parametros)
            Throw New NotSupportedException("Sentencia no admitida por el sustituto de SQL Server: " & texto)
        End SyncLock
    End Function

    Private Function Tabla(nombre As String) As DataTable
        Dim resultado As DataTable = Datos.Tables(nombre)
        If resultado Is Nothing Then Throw New ArgumentException("Tabla desconocida: " & nombre)
        Return resultado
    End Function

    ''' <summary>select columnas from tabla, inner join opcional sobre una igualdad, igualdades where unidas por and.</summary>
    Private Function Seleccionar(m As Match, parametros As Dictionary(Of String, Object)) As DataTable
        Dim tablas As New List(Of DataTable) From {Tabla(m.Groups("tabla").Value)}
        Dim filas As List(Of DataRow()) = tablas(0).Rows.Cast(Of DataRow)().Select(Function(f) New DataRow() {f}).ToList()
        If m.Groups("tabla2").Success Then
            tablas.Add(Tabla(m.Groups("tabla2").Value))
            filas = (From a In filas From b In tablas(1).Rows.Cast(Of DataRow)() Select New DataRow() {a(0), b}).ToList()
            filas = filas.Where(Function(f) Iguales(Valor(tablas, f, m.Groups("izquierda").Value), Valor(tablas, f, m.Groups("derecha").Value))).ToList()
        End If
        Dim condiciones = LeerCondiciones(m.Groups("donde"), parametros)
        Dim nombres As String() = m.Groups("columnas").Value.Split(","c).Select(Function(c) c.Trim()).ToArray()
        Dim resultado As New DataTable()
        For Each nombre As String In nombres
            resultado.Columns.Add(nombre.Split("."c).Last(), Columna(tablas, nombre, 0).DataType)
        Next
        For Each f As DataRow() In filas.Where(Function(fila) condiciones.All(Function(c) Iguales(Valor(tablas, fila, c.Key), c.Value)))
            resultado.Rows.Add(nombres.Select(Function(n) Valor(tablas, f, n)).ToArray())
        Next
        Return resultado
    End Function

    ''' <summary>update de tabla set columna=getdate() where igualdades.</summary>
    Private Function Actualizar(m As Match, parametros As Dictionary(Of String, Object)) As Integer
        Dim tablas As New List(Of DataTable) From {Tabla(m.Groups("tabla").Value)}
        Dim condiciones = LeerCondiciones(m.Groups("donde"), parametros)
        Dim cuenta As Integer = 0
        For Each fila As DataRow In tablas(0).Rows
            If condiciones.All(Function(c) Iguales(Valor(tablas, {fila}, c.Key), c.Value)) Then
                fila(Columna(tablas, m.Groups("columna").Value, 0)) = DateTime.Now
                cuenta += 1
            End If
        Next
        Return cuenta
    End Function

    ''' <summary>Lote de búsqueda: primero NOCHEEXTRA false, luego NOCHEEXTRA true, como sus dos SELECT finales.</summary>
    Private Function Busqueda(texto As String) As DataTable()
        Dim disponibilidad As DataTable = Tabla("Disponibilidad")
        Dim hoteles As List(Of String) = Nombrados(texto, "(?<![\w.])codigo='((?:[^']|'')*)'")
        Dim destinos As Dictionary(Of String, List(Of String)) = Columnas.ToDictionary(Function(c) c, Function(c) Nombrados(texto, c & "='((?:[^']|'')*)'"))
        Dim elegidas As IEnumerable(Of DataRow) = disponibilidad.Select("", "CODIGOALOJAMIENTO, TIPOHABITACION, ORDEN")
        If hoteles.Count > 0 Then
            elegidas = elegidas.Where(Function(f) hoteles.Contains(CStr(f("CODIGOALOJAMIENTO")), StringComparer.OrdinalIgnoreCase))
        Else
            elegidas = elegidas.Where(Function(f) Columnas.Any(Function(c) destinos(c).Contains(CStr(f(c)), StringComparer.OrdinalIgnoreCase)))
        End If
        Dim personas As Match = Regex.Match(texto, "MINIMOPAX\s*>=\s*(\d+)", RegexOptions.IgnoreCase)
        If personas.Success Then
            Dim minimo As Integer = CInt(personas.Groups(1).Value)
            elegidas = elegidas.Where(Function(f) Not CBool(f("TIPOA")) OrElse (f("MINIMOPAX") IsNot DBNull.Value AndAlso CInt(f("MINIMOPAX")) >= minimo))
        End If
        Dim resultado As DataTable() = {disponibilidad.Clone(), disponibilidad.Clone()}
        For Each fila As DataRow In elegidas
            resultado(If(CBool(fila("NOCHEEXTRA")), 1, 0)).ImportRow(fila)
        Next
        Return resultado
    End Function

    Private Shared Function Nombrados(texto As String, patron As String) As List(Of String)
        Return Regex.Matches(texto, patron).Cast(Of Match)().Select(Function(m) m.Groups(1).Value.Replace("''", "'")).ToList()
    End Function

    ''' <summary>Igualdades where: columna y valor, con @parámetros o literales entre comillas.</summary>
    Private Shared Function LeerCondiciones(donde As Group, parametros As Dictionary(Of String, Object)) As List(Of KeyValuePair(Of String, Object))
        Dim resultado As New List(Of KeyValuePair(Of String, Object))
        If Not donde.Success Then Return resultado
        For Each parte As String In Regex.Split(donde.Value, "\s+and\s+", RegexOptions.IgnoreCase)
            Dim m As Match = Igualdad.Match(parte)
            If Not m.Success Then Throw New NotSupportedException("Condición no admitida: " & parte)
            Dim valor As Object = Nothing
            If m.Groups("parametro").Success Then
                If Not parametros.TryGetValue("@" & m.Groups("parametro").Value, valor) Then Throw New ArgumentException("Falta el parámetro @" & m.Groups("parametro").Value)
            Else
                valor = m.Groups("literal").Value.Replace("''", "'")
            End If
            resultado.Add(New KeyValuePair(Of String, Object)(m.Groups("columna").Value, valor))
        Next
        Return resultado
    End Function

    ''' <summary>Una columna nombrada con o sin su tabla, buscada en las tablas de la sentencia, sin mayúsculas.</summary>
    Private Shared Function Columna(tablas As List(Of DataTable), nombre As String, ByRef indice As Integer) As DataColumn
        Dim partes As String() = nombre.Split("."c)
        For i As Integer = 0 To tablas.Count - 1
            If partes.Length > 1 AndAlso Not String.Equals(tablas(i).TableName, partes(0), StringComparison.OrdinalIgnoreCase) Then Continue For
            If tablas(i).Columns.Contains(partes.Last()) Then
                indice = i
                Return tablas(i).Columns(partes.Last())
            End If
        Next
        Throw New ArgumentException("Columna desconocida: " & nombre)
    End Function

    Private Shared Function Valor(tablas As List(Of DataTable), fila As DataRow(), nombre As String) As Object
        Dim indice As Integer
        Dim c As DataColumn = Columna(tablas, nombre, indice)
        Return fila(indice)(c)
    End Function

    ''' <summary>Igualdad de texto de SQL Server: sin mayúsculas; NULL no iguala a nada.</summary>
    Private Shared Function Iguales(a As Object, b As Object) As Boolean
        If a Is DBNull.Value OrElse b Is DBNull.Value OrElse a Is Nothing OrElse b Is Nothing Then Return False
        Return String.Equals(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
    End Function

End Class
