' The caller's part, as the accounting program's forms do it: a client owes two installments of a
' sale and one of a pagaré; a receipt of 180.000 is applied to them and then undone.
Module Ejemplo
    ''' <summary>
    ''' One Cobranzas instance is shared by Main and by Saldos, which reads the balances after each
    ''' step.
    ''' </summary>
    Dim cobranzas As New SentCobranzas.Cobranzas

    Sub Main()
        ' The culture is set first because the strings handed to Modificar below, "180.000" and
        ' "16/12/2026", are written the es-PY way: a dot groups the thousands and the day comes
        ' before the month.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        Ejecutar("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (@p0, @p1, @p2, @p3)", 1, 1, "GS", "Guaranies")
        Ejecutar("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE) VALUES (@p0, @p1, @p2, @p3, @p4)", 1, 1, "C1", "Gomez", "Ana")
        Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, NUMVENTA, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, FECHAVENTA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", 1, 1, 1001, 1, 1, 1, 1, "20261201")
        ' @p3 fills both IMPORTECUOTA and SALDOCUOTA, so each installment starts with its whole
        ' 100.000 still owed. The same reuse of @p8 gives the pagaré its full balance below.
        Ejecutar("INSERT INTO FACTURACOBRAR (CODVENTA, CODNUMEROCUOTA, CODEMPRESA, IMPORTECUOTA, SALDOCUOTA, FECHAVCTO) VALUES (@p0, @p1, @p2, @p3, @p3, @p4)", 1, 1, 1, 100000, "20270110")
        Ejecutar("INSERT INTO FACTURACOBRAR (CODVENTA, CODNUMEROCUOTA, CODEMPRESA, IMPORTECUOTA, SALDOCUOTA, FECHAVCTO) VALUES (@p0, @p1, @p2, @p3, @p3, @p4)", 1, 2, 1, 100000, "20270210")
        Ejecutar("INSERT INTO PAGARE (CODPAGARE, CODEMPRESA, NUMPAGARE, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, FECHAEMISION, IMPORTE, SALDOPAGARE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p8)", 7, 1, 501, 1, 1, 1, 1, "20261201", 50000)
        Ejecutar("INSERT INTO PAGARECUOTAS (CODPAGARE, NUMEROCUOTA, IMPORTE, SALDO, FECVENCIMIENTO) VALUES (@p0, @p1, @p2, @p2, @p3)", 7, 1, 50000, "20270115")
        ' @p7 makes IMPORTECOBRO and SALDOCOBRO both 180.000, and @p5 puts 1 in the three currency
        ' codes and the four exchange rates. SALDORECIBO starts at 0.
        Ejecutar("INSERT INTO COBRANZAS (CODCOBRANZA, CODEMPRESA, NUMCOMPROBANTE, CODCLIENTE, CODFORCOBRO, CODMONEDA, MON_CODMONEDA, MONEDARECIBO, FECHACOBRO, IMPORTECOBRO, SALDOCOBRO, SALDORECIBO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p5, @p5, @p6, @p7, @p7, @p8, @p5, @p5, @p5, @p5)", 1, 1, "001-0001", 1, 1, 1, "20261216", 180000, 0)

        ' The client's debts in guaraníes, by due date, become the installments to pay.
        Dim cuotas As New DataTable
        ' Every column is Decimal, so Rows.Add below converts each value the reader gives as it
        ' stores it.
        For Each columna As String In {"CODMONEDA", "COTIZACIONDEBITO", "Importe", "SALDOMONEDAPRINCIPAL", "CUOTA", "CotizacionDia", "CantidadDecimales", "CodPagare", "Codventa"}
            cuotas.Columns.Add(columna, GetType(Decimal))
        Next
        Console.WriteLine("Debts:")
        Dim dr As SqlDataReader = cobranzas.Debitos_Cliente(1, 1, 1)
        While dr.Read()
            Console.WriteLine("  {0} {1} installment {2}, due {3}: {4}", dr("DEBITO"), dr("NUMVENTA"), dr("CODNUMEROCUOTA"), dr("FECHAVENCIMIENTO"), dr("SALDOCUOTA"))
            ' A pagaré row has "P" in DEBITO and its pagaré code in CODVENTA (the tests read
            ' "P|7|1" there). That code therefore goes to CodPagare with Codventa 0, and a sale's
            ' installment goes the other way round. CotizacionDia is 1 and CantidadDecimales 0 for
            ' guaraníes.
            Dim pagare As Boolean = dr("DEBITO") = "P"
            cuotas.Rows.Add(dr("CODMONEDA"), dr("COTIZACION1"), dr("SALDOCUOTA"), dr("SALDOMONEDAPRINCIPAL"), dr("CODNUMEROCUOTA"), 1, 0,
                            If(pagare, dr("CODVENTA"), 0), If(pagare, 0, dr("CODVENTA")))
        End While
        dr.Close()

        ' The receipt's one payment form: 180.000 guaraníes in cash.
        Dim formas As New DataTable
        For Each columna As String In {"importe", "cotizacion1hoy", "cotizacion2hoy"}
            formas.Columns.Add(columna, GetType(String))
        Next
        For Each columna As String In {"cotizacion1", "cotizacion2", "CantidadDecimales", "SaldoFC", "DecimalMonedaPrincipal", "CodMoneda", "CodTipoCobro"}
            formas.Columns.Add(columna, GetType(Decimal))
        Next
        ' The values follow the column order above. First come the three text columns: "180.000"
        ' and two rates of "1". Then come rates 1 and 1, 0 decimals, SaldoFC 180000,
        ' DecimalMonedaPrincipal 0, CodMoneda 1 and CodTipoCobro 1.
        formas.Rows.Add("180.000", "1", "1", 1, 1, 0, 180000, 0, 1, 1)
        ' Applied by due date, as the tests expect, the 180.000 pays installment 1 (100.000, due
        ' 10 January), then the pagaré (50.000, 15 January), then 30.000 of installment 2. Saldos
        ' should then show 0, 70.000 and 0.
        Console.WriteLine("Modificar: {0}", cobranzas.Modificar(1, 1, 1, 1, 1, "001-0001", "1", "16/12/2026", 0, 1, "1", "1", 1, 1,
                                                             formas, cuotas, Nothing, Nothing, Nothing, Nothing, 0, 0))
        Saldos()

        ' The application, as the receipt's form shows it, and its undoing.
        Dim aplicadas As New DataTable
        For Each columna As String In {"CodAplicada", "Codaplica", "Importe", "CodPagare", "Codventa", "Cuota"}
            aplicadas.Columns.Add(columna, GetType(Decimal))
        Next
        Console.WriteLine("Applied:")
        dr = cobranzas.ReciboAplicado_Facturas(1, 1)
        While dr.Read()
            Console.WriteLine("  application {0}: sale {1} installment {2}, {3}", dr("CODAPLICADA"), dr("NUMVENTA"), dr("CODNUMEROCUOTA"), dr("IMPORTEDEBITO"))
            ' CODAPLICADA goes into both CodAplicada and Codaplica. Sale rows carry 0 as CodPagare
            ' and the pagaré rows below carry 0 as Codventa, mirroring the debts table.
            aplicadas.Rows.Add(dr("CODAPLICADA"), dr("CODAPLICADA"), dr("IMPORTEDEBITO"), 0, dr("CODVENTA"), dr("CODNUMEROCUOTA"))
        End While
        dr.Close()
        dr = cobranzas.ReciboAplicado_Pagare(1, 1)
        While dr.Read()
            Console.WriteLine("  application {0}: pagaré {1} installment {2}, {3}", dr("CODAPLICADA"), dr("NUMPAGARE"), dr("CODNUMEROCUOTA"), dr("IMPORTEPAGARE"))
            aplicadas.Rows.Add(dr("CODAPLICADA"), dr("CODAPLICADA"), dr("IMPORTEPAGARE"), dr("CODPAGARE"), 0, dr("CODNUMEROCUOTA"))
        End While
        dr.Close()
        ' After the undo, the tests expect every balance back: 100.000 on each installment and
        ' 50.000 on the pagaré.
        Console.WriteLine("EliminarAplicacionRecibo: {0}", cobranzas.EliminarAplicacionRecibo("1", aplicadas, 1))
        Saldos()
    End Sub

    Sub Ejecutar(ByVal sql As String, ByVal ParamArray valores As Object())
        Dim ser As New SentCobranzas.BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Dim cmd As New SqlCommand(sql, cnn)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, Convert.ToString(valores(i), CultureInfo.InvariantCulture))
        Next
        cmd.ExecuteNonQuery()
        ser.Cerrar(cnn)
    End Sub

    Sub Saldos()
        Dim ds As DataSet = cobranzas.Ventas_Debitos_Cuotas("FC.CODVENTA = 1", 1)
        For Each fila As DataRow In ds.Tables(0).Rows
            Console.WriteLine("  sale {0} installment {1}: balance {2}", fila("NUMVENTA"), fila("CODNUMEROCUOTA"), fila("SALDOCUOTA"))
        Next
        ds = cobranzas.PAGARE_CUOTAS(7, 1, 1)
        ' Rows(0) needs the pagaré installment inserted by Main; with no row here it throws.
        Console.WriteLine("  pagaré 501 installment 1: balance {0}", ds.Tables(0).Rows(0)("SALDO"))
        ds = cobranzas.DsRecorrerDescripcion(1, 1)
        Console.WriteLine("  receipt 001-0001: payment balance {0}, receipt balance {1}", ds.Tables(0).Rows(0)("SALDOCOBRO"), ds.Tables(0).Rows(0)("SALDOMONEDARECIBO"))
    End Sub
End Module
