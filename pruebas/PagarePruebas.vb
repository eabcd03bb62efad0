'Arranca el sustituto de SQL Server con el esquema y los datos de prueba, una vez para todas las pruebas
Public Class ServidorDePrueba
    Public Sub New()
        ' The scripts run in the order given, so esquema.sql must create the tables before
        ' datos.sql inserts into them.
        ServidorSql.Servidor.Iniciar(14331, {"esquema.sql", "datos.sql"})
    End Sub
End Class

Public Class PagarePruebas
    Implements IClassFixture(Of ServidorDePrueba)

    ''' <summary>
    ''' xUnit builds a new PagarePruebas for every test, so each test gets its own Pagare, while the
    ''' server fixture is shared.
    ''' </summary>
    Private ReadOnly pagare As New Pagare

    ''' <summary>
    ''' Copies every row into an object array, in reader column order, and disposes the reader even
    ''' if reading throws.
    ''' </summary>
    Private Function Filas(ByVal lector As IDataReader) As List(Of Object())
        Dim lista As New List(Of Object())
        Using lector
            While lector.Read()
                Dim fila(lector.FieldCount - 1) As Object
                lector.GetValues(fila)
                lista.Add(fila)
            End While
        End Using
        Return lista
    End Function

    <Fact>
    Public Sub Ventas_Debitos_SumaLasCuotasDeLaVenta()
        Dim venta = pagare.Ventas_Debitos(50, 1).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("PEREZ, JUAN", venta("NOMBRECLIENTE"))
        Assert.Equal("DOLARES", venta("DESMONEDA"))
        Assert.Equal({80.0, 60.0, 2.0}, {CDbl(venta("IMPORTE")), CDbl(venta("SALDO")), CDbl(venta("CANTIDADCUOTA"))})
    End Sub

    <Fact>
    Public Sub Ventas_Debitos_Cuotas_DaLasCuotasConSuSaldoEnMonedaPrincipal()
        Dim cuotas = pagare.Ventas_Debitos_Cuotas("FC.CODVENTA = 50", 1).Tables(0)
        ' Assert.Equal compares the sequences element by element, so the installments must come
        ' back in order: balance 300000 first, then 150000.
        Assert.Equal({300000.0, 150000.0}, cuotas.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("SALDOMONEDAPRINCIPAL"))))
        ' The VB literal #12/20/2026# is month/day/year, so this means 20 December 2026, and it is
        ' compared as a Date.
        Assert.Equal(#12/20/2026#, cuotas.Rows(0)("FECHAVCTO"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_FiltraPorEmpresa()
        Dim operaciones = Function(empresa) pagare.DsRecorrerCodigo(empresa).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODOPERACION")))
        ' Order is checked too: company 1 must give operations 100 then 200, and company 2 only
        ' 300.
        Assert.Equal({100L, 200L}, operaciones(1))
        Assert.Equal({300L}, operaciones(2))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_JuntaLaOperacion()
        Dim op = pagare.DsRecorrerDescripcion(100, 1).Tables(0).Rows(0)
        Assert.Equal({500000.0, 400000.0, 50.0}, {CDbl(op("IMPORTE")), CDbl(op("SALDOPAGARE")), CDbl(op("CODVENTA"))})
        ' Dates here come back as dd/MM/yyyy text, so this FECHAVCTO is a string, unlike the Date
        ' FECHAVCTO in Ventas_Debitos_Cuotas.
        Assert.Equal({"15/02/2027", "01/12/2026", "PEREZ, JUAN", "PG", "CAJA-2", "LUIS RUIZ", "ANA GOMEZ", "PRESTAMO"},
                     {op("FECHAVCTO"), op("FECHAEMISION"), op("NOMBRECLIENTE"), op("NUMCOMPROBANTE"), op("NUMEROCAJA"), op("DESCOBRADOR"), op("DESVENDEDOR"), op("DESTIPOEGRESO")})
    End Sub

    <Fact>
    Public Sub DsRecorrerCuotas_DaLasCuotasDeTodosSusPagares()
        Dim cuotas = Filas(pagare.DsRecorrerCuotas(100))
        Assert.Equal(3, cuotas.Count)
        ' c(1) is the second column of each row, and the three installments of operation 100 add
        ' up to 500000, the IMPORTE that DsRecorrerDescripcion gives for it.
        Assert.Equal(500000.0, cuotas.Sum(Function(c) CDbl(c(1))))
        'El grupo de conexiones tiene un solo lugar (App.config): cerrar el lector debe devolver la conexion
        Assert.Single(Filas(pagare.DsRecorrerCuotas(200)))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodeudor_DaCadaCodeudorUnaVez()
        ' Each co-debtor becomes first column|second column, and both count and order are checked,
        ' so a repeated co-debtor would fail.
        Assert.Equal({"1234567|MARIA LOPEZ", "7654321|PEDRO SOSA"}, Filas(pagare.DsRecorrerCodeudor(100)).Select(Function(c) c(0) & "|" & c(1)))
        Assert.Empty(Filas(pagare.DsRecorrerCodeudor(200)))
    End Sub

    <Fact>
    Public Sub DsRecorrerFacturas_ConvierteElImporteALaMonedaDelPagare()
        Dim factura = Filas(pagare.DsRecorrerFacturas(200, 1)).Single()
        ' The expected first column is 180000 / 7000, about 25.714, so exact Double equality holds
        ' only if the code does that same single division of the amount by 7000.
        Assert.Equal({180000 / 7000, 180000.0, 5002.0}, {CDbl(factura(0)), CDbl(factura(1)), CDbl(factura(3))})
        Assert.Empty(Filas(pagare.DsRecorrerFacturas(200, 2)))
    End Sub

    <Fact>
    Public Sub PagareTotal_EsVerdaderoSoloConVariosPagares()
        Assert.True(pagare.PagareTotal(100, 1))
        Assert.False(pagare.PagareTotal(200, 1))
        ' Operation 999 has no data, and the result is False rather than an exception.
        Assert.False(pagare.PagareTotal(999, 1))
    End Sub

    <Fact>
    Public Sub ExisteCierre_SoloEnLaFechaDelCierre()
        Assert.True(pagare.ExisteCierre(2, 1, "2026-12-15", 0))
        ' The closing exists only on the 15th, so the check matches the day itself, not any later
        ' date.
        Assert.False(pagare.ExisteCierre(2, 1, "2026-12-16", 0))
    End Sub

End Class
