' Cobranzas against the SQL Server stand-in (stubs/SqlServer), on rows that each test puts in:
' a client with a sale of two installments of 100.000 guaraníes, due in January and February.
Public Class CobranzasTests
    ''' <summary>
    ''' xUnit builds a new instance for each test. The constructor below therefore wipes and refills
    ''' the tables before every test, and a change to fechaCobro lasts a single test.
    ''' </summary>
    ReadOnly cobranzas As New SentCobranzas.Cobranzas
    Dim fechaCobro As String = "16/12/2026"

    Public Sub New()
        ' Both the default and the current thread culture are es-PY, so the "N0" amounts that
        ' Aplicar builds read like "130.000".
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-PY")
        Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim borrar As String = ""
        For Each tabla As String In {"COBRANZAS", "APLICACIONRECIBO", "FACTURAAFECTADA", "FACTURAAFECTADA2", "FACTURACOBRAR", "VENTAS",
                "PAGARE", "PAGARECUOTAS", "MONEDA", "CLIENTES", "TIPOCOMPROBANTE", "SUCURSAL", "COBRADOR", "TIPOFORMACOBRO", "COBRORETENCION",
                "COBRORETEN", "COBROTIPORETEN", "TIPORETENCION", "CHEQUERECIBIDO", "BANCO", "NOTACREDITO", "TARJETA", "TIPOTARJETA", "DEFINIDOS"}
            ' All the deletes go as one batch of statements through a single command.
            borrar &= "DELETE FROM " & tabla & "; "
        Next
        Ejecutar(borrar)
        ' The currency code is stored with a trailing space, yet the assertions expect "GS", so
        ' the readers under test must give it back trimmed. 'IVA ', 'B4 ' and 'Canje ' below are
        ' treated the same way.
        Ejecutar("INSERT INTO MONEDA VALUES (@p0, @p1, @p2, @p3)", 1, 1, "GS ", "Guaranies")
        Ejecutar("INSERT INTO CLIENTES VALUES (@p0, @p1, @p2, @p3, @p4)", 1, 1, "C1", "Gomez", "Ana")
        Ejecutar("INSERT INTO TIPOCOMPROBANTE VALUES (@p0, @p1, @p2, @p3)", 1, 1, "FC", "Factura")
        ' VALUES without a column list depends on the table's column order. @p6 fills two columns
        ' with 1, and "20261201" is the sale date as yyyymmdd text.
        Ejecutar("INSERT INTO VENTAS VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p6, @p7)", 1, 1, 1001, 1, 1, 1, 1, "20261201")
        ' @p0 gives both the sale code and the company 1, and @p2 gives both the amount and the
        ' balance 100000. Installment 1 falls due 10 January 2027 and installment 2 on 10
        ' February.
        Ejecutar("INSERT INTO FACTURACOBRAR VALUES (@p0, @p1, @p0, @p2, @p2, @p3)", 1, 1, 100000, "20270110")
        Ejecutar("INSERT INTO FACTURACOBRAR VALUES (@p0, @p1, @p0, @p2, @p2, @p3)", 1, 2, 100000, "20270210")
    End Sub

    Private Sub Ejecutar(ByVal sql As String, ByVal ParamArray valores As Object())
        Valor(sql, valores)
    End Sub

    ''' <summary>
    ''' ExecuteScalar gives the first column of the first row, or Nothing for a statement with no
    ''' result set, so Ejecutar just discards it.
    ''' </summary>
    Private Function Valor(ByVal sql As String, ByVal ParamArray valores As Object()) As Object
        Dim ser As New SentCobranzas.BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Dim cmd As New SqlCommand(sql, cnn)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, Convert.ToString(valores(i), CultureInfo.InvariantCulture))
        Next
        Valor = cmd.ExecuteScalar()
        ser.Cerrar(cnn)
    End Function

    ''' <summary>
    ''' The Object converts implicitly to Decimal. A NULL result, such as a SUM over no rows, makes
    ''' that conversion throw.
    ''' </summary>
    Private Function Numero(ByVal sql As String) As Decimal
        Return Valor(sql)
    End Function

    Private Function Saldo(ByVal cuota As Integer) As Decimal
        Return Valor("SELECT SALDOCUOTA FROM FACTURACOBRAR WHERE CODVENTA = 1 AND CODNUMEROCUOTA = @p0", cuota)
    End Function

    ' A pagaré (7) of one installment of 50.000, due between the sale's two.
    Private Sub Pagare()
        ' @p1 = 1 serves as company, client, voucher type, currency and both rates, and IMPORTE
        ' and SALDOPAGARE both start at 50000.
        Ejecutar("INSERT INTO PAGARE (CODPAGARE, CODEMPRESA, NUMPAGARE, CODCLIENTE, CODCOMPROBANTE, CODMONEDA, COTIZACION1, COTIZACION2, FECHAEMISION, IMPORTE, SALDOPAGARE) " &
                 "VALUES (@p0, @p1, @p2, @p1, @p1, @p1, @p1, @p1, @p3, @p4, @p4)", 7, 1, 501, "20261201", 50000)
        Ejecutar("INSERT INTO PAGARECUOTAS VALUES (@p0, @p1, @p2, @p2, @p3)", 7, 1, 50000, "20270115")
    End Sub

    ' Receipt 1, in guaraníes, with one payment form (CODFORCOBRO 1, 2, ...) for each amount.
    Private Sub Recibo(ByVal ParamArray importes As Decimal())
        ' Every amount becomes a COBRANZAS row of the same receipt 1. Recibo(60000, 90000) gives
        ' CODFORCOBRO 1 with 60000 and CODFORCOBRO 2 with 90000, each with SALDOCOBRO equal to its
        ' amount and SALDORECIBO 0.
        For i As Integer = 0 To importes.Length - 1
            Ejecutar("INSERT INTO COBRANZAS (CODCOBRANZA, CODEMPRESA, NUMCOMPROBANTE, CODCLIENTE, CODFORCOBRO, CODMONEDA, MON_CODMONEDA, MONEDARECIBO, TIPCOBRO, CODSUCURSAL, CODCOBRADOR, " &
                     "CODCOMPROBANTE, FECHACOBRO, IMPORTECOBRO, SALDOCOBRO, SALDORECIBO, COTIZACION1, COTIZACION1MR) VALUES (@p0, @p0, @p1, @p0, @p2, @p0, @p0, @p0, @p0, @p0, @p0, @p0, @p3, @p4, @p4, @p5, @p0, @p0)",
                     1, "001-0001", i + 1, "20261216", importes(i), 0)
        Next
    End Sub

    ' What the receipt's form does: the client's debts become the installments, the receipt's
    ' forms the payments, and Modificar applies them.
    Private Function Aplicar(ByVal ParamArray importes As Decimal()) As Boolean
        Recibo(importes)
        Dim cuotas As New DataTable
        For Each columna As String In {"CODMONEDA", "COTIZACIONDEBITO", "Importe", "SALDOMONEDAPRINCIPAL", "CUOTA", "CotizacionDia", "CantidadDecimales", "CodPagare", "Codventa"}
            cuotas.Columns.Add(columna, GetType(Decimal))
        Next
        Dim dr As SqlDataReader = cobranzas.Debitos_Cliente(1, 1, 1)
        While dr.Read()
            ' A pagaré's code arrives in CODVENTA, so it is moved to CodPagare with Codventa 0;
            ' sale rows do the opposite.
            Dim pagare As Boolean = dr("DEBITO") = "P"
            cuotas.Rows.Add(dr("CODMONEDA"), dr("COTIZACION1"), dr("SALDOCUOTA"), dr("SALDOMONEDAPRINCIPAL"), dr("CODNUMEROCUOTA"), 1, 0,
                            If(pagare, dr("CODVENTA"), 0), If(pagare, 0, dr("CODVENTA")))
        End While
        dr.Close()
        Dim formas As New DataTable
        For Each columna As String In {"importe", "cotizacion1hoy", "cotizacion2hoy"}
            formas.Columns.Add(columna, GetType(String))
        Next
        For Each columna As String In {"cotizacion1", "cotizacion2", "CantidadDecimales", "SaldoFC", "DecimalMonedaPrincipal", "CodMoneda", "CodTipoCobro"}
            formas.Columns.Add(columna, GetType(Decimal))
        Next
        For i As Integer = 0 To importes.Length - 1
            ' CodTipoCobro i + 1 pairs each payment with the COBRANZAS row that Recibo gave the
            ' same amount. The importe column holds the es-PY text, so 130000 becomes "130.000".
            formas.Rows.Add(importes(i).ToString("N0"), "1", "1", 1, 1, 0, importes(i), 0, 1, i + 1)
        Next
        ' fechaCobro is "16/12/2026" unless the test has set it to Nothing.
        Return cobranzas.Modificar(1, 1, 1, 1, 1, "001-0001", "1", fechaCobro, 0, 1, "1", "1", 1, 1, formas, cuotas, Nothing, Nothing, Nothing, Nothing, 0, 0)
    End Function

    ' What the form does to undo: the applied installments of ReciboAplicado_Facturas and _Pagare.
    Private Function Deshacer() As Boolean
        Dim aplicadas As New DataTable
        For Each columna As String In {"CodAplicada", "Codaplica", "Importe", "CodPagare", "Codventa", "Cuota"}
            aplicadas.Columns.Add(columna, GetType(Decimal))
        Next
        Dim dr As SqlDataReader = cobranzas.ReciboAplicado_Facturas(1, 1)
        While dr.Read()
            aplicadas.Rows.Add(dr("CODAPLICADA"), dr("CODAPLICADA"), dr("IMPORTEDEBITO"), 0, dr("CODVENTA"), dr("CODNUMEROCUOTA"))
        End While
        dr.Close()
        dr = cobranzas.ReciboAplicado_Pagare(1, 1)
        While dr.Read()
            aplicadas.Rows.Add(dr("CODAPLICADA"), dr("CODAPLICADA"), dr("IMPORTEPAGARE"), dr("CODPAGARE"), 0, dr("CODNUMEROCUOTA"))
        End While
        dr.Close()
        Return cobranzas.EliminarAplicacionRecibo("1", aplicadas, 1)
    End Function

    ' The rows of a reader, as "a|b;c|d" with invariant numbers; the reader is closed.
    Private Shared Function Filas(ByVal dr As SqlDataReader, ByVal ParamArray columnas As String()) As String
        Dim lineas As New List(Of String)
        While dr.Read()
            ' With no columns named, the reader's own column names are taken once the first row is
            ' read. A reader with no rows gives an empty string.
            If columnas.Length = 0 Then columnas = Enumerable.Range(0, dr.FieldCount).Select(Function(i) dr.GetName(i)).ToArray()
            ' Invariant formatting keeps the database's scale, so a DECIMAL 100000 with two places
            ' reads "100000.00".
            lineas.Add(String.Join("|", Array.ConvertAll(columnas, Function(c) Convert.ToString(dr(c), CultureInfo.InvariantCulture))))
        End While
        dr.Close()
        Return String.Join(";", lineas)
    End Function

    Private Function Lista(ByVal sql As String) As String
        Dim ser As New SentCobranzas.BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        ' Filas closes the reader before the connection is closed.
        Lista = Filas(New SqlCommand(sql, cnn).ExecuteReader())
        ser.Cerrar(cnn)
    End Function

    <Fact>
    Public Sub Modificar_CubreUnaCuotaYParteDeLaSiguiente()
        ' 130.000 against two installments of 100.000 pays off the first, and the second keeps
        ' 70.000.
        Assert.True(Aplicar(130000))
        Assert.Equal(0D, Saldo(1))
        Assert.Equal(70000D, Saldo(2))
        Assert.Equal(0D, Numero("SELECT SALDOCOBRO FROM COBRANZAS"))
        Assert.Equal("1|100000.00;2|30000.00", Lista("SELECT CODNUMEROCUOTA, IMPORTE FROM FACTURAAFECTADA ORDER BY CODNUMEROCUOTA"))
        ' MIN and MAX of CODAPLICACION both being 1 means one application code for the whole
        ' receipt, summing 130.000.
        Assert.Equal("1|1|130000.00", Lista("SELECT MIN(CODAPLICACION), MAX(CODAPLICACION), SUM(IMPMONCOBRO) FROM APLICACIONRECIBO"))
    End Sub

    <Fact>
    Public Sub Modificar_LaSegundaFormaSigueDondeSeAcaboLaPrimera()
        ' Form 1 (60.000) goes to installment 1. Form 2 pays the other 40.000 of it and then
        ' 50.000 of installment 2, which leaves 50.000 there.
        Assert.True(Aplicar(60000, 90000))
        Assert.Equal(0D, Saldo(1))
        Assert.Equal(50000D, Saldo(2))
        Assert.Equal("1|1|60000.00;1|2|40000.00;2|2|50000.00", Lista("SELECT CODNUMEROCUOTA, CODFORCOBRO, IMPORTE FROM FACTURAAFECTADA ORDER BY CODAFECTADA"))
        ' SUM is needed because Recibo made two COBRANZAS rows, and both must end with nothing
        ' left.
        Assert.Equal(0D, Numero("SELECT SUM(SALDOCOBRO) FROM COBRANZAS"))
    End Sub

    <Fact>
    Public Sub Modificar_CuotaDePagare()
        Pagare()
        ' With the pagaré due 15 January, between the sale's installments, 170.000 pays 100.000,
        ' then 50.000 on the pagaré, then 20.000 of installment 2, which keeps 80.000.
        Assert.True(Aplicar(170000))
        Assert.Equal(0D, Saldo(1))
        Assert.Equal(0D, Numero("SELECT SALDO FROM PAGARECUOTAS"))
        Assert.Equal(0D, Numero("SELECT SALDOPAGARE FROM PAGARE"))
        Assert.Equal(80000D, Saldo(2))
        Assert.Equal("7|1|50000.00", Lista("SELECT CODPAGARE, NUMEROCUOTA, IMPORTE FROM FACTURAAFECTADA2"))
        Assert.Equal(7D, Numero("SELECT TIPOAFECTADO FROM APLICACIONRECIBO WHERE CODAFECTADA = 1 AND CODVENTA = 0"))
    End Sub

    <Fact>
    Public Sub Modificar_SinFechaDeCobroAplicaConLaFechaCeroDeSqlServer()
        ' With no collection date, the application still goes through and its date reads back as
        ' 1900-01-01.
        fechaCobro = Nothing
        Assert.True(Aplicar(130000))
        Assert.Equal(0D, Saldo(1))
        Assert.Equal(70000D, Saldo(2))
        Assert.Equal(New DateTime(1900, 1, 1), Valor("SELECT MAX(FECHAAPLICACION) FROM APLICACIONRECIBO"))
    End Sub

    <Fact>
    Public Sub Modificar_SinFormasNoCambiaNada()
        Recibo(50000)
        Dim formas As New DataTable
        Dim cuotas As New DataTable
        ' These are empty tables with no columns and no rows. Modificar still returns True and
        ' touches no balance and creates no application.
        Assert.True(cobranzas.Modificar(1, 1, 1, 1, 1, "001-0001", "1", "16/12/2026", 0, 1, "1", "1", 1, 1, formas, cuotas, Nothing, Nothing, Nothing, Nothing, 0, 0))
        Assert.Equal(100000D, Saldo(1))
        Assert.Equal(50000D, Numero("SELECT SALDOCOBRO FROM COBRANZAS"))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM APLICACIONRECIBO"))
    End Sub

    <Fact>
    Public Sub EliminarAplicacionRecibo_DevuelveLosSaldos()
        Pagare()
        ' An application numbered 5 already exists, so the new one must be 6, one past the
        ' highest. The undo then has to remove 6 alone and leave 5.
        Ejecutar("INSERT INTO APLICACIONRECIBO (CODAPLICACION, CODAFECTADA, TIPOAFECTADO) VALUES (5, 9, 0)")
        ' 160.000 covers installment 1, the pagaré and 10.000 of installment 2, so the undo has
        ' both sale and pagaré rows to restore.
        Assert.True(Aplicar(60000, 100000))
        Assert.Equal(6D, Numero("SELECT MAX(CODAPLICACION) FROM APLICACIONRECIBO"))
        Assert.True(Deshacer())
        Assert.Equal(100000D, Saldo(1))
        Assert.Equal(100000D, Saldo(2))
        Assert.Equal(50000D, Numero("SELECT SALDO FROM PAGARECUOTAS"))
        Assert.Equal(50000D, Numero("SELECT SALDOPAGARE FROM PAGARE"))
        Assert.Equal("5", Lista("SELECT CODAPLICACION FROM APLICACIONRECIBO"))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM FACTURAAFECTADA") + Valor("SELECT COUNT(*) FROM FACTURAAFECTADA2"))
        ' After the undo, each form's SALDOCOBRO is its full amount again.
        Assert.Equal("1|60000.00|0.00;2|100000.00|0.00", Lista("SELECT CODFORCOBRO, SALDOCOBRO, SALDORECIBO FROM COBRANZAS ORDER BY CODFORCOBRO"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_RecibosEnElRangoDeTipos()
        Recibo(50000)
        ' Receipt 2 has TIPCOBRO 3, outside the range "1" to "2", while Recibo gives receipt 1
        ' TIPCOBRO 1, so only receipt 1 comes back.
        Ejecutar("INSERT INTO COBRANZAS (CODCOBRANZA, CODEMPRESA, TIPCOBRO) VALUES (2, 1, 3)")
        Dim ds As DataSet = cobranzas.DsRecorrerCodigo(1, "1", "2")
        Assert.Equal(1D, Assert.Single(ds.Tables(0).Rows)("CODCOBRANZA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_CabeceraConNombres()
        Recibo(60000, 90000)
        Ejecutar("INSERT INTO SUCURSAL VALUES (1, 1, 'S1', 'Central')")
        Ejecutar("INSERT INTO COBRADOR VALUES (1, 1, 'CB1', 'Perez')")
        Dim fila As DataRow = Assert.Single(cobranzas.DsRecorrerDescripcion(1, 1).Tables(0).Rows)
        ' Decimal.Truncate drops the scale, so 60.000 plus 90.000 reads "150000". The client's
        ' name is built as APELLIDO, a comma and NOMBRE.
        Assert.Equal("150000|150000|16/12/2026|C1|Gomez, Ana|Central|Factura|Perez|GS|Guaranies", String.Join("|", Array.ConvertAll(
            {"IMPORTECOBROMONEDAPRINCIPAL", "SALDOMONEDAPRINCIPAL", "FECHACOBRO", "NUMCLIENTE", "NOMBRECLIENTE", "DESSUCURSAL", "DESCOMPROBANTE", "DESCOBRADOR", "NUMMONEDARECIBO", "DESMONEDARECIBO"},
            Function(c) Convert.ToString(If(TypeOf fila(c) Is Decimal, Decimal.Truncate(fila(c)), fila(c)), CultureInfo.InvariantCulture))))
    End Sub

    <Fact>
    Public Sub Cobranzas_FormaCobro_FormasDelRecibo()
        Recibo(60000, 90000)
        Ejecutar("INSERT INTO TIPOFORMACOBRO VALUES (1, 1, 'EF', 'Efectivo'), (2, 1, 'CH', 'Cheque')")
        ' The two forms come back in CODFORCOBRO order, each with its TIPOFORMACOBRO description
        ' and the currency's code.
        Assert.Equal("1|60000.00|Efectivo|GS;2|90000.00|Cheque|GS", Filas(cobranzas.Cobranzas_FormaCobro(1, 1), "CODFORCOBRO", "IMPORTECOBRO", "DESFORCOBRO", "NUMMONEDA"))
    End Sub

    <Fact>
    Public Sub Cobranzas_FacturaAfectada_FacturasDelRecibo()
        Aplicar(130000)
        Assert.Equal("1|1|100000.00|1001|Factura|1;1|2|30000.00|1001|Factura|1",
                     Filas(cobranzas.Cobranzas_FacturaAfectada(1, 1), "CODVENTA", "CODNUMEROCUOTA", "IMPORTEDEBITO", "NUMVENTA", "DESCOMPROBANTE", "CODAPLICACION"))
    End Sub

    <Fact>
    Public Sub Cobranzas_PagareAfectado_PagaresDelRecibo()
        Pagare()
        Aplicar(170000)
        Assert.Equal("7|1|50000.00|501|Guaranies", Filas(cobranzas.Cobranzas_PagareAfectado(1, 1), "CODPAGARE", "CODNUMEROCUOTA", "IMPORTEPAGARE", "NUMPAGARE", "DESMONEDADEB"))
    End Sub

    <Fact>
    Public Sub ReciboAplicado_Facturas_ConSuAplicacion()
        Aplicar(130000)
        Assert.Equal("1|1|100000.00;1|2|30000.00", Filas(cobranzas.ReciboAplicado_Facturas(1, 1), "CODAPLICADA", "CODNUMEROCUOTA", "IMPORTEDEBITO"))
    End Sub

    <Fact>
    Public Sub ReciboAplicado_Pagare_ConSuAplicacion()
        Pagare()
        Aplicar(170000)
        ' The pagaré's application also carries code 1, the only one this receipt made.
        Assert.Equal("1|7|1|50000.00", Filas(cobranzas.ReciboAplicado_Pagare(1, 1), "CODAPLICADA", "CODPAGARE", "CODNUMEROCUOTA", "IMPORTEPAGARE"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoReten_ComprobantesDelRecibo()
        Ejecutar("INSERT INTO COBRORETENCION (CODCOMPRARETEN, CODEMPRESA, NUMCOMPRARETEN, IMPORTE) VALUES (5, 1, '001-5', 1000)")
        ' Of these two rows only one is expected back, with CODFORCOBRO 3.
        Ejecutar("INSERT INTO COBRORETEN VALUES (5, 1, 1, 3), (6, 2, 1, 3)")
        Dim fila As DataRow = Assert.Single(cobranzas.DsRecorrerCodigoReten(1, 1).Tables(0).Rows)
        Assert.Equal("001-5|1000.00|3", fila("NUMCOMPRARETEN") & "|" & Convert.ToString(fila("IMPORTE"), CultureInfo.InvariantCulture) & "|" & fila("CODFORCOBRO"))
    End Sub

    <Fact>
    Public Sub DsRecorrerRetencion_TiposDelComprobante()
        Ejecutar("INSERT INTO COBROTIPORETEN VALUES (5, 2, 1, 300, 30)")
        Ejecutar("INSERT INTO TIPORETENCION VALUES (2, 'IVA ', 'Retencion IVA ')")
        Dim fila As DataRow = Assert.Single(cobranzas.DsRecorrerRetencion(5, 1).Tables(0).Rows)
        Assert.Equal("IVA|Retencion IVA|30", fila("NUMTIPORETEN") & "|" & fila("DESTIPORETEN") & "|" & Decimal.Truncate(fila("PORCENTAJE")))
    End Sub

    <Fact>
    Public Sub DsCargarCheque_ConBancoYMoneda()
        Ejecutar("INSERT INTO CHEQUERECIBIDO (NUMCHEQUE, CODBANCO, CODEMPRESA, CODCOBRANZA, CODFORCOBRO, CODMONEDA, IMPORTE) VALUES ('123', 4, 1, 1, 2, 1, 90000)")
        Ejecutar("INSERT INTO BANCO VALUES (4, 'B4 ', 'Banco Cuatro')")
        Dim fila As DataRow = Assert.Single(cobranzas.DsCargarCheque(1, 1, 2, 1).Tables(0).Rows)
        Assert.Equal("123|B4|Banco Cuatro|GS", fila("NUMCHEQUE") & "|" & fila("NUMBANCO") & "|" & fila("DESBANCO") & "|" & fila("NUMMONEDA"))
    End Sub

    <Fact>
    Public Sub DsCargarNCredito_ConSuComprobante()
        ' NC-2 differs from NC-1 in its third column and must be left out.
        Ejecutar("INSERT INTO NOTACREDITO VALUES ('NC-1', 1, 1, 3, 1), ('NC-2', 1, 2, 3, 1)")
        Dim fila As DataRow = Assert.Single(cobranzas.DsCargarNCredito(1, 1, 3, 1).Tables(0).Rows)
        Assert.Equal("NC-1|FC|Factura", fila("NUMNOTACREDITO") & "|" & fila("NUMTIPOCOMPRO") & "|" & fila("DESCOMPROBANTE"))
    End Sub

    <Fact>
    Public Sub DsCargarTarjeta_ConSuTipo()
        Ejecutar("INSERT INTO TARJETA VALUES ('4111', 3, 1, 4, 1)")
        Ejecutar("INSERT INTO TIPOTARJETA VALUES (3, 'VI', 'Visa')")
        Dim fila As DataRow = Assert.Single(cobranzas.DsCargarTarjeta(1, 1, 4, 1).Tables(0).Rows)
        Assert.Equal("4111|VI|Visa", fila("NUMTARJETA") & "|" & fila("NUMTIPOTARJE") & "|" & fila("DESTARJETA"))
    End Sub

    <Fact>
    Public Sub DsCargarDefinido_OtrosPagos()
        Ejecutar("INSERT INTO DEFINIDOS VALUES ('Canje ', 1, 5, 1)")
        Assert.Equal("Canje", Assert.Single(cobranzas.DsCargarDefinido(1, 1, 5, 1).Tables(0).Rows)("DESDEFINIDO"))
    End Sub

    <Fact>
    Public Sub Ventas_Debitos_SaldoYCuotas()
        ' With installment 1 paid off, the sale owes 100000 of 200000. CUOTACONSALDO is 2, the
        ' first installment still owed, out of a CANTIDADCUOTA of 2.
        Ejecutar("UPDATE FACTURACOBRAR SET SALDOCUOTA = 0 WHERE CODNUMEROCUOTA = 1")
        Dim fila As DataRow = Assert.Single(cobranzas.Ventas_Debitos(1, 1).Tables(0).Rows)
        Assert.Equal("1001|Gomez, Ana|GS|100000|200000|2|2", fila("NUMVENTA") & "|" & fila("NOMBRECLIENTE") & "|" & fila("NUMMONEDA") & "|" & Decimal.Truncate(fila("SALDO")) &
                     "|" & Decimal.Truncate(fila("IMPORTE")) & "|" & fila("CUOTACONSALDO") & "|" & fila("CANTIDADCUOTA"))
    End Sub

    <Fact>
    Public Sub Ventas_Debitos_Cuotas_SegunLaCondicion()
        ' Sale 2's installment must be left out by the condition. The dates come back as
        ' dd/mm/yyyy text and SALDOMONEDAPRINCIPAL with six decimals.
        Ejecutar("INSERT INTO FACTURACOBRAR VALUES (2, 1, 1, 5000, 5000, '20270101')")
        Dim ds As DataSet = cobranzas.Ventas_Debitos_Cuotas("FC.CODVENTA = 1", 1)
        Assert.Equal("1001|1|10/01/2027|100000.000000;1001|2|10/02/2027|100000.000000", String.Join(";", ds.Tables(0).Rows.Cast(Of DataRow).Select(
            Function(f) f("NUMVENTA") & "|" & f("CODNUMEROCUOTA") & "|" & f("FECHAVCTO") & "|" & Convert.ToString(f("SALDOMONEDAPRINCIPAL"), CultureInfo.InvariantCulture))))
    End Sub

    <Fact>
    Public Sub Pagares_SaldoYPrimeraCuotaConSaldo()
        Pagare()
        Dim fila As DataRow = Assert.Single(cobranzas.Pagares(7, 1).Tables(0).Rows)
        ' FECHAEMISION, stored as 20261201, comes back formatted as dd/mm/yyyy.
        Assert.Equal("501|01/12/2026|50000|1|GS|Gomez, Ana", fila("NUMPAGARE") & "|" & fila("FECHAEMISION") & "|" & Decimal.Truncate(fila("SALDOPAGARE")) & "|" &
                     fila("CUOTACONSALDO") & "|" & fila("NUMMONEDA") & "|" & fila("NOMBRECLIENTE"))
    End Sub

    <Fact>
    Public Sub PAGARE_CUOTAS_UnaCuota()
        Pagare()
        Dim fila As DataRow = Assert.Single(cobranzas.PAGARE_CUOTAS(7, 1, 1).Tables(0).Rows)
        Assert.Equal("50000|15/01/2027|1", Decimal.Truncate(fila("SALDO")) & "|" & fila("FECHAVCTO") & "|" & fila("CODMONEDA"))
    End Sub

    <Fact>
    Public Sub Debitos_Cliente_CuotasConSaldoPorVencimiento()
        Pagare()
        ' Installment 3 has no balance left and must not appear. The rest come ordered by due
        ' date, so the pagaré falls between the sale's two installments.
        Ejecutar("INSERT INTO FACTURACOBRAR VALUES (1, 3, 1, 100000, 0, '20270310')")
        Assert.Equal("D|1|1|10/01/2027|100000.00;P|7|1|15/01/2027|50000.00;D|1|2|10/02/2027|100000.00",
                     Filas(cobranzas.Debitos_Cliente(1, 1, 1), "DEBITO", "CODVENTA", "CODNUMEROCUOTA", "FECHAVENCIMIENTO", "SALDOCUOTA"))
        ' With 2 as the third argument no debt matches, and Filas gives an empty string.
        Assert.Equal("", Filas(cobranzas.Debitos_Cliente(1, 1, 2)))
    End Sub
End Class
