Imports System.Data.SqlClient
Imports System.Management
''' <summary>
''' Every public method opens its own connection through ser.Abrir and builds one T-SQL batch with
''' the arguments joined into the text. It then either fills a DataSet or DataTable and releases the
''' connection with ser.Cerrar, or returns an open SqlDataReader. The connection, command, adapter,
''' reader and result fields are reassigned on each call, so an instance holds only the objects of
''' the most recent call.
''' </summary>
Public Class Pagare

    ''' <summary>
    ''' Holds the text of the latest query; each method sets it again before using it.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' Supplies the open connections (Abrir) and takes them back (Cerrar) in every query method.
    ''' </summary>
    Private ser As New BD.ABD
    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria

    Private cmd As SqlCommand
    Private cmd2 As SqlCommand
    Private ds As DataSet
    ''' <summary>
    ''' Holds the reader handed out by DsRecorrerCuotas, DsRecorrerCodeudor and DsRecorrerFacturas,
    ''' and the one ExisteCierre uses internally; a later call overwrites it.
    ''' </summary>
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private dt As DataTable
    Private cnn As SqlConnection
    Private cnn2 As SqlConnection
    Private myTrans As SqlTransaction
    Private max As New Funcion.Funcion



#Region " Funciones Auxiliares "

    ''' <summary>
    ''' Asks WMI for the configuration of every network adapter with IP enabled and returns the MAC
    ''' address of the first one in enumeration order that reports one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        'Declaraciones
        Dim oItem As ManagementObject
        Dim sMac As String
        Dim cSql As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        For Each oItem In New ManagementObjectSearcher(cSql).Get()
            ' Some IP-enabled adapters have no MacAddress value; the loop moves on to the next
            ' adapter when it is Nothing.
            sMac = oItem("MacAddress")
            If Not sMac Is Nothing Then
                Return sMac
            End If
        Next
        ' Reached when no IP-enabled adapter reports an address, so callers get an empty string
        ' rather than Nothing.
        Return ""
    End Function

#End Region

    ''' <summary>
    ''' Returns a one-table DataSet holding the sale CodVenta of the company. Its currency and
    ''' client codes and the client name ("Apellido, Nombre") come from correlated lookups limited
    ''' to the same company, and its installments in FACTURACOBRAR are rolled up. For installments 1
    ''' to 3 with balances 100, 50 and 0, SALDO is 150 and CANTIDADCUOTA is 3. The table is empty
    ''' when no sale matches.
    ''' </summary>
    Public Function Ventas_Debitos(ByVal CodVenta As Long, ByVal CodigoEmpresa As Integer) As DataSet
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""
        ' The values go into the batch as literals; @codventa is set from a quoted string that SQL
        ' Server converts to numeric(18). Lookups with no match become '' and aggregates become 0,
        ' so no returned column is NULL. CODDEBITO is the MAX of CODVENTA over the matching
        ' installments, so it equals CodVenta when the sale has installments and 0 otherwise.
        sql = "Declare @empre numeric(5), @codventa numeric(18) " & _
                "Set @empre    = " & CodigoEmpresa & " " & _
                "set @codventa = '" & CodVenta & "' " & _
                " select  v.codventa, v.codcliente, v.codmoneda, v.cotizacion1, v.cotizacion2," & _
                "V.CODCOMPROBANTE, V.NUMVENTA,isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA " & _
                                    "FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) " & _
                                    "AS VARCHAR(40))),'') AS NUMMONEDA, isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) " & _
                                    "AS DESMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) " & _
                                    "AS VARCHAR(40))),'') AS DESMONEDA, isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) " & _
                                    "AS NUMCLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE " & _
                                    "AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE,  " & _
                                    "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) " & _
                                    "AS NOMBRECLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE " & _
                                    "AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE, " & _
                                    "isnull((SELECT MAX(FC.CODVENTA) AS DEBITO " & _
                                    "FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA " & _
                                    "AND FC.CODEMPRESA = @EMPRE),0) AS CODDEBITO,isnull((SELECT SUM(FC.SALDOCUOTA) AS SALDO " & _
                                    "FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA " & _
                                    "AND FC.CODEMPRESA = @EMPRE),0) AS SALDO,isnull((SELECT SUM(FC.IMPORTECUOTA) AS IMPORTE  " & _
                                    "FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA " & _
                                    "AND FC.CODEMPRESA = @EMPRE),0) AS IMPORTE,isnull((SELECT MAX(FC.CODNUMEROCUOTA) AS CANTIDADCUOTA " & _
                                    "FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA " & _
                                    "AND FC.CODEMPRESA = @EMPRE),0) AS CANTIDADCUOTA FROM VENTAS V WHERE V.CODVENTA = @CODVENTA AND V.CODEMPRESA = @EMPRE"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        ' The Finally block releases the connection even when Fill throws, and the exception still
        ' reaches the caller.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' CodVenta is not a single code: it is inserted verbatim inside "AND (...)", so it must be a
    ''' complete SQL condition over FC. For example, "FC.CODVENTA = 5 OR FC.CODVENTA = 9" returns
    ''' the installments of both sales. The result has one row per installment, ordered by sale.
    ''' </summary>
    Public Function Ventas_Debitos_Cuotas(ByVal CodVenta As String, ByVal CodigoEmpresa As Integer) As DataSet
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        ' Each sale field comes from its own correlated subquery with a fallback. When the sale is
        ' missing, NUMVENTA and CODMONEDA become 0, both rates become 1, SALDOMONEDAPRINCIPAL
        ' becomes 1, and FECHAMOV becomes '', which SQL Server turns into a datetime of
        ' 1900-01-01. SALDOMONEDAPRINCIPAL is COTIZACION1 times SALDOCUOTA, so a balance of 200 at
        ' a rate of 1.5 gives 300.
        sql = "Declare @empre numeric(5) " & _
                "Set @empre    = " & CodigoEmpresa & "  " & _
                "select FC.CODVENTA, FC.CODNUMEROCUOTA, FC.IMPORTECUOTA, FC.SALDOCUOTA, FC.FECHAVCTO, " & _
                "ISNULL((SELECT (V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA " & _
                "AND V.CODEMPRESA = @EMPRE),0)AS NUMVENTA,ISNULL((SELECT (V.FECHAVENTA) AS FECHAVENTA FROM VENTAS V" & _
                " WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),'')AS FECHAMOV," & _
                "ISNULL((SELECT (V.COTIZACION1) AS COTIZACION1 FROM VENTAS V " & _
                "WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION1, " & _
                "ISNULL((SELECT (V.COTIZACION2) AS COTIZACION1 FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA " & _
                "AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION2,ISNULL((SELECT (V.CODMONEDA) AS CODMONEDA FROM VENTAS V WHERE" & _
                " V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),0)AS CODMONEDA,ISNULL((SELECT (V.COTIZACION1*FC.SALDOCUOTA)" & _
                " AS SALDOCUOTAMONEDAPRIN FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1) AS " & _
                " SALDOMONEDAPRINCIPAL from FACTURACOBRAR FC WHERE FC.CODEMPRESA = @EMPRE  AND (" & CodVenta & ") ORDER BY FC.CODVENTA"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns one row per CODOPERACION of the company in ascending order. Several PAGARE rows can
    ''' share an operation, and CODCLIENTE is the highest client code in that group.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Integer) As DataSet
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT MAX(CODOPERACION) AS CODOPERACION, MAX(CODCLIENTE) AS CODCLIENTE FROM PAGARE WHERE(CODEMPRESA = " & codigo_empresa & ") GROUP BY CODOPERACION ORDER BY CODOPERACION"
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Collapses every PAGARE row of operation codigo_de_busqueda into one row, taking MAX for
    ''' codes and texts and SUM for amounts. Two rows of 500 and 300 with balances 500 and 0 give
    ''' IMPORTE 800 and SALDOPAGARE 500. With no matching row, GROUP BY yields no group and the
    ''' table is empty.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Integer) As DataSet
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        ' The sums run after the left joins, so a PAGARE row matched by two VENTAS or CAJAEGRESOS
        ' rows adds its amounts twice. Dates come back as dd/mm/yyyy text (style 103). The
        ' NUMCAJA, NUMEROCAJA and DESCOBRADOR subqueries are scalar, so more than one CAJAEGRESOS
        ' row for the same CODPAGARE makes SQL Server fail the query.
        sql = "DECLARE @EMPRE NUMERIC(9), @BUSCAR NUMERIC(18)   " & _
            "SET @EMPRE =   " & codigo_empresa & " SET @BUSCAR =   " & codigo_de_busqueda & " " & _
            "SELECT MAX(P.CODPAGARE)AS CODPAGARE, MAX(P.CODOPERACION) AS CODOPERACION, MAX(P.NUMPAGARE) AS NUMPAGARE, " & _
                "ISNULL(CAST((SELECT MAX(TC.CODCOMPROBANTE) AS CODCOMPROBANTE FROM TIPOCOMPROBANTE TC " & _
                "WHERE TC.CODCOMPROBANTE = MAX(P.CODCOMPROBANTE)) AS VARCHAR(10)) , '') AS CODCOMPROBANTE, " & _
                "ISNULL((SELECT MAX(RTRIM(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE FROM TIPOCOMPROBANTE TC " & _
                "WHERE TC.CODCOMPROBANTE = MAX(P.CODCOMPROBANTE)) , '') AS NUMCOMPROBANTE, " & _
                "ISNULL((SELECT MAX(RTRIM(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE TC " & _
                "WHERE TC.CODCOMPROBANTE = MAX(P.CODCOMPROBANTE)) , '')AS DESCOMPROBANTE, " & _
                "MAX(P.CODCLIENTE) AS CODCLIENTE, MAX(P.CODSUCURSAL) AS CODSUCURSAL, MAX(P.CODMONEDA)AS CODMONEDA, " & _
                "MAX(RTRIM(P.DESPAGARE)) AS DESPAGARE, SUM(P.IMPORTE) AS IMPORTE, SUM(P.SALDOPAGARE) AS SALDOPAGARE, " & _
                "MAX(P.COTIZACION1) AS COTIZACION1, MAX(P.COTIZACION2) AS COTIZACION2, " & _
                "MAX(CONVERT(VARCHAR(10),P.FECHAVCTO,103)) AS FECHAVCTO, " & _
                "MAX(CONVERT(VARCHAR(10),P.FECHAEMISION,103)) AS FECHAEMISION, " & _
                "ISNULL(RTRIM(CAST((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C " & _
                "WHERE MAX(P.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE, " & _
                "ISNULL(RTRIM(CAST((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE MAX(P.CODCLIENTE) = C.CODCLIENTE" & _
                " AND C.CODEMPRESA = @EMPRE) AS VARCHAR(10))),'') AS NUMCLIENTE,  " & _
                "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE MAX(P.CODMONEDA) = M.CODMONEDA " & _
                "AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA,  " & _
                "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE MAX(P.CODMONEDA) = M.CODMONEDA " & _
                "AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA,  " & _
                "ISNULL((SELECT NUMCAJA FROM CAJAEGRESOS C WHERE C.CODPAGARE = MAX(P.CODPAGARE)), 0) AS NUMCAJA," & _
                "ISNULL((SELECT NUMEROCAJA FROM CAJA C, CAJAEGRESOS CE WHERE C.NUMCAJA = CE.NUMCAJA AND CE.CODPAGARE = MAX(P.CODPAGARE)) , '') AS NUMEROCAJA, " & _
                "ISNULL((SELECT DESCOBRADOR FROM CAJA C, COBRADOR CO, CAJAEGRESOS CE WHERE C.NUMCAJA = CE.NUMCAJA AND CO.CODCOBRADOR = C.CODCOBRADOR AND CE.CODPAGARE = MAX(P.CODPAGARE)) , '') AS DESCOBRADOR, " & _
                "ISNULL(MAX(VE.CODVENDEDOR), 0) AS CODVENDEDOR, ISNULL(MAX(VE.NUMVENDEDOR), '') AS NUMVENDEDOR, ISNULL(MAX(VE.DESVENDEDOR), '') AS DESVENDEDOR," & _
                "ISNULL(MAX(CE.CODTIPOEGRESO), 0) AS CODTIPOEGRESO, ISNULL(MAX(TE.NUMTIPOEGRESO),'') AS NUMTIPOEGRESO, ISNULL(MAX(TE.DESTIPOEGRESO),'') AS DESTIPOEGRESO," & _
                "ISNULL(MAX(V.CODVENTA), 0) AS CODVENTA " & _
                "FROM PAGARE P " & _
                    "left outer join VENTAS v on v.codpagare = p.CODPAGARE " & _
                    "left outer join VENDEDOR vE on vE.CODVENDEDOR = V.CODVENDEDOR " & _
                    "left outer join CAJAEGRESOS ce on ce.codpagare = p.CODPAGARE " & _
                    "left outer join TIPOEGRESO te on te.CODTIPOEGRESO = ce.CODTIPOEGRESO " & _
                    "WHERE P.CODOPERACION = @BUSCAR AND P.CODEMPRESA = @EMPRE " & _
                    "GROUP BY P.CODOPERACION"
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the installments of every pagaré in the operation with no company filter.
    ''' CommandBehavior.CloseConnection ties the connection to the reader, so the caller must close
    ''' the reader to release it; ser.Cerrar is not called here.
    ''' </summary>
    Public Function DsRecorrerCuotas(ByVal codigo_operacion As Long) As SqlDataReader
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT PAGARECUOTAS.NUMEROCUOTA AS CUOTA, PAGARECUOTAS.IMPORTE AS IMPORTE, PAGARECUOTAS.FECVENCIMIENTO AS VENCIMIENTO FROM PAGARECUOTAS INNER JOIN PAGARE ON PAGARECUOTAS.CODPAGARE = PAGARE.CODPAGARE WHERE(Pagare.CODOPERACION = " & codigo_operacion & ")"
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Returns each co-debtor of any pagaré in the operation once. The name is built as "Nombre
    ''' Apellido", the reverse of the client names elsewhere in the class. Closing the returned
    ''' reader closes its connection.
    ''' </summary>
    Public Function DsRecorrerCodeudor(ByVal codigo_operacion As Long) As SqlDataReader
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT DISTINCT RTRIM(C.CEDULA) AS CEDULA, RTRIM(C.NOMBRE) + ' ' + RTRIM(C.APELLIDO) AS NOMBRE FROM PAGARE P INNER JOIN PAGAREDEUDORES PD ON P.CODPAGARE = PD.CODPAGARE INNER JOIN CODEUDORES C ON PD.CEDULA = C.CEDULA WHERE (P.CODOPERACION = " & codigo_operacion & ")"
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Lists the sales linked to the operation's pagarés through PAGAREFACTURA. IMPORTE converts a
    ''' sale's installment total into the pagaré's rate: 1000 at V.COTIZACION1 2 and P.COTIZACION1 4
    ''' gives 500. A P.COTIZACION1 of 0 makes SQL Server raise a divide-by-zero error. DISTINCT
    ''' removes the copies produced by joining installments and pagaré cuotas.
    ''' </summary>
    Public Function DsRecorrerFacturas(ByVal codigo_operacion As Long, ByVal codigo_empresa As Long) As SqlDataReader
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT DISTINCT (SELECT SUM(FC.IMPORTECUOTA)* V.COTIZACION1 / P.COTIZACION1 AS IMPORTE " & _
                "FROM FACTURACOBRAR FC WHERE FC.CODVENTA = V.CODVENTA) AS IMPORTE, " & _
                "(SELECT SUM(FC.SALDOCUOTA) AS SALDOCUOTA FROM FACTURACOBRAR FC WHERE FC.CODVENTA = V.CODVENTA) AS SALDO, " & _
                "TC.NUMTIPOCOMPRO AS NUMTIPOCOMPRO, V.NUMVENTA AS NUMVENTA, V.CODVENTA AS CODVENTA, M.NUMMONEDA AS NUMMONEDA, " & _
                "V.COTIZACION1 AS COTIZACION1 " & _
                "FROM TIPOCOMPROBANTE TC INNER JOIN VENTAS V ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & _
                "INNER JOIN FACTURACOBRAR FC ON V.CODVENTA = FC.CODVENTA INNER JOIN PAGAREFACTURA PF ON FC.CODVENTA = PF.CODVENTA " & _
                "INNER JOIN PAGARECUOTAS PC ON PF.CODPAGARE = PC.CODPAGARE " & _
                "INNER JOIN PAGARE P ON PC.CODPAGARE = P.CODPAGARE INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
                "WHERE (P.CODOPERACION = " & codigo_operacion & ") AND (P.CODEMPRESA = " & codigo_empresa & ")"
        ' The reader keeps the connection open until the caller closes it.
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Returns True when the first and last installment rows of the operation belong to different
    ''' pagarés. For CODPAGARE values 7, 7, 9 it returns True; for 7, 7 or no rows it returns False.
    ''' The query has no ORDER BY, so "first" and "last" follow the order SQL Server returns.
    ''' </summary>
    Public Function PagareTotal(ByVal codigo_operacion As Long, ByVal codigo_empresa As Long) As Boolean
        da = New SqlDataAdapter
        dt = New DataTable("PAGAREFACTURA")
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT PC.CODPAGARE " & _
            "FROM PAGARECUOTAS PC INNER JOIN PAGARE P ON PC.CODPAGARE = P.CODPAGARE " & _
            "WHERE (P.CODOPERACION = " & codigo_operacion & ") AND (P.CODEMPRESA = " & codigo_empresa & ")"
        da = New SqlDataAdapter(sql, cnn)
        Try
            da.Fill(dt)
        Finally
            ser.Cerrar(cnn)
        End Try
        ' AndAlso skips the indexing when the table is empty. The two Item values are compared as
        ' Objects through late binding.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0).Item("CODPAGARE") <> dt.Rows(dt.Rows.Count - 1).Item("CODPAGARE") Then
            Return True
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Returns True when CAJACIERRE has a closure for the cash box and company on fechaMovimiento.
    ''' The date travels as a parameter and is CAST to DATETIME on the server. The string must
    ''' therefore be in a format the session's date settings parse, and any time part must match
    ''' exactly.
    ''' </summary>
    Public Function ExisteCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaMovimiento As String, ByVal nivel As Integer) As Boolean
        cnn = New SqlConnection()
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT CC.NUMCIERRE " & _
           "FROM CAJACIERRE CC WHERE CC.FECCIERRE = CAST(@FECHAMOVIMIENTO AS DATETIME) " & _
           "AND CC.NUMCAJA = " & numCaja & " " & _
           "AND CC.CODEMPRESA = " & codEmpresa & " "
        cmd = New SqlCommand()
        cmd.Connection = cnn
        cmd.CommandText = sql
        ' AddWithValue sends the String as nvarchar; only the CAST in the query makes it a date.
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
        Try
            dr = cmd.ExecuteReader
            ' Only the existence of a row matters; no values are read.
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
        Finally
            ' Runs after the Return value is decided: it closes the reader, then hands the
            ' connection back through ser.Cerrar.
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
