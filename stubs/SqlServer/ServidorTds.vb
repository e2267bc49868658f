' Stand-in for Microsoft SQL Server (not the real server, no TLS, no authentication: any login is accepted).
' It speaks just enough TDS on 127.0.0.1 for System.Data.SqlClient to log in and run the statements that
' ProcesoBelremex sends; Consultas answers them from the tables of its data file. Both catalogs share those tables.
Public Class ServidorTds

    ''' <summary>Collation bytes (Latin1_General, case-insensitive) that the client needs before it sends NVARCHAR.</summary>
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Escucha As TcpListener
    Private ReadOnly Consultas As Consultas

    Private Sub New(puerto As Integer, archivoDatos As String)
        Consultas = New Consultas(archivoDatos)
        Escucha = New TcpListener(IPAddress.Loopback, puerto)
        Escucha.Start()
    End Sub

    ''' <summary>Starts the stand-in on the given port with the given data file; it serves from background threads.</summary>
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
                ' the client closed the connection
            End Try
        End Using
    End Sub

    ''' <summary>Reads one message, which may span several packets (status bit 0x01 marks the last one).</summary>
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

    ''' <summary>Sends a reply in packets of at most 4096 bytes, type 0x04, the last one with status 0x01.</summary>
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
        ' option table (token, big-endian offset, big-endian length), 0xFF, then VERSION, ENCRYPTION (not supported),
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

    ''' <summary>Answers a SQL batch, or an RPC call of sp_executesql (statement, declarations, then named values).</summary>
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
                r.ReadUInt16() ' proc id
                r.ReadUInt16() ' option flags
                Dim valores As New List(Of Object)
                While r.BaseStream.Position < r.BaseStream.Length
                    Dim nombre As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                    r.ReadByte() ' status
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

    ''' <summary>Reads an NVARCHAR parameter: type info, then a 2-byte length, or PLP chunks when the maximum is 0xFFFF.</summary>
    Private Shared Function LeerNVarchar(r As BinaryReader) As Object
        Dim tipo As Byte = r.ReadByte()
        If tipo <> &HE7 Then Throw New NotSupportedException("Tipo de parámetro no admitido: " & tipo)
        Dim maximo As Integer = r.ReadUInt16()
        r.ReadBytes(5) ' collation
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

    ''' <summary>COLMETADATA and one ROW per row: bit as BITN, float as FLTN, int as INTN, the rest as NVARCHAR.</summary>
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

    ''' <summary>Writes the tokens of a reply, little-endian.</summary>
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

        ''' <summary>ENVCHANGE with a new and an old B_VARCHAR value.</summary>
        Public Sub CambioEntorno(tipo As Byte, nuevo As String, viejo As String)
            Write(CByte(&HE3)) : Write(CShort(3 + (nuevo.Length + viejo.Length) * 2)) : Write(tipo)
            BVarchar(nuevo) : BVarchar(viejo)
        End Sub

        ''' <summary>DONE, DONEINPROC or DONEPROC: status, current command, row count.</summary>
        Public Sub Fin(token As Byte, estado As Short, filas As Long)
            Write(token) : Write(estado) : Write(CShort(0)) : Write(filas)
        End Sub

        ''' <summary>ERROR token, class 16, so that the client raises a SqlException.</summary>
        Public Sub Fallo(mensaje As String)
            Write(CByte(&HAA)) : Write(CShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 1 + 4))
            Write(50000I) : Write(CByte(1)) : Write(CByte(16))
            Write(CShort(mensaje.Length)) : Write(Encoding.Unicode.GetBytes(mensaje))
            Write(CByte(0)) : Write(CByte(0)) : Write(0I)
        End Sub

    End Class

End Class
