''' <summary>
''' Checks the SQL text that SQLXML.GENERACONSULTA builds by looking for fragments in it, without
''' running it. Consulta fixes a stay from 06/06/2026 to 09/06/2026 and every other argument, so
''' tests vary only destination type, hotels, boards and the first child's age. The constructor's
''' es-ES culture gives the dd/MM/yyyy dates and Spanish day names the fragments expect.
''' </summary>
Public Class SQLXMLTests

    Public Sub New()
        Llamador.PonerCultura()
    End Sub

    ''' <summary>
    ''' Builds the one-based Microsoft.VisualBasic Collection that the SQLXML constructor takes.
    ''' </summary>
    Private Shared Function Lista(ParamArray valores() As String) As Collection
        Dim col As New Collection
        For Each v As String In valores
            col.Add(v)
        Next
        Return col
    End Function

    Private Shared Function Consulta(tipo As String, destino As String, alojamientos As Collection, pensiones As Collection, ninos As String, edad1 As String) As String
        ' Three nights: 06, 07 and 08 each get an INSERT INTO @DIA, and 09, the departure day,
        ' gets none. This matches HAVING COUNT(FECHA) < 3.
        Dim sql As New SQLXML(tipo, destino, alojamientos, Lista(), Lista(), Lista(), pensiones, "06/06/2026", "09/06/2026")
        Return sql.GENERACONSULTA("2", "0", "0", "0", ninos, edad1, "", "", "", "0", "0", "1", False, "10", "", "000001").ToString()
    End Function

    Private Shared Function Veces(texto As String, trozo As String) As Integer
        ' Counts occurrences from the length removed by Replace. For example, three 23-character
        ' inserts remove 69 characters, and 69 \ 23 = 3.
        Return (texto.Length - texto.Replace(trozo, "").Length) \ trozo.Length
    End Function

    <Fact>
    Public Sub LaConsultaNombraHotelesPensionesYUnaNochePorDia()
        Dim sql As String = Consulta("", "", Lista("H1", "H2"), Lista("MP", "AD"), "0", "")

        Assert.Contains(" codigo='H1' ", sql)
        Assert.Contains(" or codigo='H2' ", sql)
        Assert.Contains(" D.codigoalojamiento='H1' ", sql)
        Assert.Contains(" pension='MP' ", sql)
        Assert.Contains(" or pension='AD' ", sql)
        Assert.Equal(3, Veces(sql, "INSERT INTO @DIA Select"))
        Assert.Contains(" AND FECHA='06/06/2026' ", sql)
        Assert.Contains(" AND FECHA='08/06/2026' ", sql)
        Assert.DoesNotContain(" AND FECHA='09/06/2026' ", sql)
        Assert.Contains("HAVING COUNT(FECHA) < 3 ", sql)
        ' 06/06/2026 is a Saturday, so the entry-day check names the Spanish sábado column.
        Assert.Contains("ENTRADAsabado='TRUE'", sql)
        Assert.Contains(",sabadoVA,", sql)
    End Sub

    <Fact>
    Public Sub LaEdadDelNinoNombraLaColumnaYLasComillasSeDoblan()
        Dim sql As String = Consulta("", "", Lista("O'H"), Lista(), "1", "7")

        Assert.Contains("[ImporteCosteN17]", sql)
        Assert.Contains("[IMPORTECOSTEN17] IS NOT NULL", sql)
        ' The apostrophe in O'H is doubled, so the literal stays one string inside the quotes.
        Assert.Contains(" codigo='O''H' ", sql)
        Assert.DoesNotContain("'O'H'", sql)
    End Sub

    <Theory>
    <InlineData("M", "MunicipiosAlojamiento.CODIGOMUNICIPIO='D1' ", "M.CODIGOMUNICIPIO='D1' ")>
    <InlineData("P", " AND CODIGOPROVINCIA='D1' ", "CODIGOPROVINCIA='D1' ")>
    <InlineData("Z", " AND CODIGOZONA='D1' ", "CODIGOZONA='D1' ")>
    Public Sub ElTipoDeDestinoEligeLaColumna(tipo As String, enAlojamientos As String, enDias As String)
        ' With no hotels, the destination type alone picks the filter column, and no codigo='
        ' condition appears.
        Dim sql As String = Consulta(tipo, "D1", Lista(), Lista(), "0", "")

        Assert.Contains(enAlojamientos, sql)
        Assert.Contains(enDias, sql)
        Assert.DoesNotContain("codigo='", sql)
    End Sub

End Class
