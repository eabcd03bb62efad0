'Muestra lo que da cada funcion de Pagare. Uso: Ejemplo.exe EMPRESA OPERACION FECHA
Module Ejemplo

    ''' <summary>
    ''' Needs at least three arguments: CInt and CLng throw on a non-numeric company or operation,
    ''' and args(2) goes to ExisteCierre as text.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim empresa = CInt(args(0)), operacion = CLng(args(1)), pagare As New SentPagare.Pagare
        Mostrar("DsRecorrerCodigo", pagare.DsRecorrerCodigo(empresa).CreateDataReader())
        ' Only the first table is kept, because its first row supplies the sale code and cash
        ' register used below.
        Dim descripcion = pagare.DsRecorrerDescripcion(operacion, empresa).Tables(0)
        Mostrar("DsRecorrerDescripcion", descripcion.CreateDataReader())
        Mostrar("DsRecorrerCuotas", pagare.DsRecorrerCuotas(operacion))
        Mostrar("DsRecorrerCodeudor", pagare.DsRecorrerCodeudor(operacion))
        Mostrar("DsRecorrerFacturas", pagare.DsRecorrerFacturas(operacion, empresa))
        Console.WriteLine("PagareTotal: " & pagare.PagareTotal(operacion, empresa))
        ' Row 0 must exist, so an operation with no description row throws here.
        Dim venta = descripcion.Rows(0)("CODVENTA"), caja = descripcion.Rows(0)("NUMCAJA")
        Mostrar("Ventas_Debitos", pagare.Ventas_Debitos(venta, empresa).CreateDataReader())
        ' The first argument is a filter expression built from the sale code, for example
        ' "FC.CODVENTA = 50".
        Mostrar("Ventas_Debitos_Cuotas", pagare.Ventas_Debitos_Cuotas("FC.CODVENTA = " & venta, empresa).CreateDataReader())
        Console.WriteLine("ExisteCierre de la caja " & caja & " el " & args(2) & ": " & pagare.ExisteCierre(caja, empresa, args(2), 0))
    End Sub

    ''' <summary>
    ''' Prints each row as name = value pairs joined by commas, and the Using disposes the reader
    ''' even if Read throws.
    ''' </summary>
    Private Sub Mostrar(ByVal titulo As String, ByVal lector As IDataReader)
        Console.WriteLine(titulo & ":")
        Using lector
            While lector.Read()
                Console.WriteLine("  " & String.Join(", ", Enumerable.Range(0, lector.FieldCount).Select(Function(i) lector.GetName(i) & " = " & lector(i).ToString())))
            End While
        End Using
    End Sub

End Module
