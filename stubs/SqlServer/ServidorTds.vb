' Sustituto de Microsoft SQL Server (no el servidor real; sin TLS ni autenticación: acepta cualquier login).
' Habla en 127.0.0.1 lo justo de TDS para que System.Data.SqlClient entre y ejecute las sentencias que envía
' ProcesoBelremex; Consultas las responde con las tablas de su archivo de datos, comunes a ambos catálogos.
Public Class ServidorTds

    ''' <summary>Intercalación (Latin1_General, sin mayúsculas) que el cliente necesita antes de enviar NVARCHAR.</summary>
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Escucha As TcpListener
    Private ReadOnly Consultas As Consultas

    Private Sub New(puerto As Integer, archivoDatos As String)
        Consultas = New Consultas(archivoDatos)
        Escucha = New TcpListener(IPAddress.Loopback, puerto)
        Escucha.Start()
    End Sub

    ''' <summary>Arranca el sustituto en el puerto y con el archivo de datos dados; atiende desde hilos de fondo.</summary>
    Public Shared Function Iniciar(puerto As Integer, archivoDatos As String) As ServidorTds
        Dim servidor As New ServidorTds(puerto, archivoDatos)
        Dim hilo As New Thread(AddressOf servidor.Aceptar) With {.IsBackground = True}
        hilo.Start()
        Return servidor
    End Function

    Private Sub Aceptar()
        Do
            Dim cliente As TcpClient = Escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Using cliente
            Dim red As NetworkStream = cliente.GetStream()
            Try
                Do
                    Dim tipo As Byte
                    Dim mensaje As Byte() = LeerMensaje(red, tipo)
                    Select Case tipo
                        Case &H12 : Enviar(red, PreLogin())
                        Case &H10 : Enviar(red, Login())
                        Case &H1 : Enviar(red, Responder(mensaje, False))
                        Case &H3 : Enviar(red, Responder(mensaje, True))
                    End Select
                Loop
            Catch ex As IOException
                ' el cliente cerró la conexión
            End Try
        End Using
    End Sub

    ''' <summary>Lee un mensaje, quizá en varios paquetes (el bit de estado 0x01 marca el último).</summary>
    Private Shared Function LeerMensaje(red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream()
        Dim cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim datos(((CInt(cabecera(2)) << 8) Or cabecera(3)) - 9) As Byte
            red.ReadExactly(datos)
            mensaje.Write(datos, 0, datos.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    ''' <summary>Manda la respuesta en paquetes de hasta 4096 bytes, tipo 0x04, el último con estado 0x01.</summary>
    Private Shared Sub Enviar(red As Stream, datos As Byte())
        Dim posicion As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim trozo As Integer = Math.Min(4096 - 8, datos.Length - posicion)
            Dim ultimo As Boolean = posicion + trozo = datos.Length
            Dim paquete(trozo + 7) As Byte
            paquete(0) = &H4
            paquete(1) = If(ultimo, CByte(1), CByte(0))
            paquete(2) = CByte((trozo + 8) >> 8)
            paquete(3) = CByte((trozo + 8) And &HFF)
            paquete(6) = CByte(numero And &HFF)
            Array.Copy(datos, posicion, paquete, 8, trozo)
            red.Write(paquete, 0, paquete.Length)
            posicion += trozo
            numero += 1
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Shared Function PreLogin() As Byte()
        ' tabla de opciones (token, posición y longitud big-endian), 0xFF, luego VERSION, ENCRYPTION (no admitido),
        ' INSTOPT, THREADID, MARS
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                           &HF, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
    End Function

    Private Shared Function Login() As Byte()
        Dim w As New Tokens()
        w.CambioEntorno(1, "BelreMex", "master")
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Colacion) : w.Write(CByte(0))
        w.CambioEntorno(4, "4096", "4096")
        Dim programa As String = "SqlServer stand-in"
        w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + programa.Length * 2 + 4)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : w.BVarchar(programa) : w.Write(New Byte() {15, 0, 7, &HD0})
        w.Fin(&HFD, 0, 0)
        Return w.Bytes()
    End Function

    ''' <summary>Responde un lote SQL o un RPC a sp_executesql: sentencia, declaraciones, luego valores nombrados.</summary>
    Private Function Responder(mensaje As Byte(), esRpc As Boolean) As Byte()
        Dim w As New Tokens()
        Dim tokenFin As Byte = If(esRpc, CByte(&HFF), CByte(&HFD))
        Try
            Dim texto As String
            Dim parametros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim r As New BinaryReader(New MemoryStream(mensaje))
            r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
            If esRpc Then
                If r.ReadUInt16() <> &HFFFF Then Throw New NotSupportedException("RPC por nombre")
                r.ReadUInt16() ' id proc
                r.ReadUInt16() ' opciones
                Dim valores As New List(Of Object)
                While r.BaseStream.Position < r.BaseStream.Length
                    Dim nombre As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                    r.ReadByte() ' estado
                    Dim valor As Object = LeerNVarchar(r)
                    If nombre = "" Then valores.Add(valor) Else parametros(nombre) = valor
                End While
                texto = CStr(valores(0))
            Else
                texto = Encoding.Unicode.GetString(mensaje, CInt(r.BaseStream.Position), mensaje.Length - CInt(r.BaseStream.Position))
            End If

            Dim resultado As Object = Consultas.Ejecutar(texto, parametros)
            If TypeOf resultado Is Integer Then
                w.Fin(tokenFin, &H10, CInt(resultado))
            Else
                Dim tablas As DataTable() = CType(resultado, DataTable())
                For i As Integer = 0 To tablas.Length - 1
                    EscribirTabla(w, tablas(i))
                    w.Fin(tokenFin, If(i < tablas.Length - 1, &H11, &H10), tablas(i).Rows.Count)
                Next
            End If
        Catch ex As Exception When TypeOf ex Is NotSupportedException OrElse TypeOf ex Is ArgumentException
            w.Fallo(ex.Message)
            w.Fin(tokenFin, &H2, 0)
        End Try
        If esRpc Then
            w.Write(CByte(&H79)) : w.Write(0I) ' RETURNSTATUS
            w.Fin(&HFE, 0, 0)
        End If
        Return w.Bytes()
    End Function

    ''' <summary>Lee un parámetro NVARCHAR: tipo, luego una longitud de 2 bytes, o trozos PLP si el máximo es 0xFFFF.</summary>
    Private Shared Function LeerNVarchar(r As BinaryReader) As Object
        Dim tipo As Byte = r.ReadByte()
        If tipo <> &HE7 Then Throw New NotSupportedException("Tipo de parámetro no admitido: " & tipo)
        Dim maximo As Integer = r.ReadUInt16()
        r.ReadBytes(5) ' colación
        If maximo <> &HFFFF Then
            Dim largo As Integer = r.ReadUInt16()
            If largo = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(largo))
        End If
        If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
        Dim datos As New MemoryStream()
        Do
            Dim trozo As Integer = r.ReadInt32()
            If trozo = 0 Then Exit Do
            datos.Write(r.ReadBytes(trozo), 0, trozo)
        Loop
        Return Encoding.Unicode.GetString(datos.ToArray())
    End Function

    ''' <summary>COLMETADATA y un ROW por fila: bit en BITN, float en FLTN, int en INTN, lo demás en NVARCHAR.</summary>
    Private Shared Sub EscribirTabla(w As Tokens, tabla As DataTable)
        w.Write(CByte(&H81)) : w.Write(CShort(tabla.Columns.Count))
        For Each columna As DataColumn In tabla.Columns
            w.Write(0I) : w.Write(CShort(1))
            Select Case Type.GetTypeCode(columna.DataType)
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case Else : w.Write(CByte(&HE7)) : w.Write(CShort(8000)) : w.Write(Colacion)
            End Select
            w.BVarchar(columna.ColumnName)
        Next
        For Each fila As DataRow In tabla.Rows
            w.Write(CByte(&HD1))
            For Each columna As DataColumn In tabla.Columns
                Dim valor As Object = fila(columna)
                Dim tipo As TypeCode = Type.GetTypeCode(columna.DataType)
                If valor Is DBNull.Value Then
                    If tipo = TypeCode.Int32 OrElse tipo = TypeCode.Double OrElse tipo = TypeCode.Boolean Then w.Write(CByte(0)) Else w.Write(UShort.MaxValue)
                    Continue For
                End If
                Select Case tipo
                    Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(valor))
                    Case TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(valor))
                    Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CBool(valor))
                    Case Else
                        Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(valor, CultureInfo.InvariantCulture))
                        w.Write(CShort(texto.Length)) : w.Write(texto)
                End Select
            Next
        Next
    End Sub

    ''' <summary>Escribe tokens de respuesta, little-endian.</summary>
    Private Class Tokens
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream())
        End Sub

        Public Function Bytes() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub BVarchar(texto As String)
            Write(CByte(texto.Length)) : Write(Encoding.Unicode.GetBytes(texto))
        End Sub

        ''' <summary>ENVCHANGE con valores B_VARCHAR nuevo y viejo.</summary>
        Public Sub CambioEntorno(tipo As Byte, nuevo As String, viejo As String)
            Write(CByte(&HE3)) : Write(CShort(3 + (nuevo.Length + viejo.Length) * 2)) : Write(tipo)
            BVarchar(nuevo) : BVarchar(viejo)
        End Sub

        ''' <summary>DONE, DONEINPROC o DONEPROC: estado, orden actual, filas.</summary>
        Public Sub Fin(token As Byte, estado As Short, filas As Long)
            Write(token) : Write(estado) : Write(CShort(0)) : Write(filas)
        End Sub

        ''' <summary>Token ERROR, clase 16, para que el cliente lance SqlException.</summary>
        Public Sub Fallo(mensaje As String)
            Write(CByte(&HAA)) : Write(CShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 1 + 4))
            Write(50000I) : Write(CByte(1)) : Write(CByte(16))
            Write(CShort(mensaje.Length)) : Write(Encoding.Unicode.GetBytes(mensaje))
            Write(CByte(0)) : Write(CByte(0)) : Write(0I)
        End Sub

    End Class

End Class
