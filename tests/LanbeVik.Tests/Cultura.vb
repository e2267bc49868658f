Module Cultura

    ''' <summary>
    ''' La cultura es-ES que el codigo da por supuesta: fechas dd/mm/yyyy, dias de la semana en castellano.
    ''' </summary>
    Public Sub PonerEspanol()
        Dim cultura As New CultureInfo("es-ES")
        cultura.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        CultureInfo.CurrentCulture = cultura
    End Sub

End Module
