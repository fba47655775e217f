Imports System.Data.SqlClient
Imports System.Globalization


''' <summary>
''' Data-access class for collection receipts on SQL Server. Modificar and EliminarAplicacionRecibo
''' write inside a transaction. Modificar spreads each payment form's balance over pending invoice
''' or promissory-note installments and records the application. EliminarAplicacionRecibo undoes one
''' application. Every other public function only reads, returning either a filled DataSet or a
''' SqlDataReader left open on its connection. The connection, command, reader, adapter, dataset and
''' SQL text live in shared fields that each call reassigns, so two calls on one instance do not
''' keep separate state.
''' </summary>
Public Class Cobranzas
    ''' <summary>
    ''' Its Maximo call supplies the highest existing CODAPLICACION, from which Modificar numbers
    ''' the new application.
    ''' </summary>
    Dim sentfuncion As New Funcion.Funcion
    Dim sentfuncion2 As New Funcion.Cadenas
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Shared SQL text; every method rebuilds it from scratch before use.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Connection shared by all methods. Visual Basic ignores case in identifiers, so Cnn and cnn
    ''' below name this same field.
    ''' </summary>
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Opens connections through Abrir and takes them back through Cerrar. Modificar and the reader
    ''' functions use this instance, while several DataSet functions create their own.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As DateTime
    Dim b As DateTime

    ''' <summary>
    ''' Queries WMI for network adapters with IP enabled. It returns the MacAddress of the first
    ''' adapter that reports one, or an empty string when none does.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Const c As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"

        Dim m As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(c)
        Dim moc As System.Management.ManagementObjectCollection = m.Get()

        ' Adapters are taken in the order WMI enumerates them. An enabled adapter whose MacAddress
        ' is null is skipped and does not end the search.
        For Each mo As System.Management.ManagementObject In moc
            Dim macAddress As String = CStr(mo("MacAddress"))
            If Not macAddress Is Nothing Then
                Return macAddress
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Applies a receipt to pending debits within one transaction named GeneraCobro. Each
    ''' payment-form row's balance in main currency (SaldoFC) is consumed across DetFactura rows in
    ''' order. Every slice lowers the form's COBRANZAS.SALDOCOBRO, writes an affected-debit row,
    ''' lowers the installment balance and adds an APLICACIONRECIBO row under one shared
    ''' CodAplicacion. Returns True after commit; on any error it rolls back, shows a message box
    ''' and returns False. As a side effect, the Importe values in DetFactura are reduced in memory.
    ''' </summary>
    Public Function Modificar(ByVal CodCobranza As Long, ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, _
    ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, _
    ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, _
    ByVal CodCliente As Long, ByVal CodCobrador As Long, _
    ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, _
    ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal) As Boolean

        ' X is the DetFactura index where the next payment form resumes. d is 1 when the previous
        ' form ran out of balance, which makes the next form step back to the last row it touched.
        Dim i, k, d, X, totaformacobros, TotalRetencion, CuotaPagada, CantidadDecimales, CantidadDecimales1, CantidadDecimales2 As Integer
        Dim ImporteMovimiento, TotSaldoMonRecPrinc, SaldoGtoBco, ImporteMonRecPrinc, SaldoMonRecPrinc As Decimal
        Dim CodMoneda, Cuota, CodAfectada2 As Long
        Dim SaldoRecibo, ImporteCuota, CotizacionDebito, CotizacionDia, Cotizacion1, Cotizacion2 As Decimal
        Dim ImporteCobro, Cotizacion1Hoy, Cotizacion2Hoy, Cotizacion1Rec, Cotizacion2Rec As String
        cnn = ser.Abrir
        ' The local cmd and myTrans shadow the shared fields, so the command and transaction
        ' belong to this call while the connection is still the shared one.
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim myTrans As SqlTransaction
        ' The command is bound to this transaction, so every statement below, including the MAX
        ' lookups, sees the uncommitted inserts of earlier iterations.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Dim CodAplicacion As Long
        ' One code serves the whole call. Every APLICACIONRECIBO row inserted here shares it, so
        ' EliminarAplicacionRecibo can later undo all of them by that single value. It is computed
        ' before the Try, so a failure here is not handled by the Catch below.
        CodAplicacion = sentfuncion.Maximo("CODAPLICACION", "APLICACIONRECIBO") + 1


        ' A result of 0 is lifted to 1, so codes start at 1.
        If CodAplicacion = 0 Then
            CodAplicacion = 1
        End If
        Try

            X = 0
            d = 0
            totaformacobros = 0
            TotalRetencion = 0


            'cobranza_formacobro
            If detFormaCobro.Rows.Count > 0 Then
                ' Payment forms are processed in table order, so earlier forms get first claim on
                ' the first DetFactura rows.
                For i = 0 To detFormaCobro.Rows.Count - 1
                    ImporteCobro = CStr(detFormaCobro.Rows(i).Item("importe"))
                    ImporteCobro = ImporteCobro.Replace(".", "")
                    ImporteCobro = ImporteCobro.Replace(",", ".")
                    ' Rate of the payment form's currency to main currency. It divides the
                    ' main-currency slice below, so a zero rate raises an exception and rolls
                    ' everything back.
                    Cotizacion1 = detFormaCobro.Rows(i).Item("cotizacion1")
                    Cotizacion2 = detFormaCobro.Rows(i).Item("cotizacion2")
                    Cotizacion1Hoy = CStr(detFormaCobro.Rows(i).Item("cotizacion1hoy"))
                    Cotizacion2Hoy = CStr(detFormaCobro.Rows(i).Item("cotizacion2hoy"))
                    ' Receipt-currency rates come from the parameters. They are recopied each
                    ' iteration because the copies are normalised in place just below.
                    Cotizacion1Rec = Cotizacion1MR
                    Cotizacion2Rec = Cotizacion2MR
                    ' Decimal places of the payment form's currency, used to round the amount
                    ' taken off SALDOCOBRO.
                    CantidadDecimales1 = detFormaCobro.Rows(i).Item("CantidadDecimales")
                    ' Rate text is turned from dot-grouped, comma-decimal form into a SQL numeric
                    ' literal: "7.150,5" loses the dot and becomes "7150.5". The input must use
                    ' the comma as its decimal separator, since any dot is removed.
                    Cotizacion1Hoy = Cotizacion1Hoy.Replace(".", "")
                    Cotizacion1Hoy = Cotizacion1Hoy.Replace(",", ".")
                    Cotizacion2Hoy = Cotizacion2Hoy.Replace(".", "")
                    Cotizacion2Hoy = Cotizacion2Hoy.Replace(",", ".")

                    Cotizacion1Rec = Cotizacion1Rec.Replace(".", "")
                    Cotizacion1Rec = Cotizacion1Rec.Replace(",", ".")
                    Cotizacion2Rec = Cotizacion2Rec.Replace(".", "")
                    Cotizacion2Rec = Cotizacion2Rec.Replace(",", ".")

                    sql = ""
                    ' With no debit rows nothing is applied, yet the transaction is still
                    ' committed and True returned.
                    If DetFactura.Rows.Count > 0 Then
                        ' Balance of this payment form in main currency, consumed row by row by
                        ' the loop below.
                        TotSaldoMonRecPrinc = detFormaCobro.Rows(i).Item("SaldoFC")
                        CantidadDecimales2 = detFormaCobro.Rows(i).Item("DecimalMonedaPrincipal")
                        ' After a form ran dry (d = 1), X points one past the last row it touched.
                        ' Stepping back lets this form finish a row that was only partly paid. A
                        ' row that was fully paid is skipped anyway, because its in-memory Importe
                        ' has dropped to 0.
                        If d <> 0 Then
                            If X > 0 Then
                                X = X - 1
                            End If
                        End If
                        ' When X equals the number of debit rows there is nothing left to apply,
                        ' and the remaining payment forms are skipped.
                        If X = DetFactura.Rows.Count Then
                            Exit For
                        Else
                            ' X follows k so that, if this form's balance runs out, the next form
                            ' knows where to resume.
                            For k = X To DetFactura.Rows.Count - 1
                                X = k
                                ' A positive balance processes the row. Otherwise the Else branch
                                ' sets d and stops this form.
                                If TotSaldoMonRecPrinc > 0 Then

                                    ' Cleared as soon as this form reaches a row with balance
                                    ' left, so d is 1 only when the loop stops on an exhausted
                                    ' balance.
                                    d = 0
                                    CodMoneda = DetFactura.Rows(k).Item("CODMONEDA")
                                    ' Rate of the debit's currency to main currency. It converts
                                    ' the installment up and the applied slice back down.
                                    CotizacionDebito = DetFactura.Rows(k).Item("COTIZACIONDEBITO")
                                    ' Remaining amount of the installment in debit currency, as
                                    ' carried in the table. This method lowers it after each
                                    ' application.
                                    ImporteCuota = DetFactura.Rows(k).Item("Importe")
                                    SaldoMonRecPrinc = DetFactura.Rows(k).Item("SALDOMONEDAPRINCIPAL")
                                    Cuota = DetFactura.Rows(k).Item("CUOTA")
                                    CotizacionDia = DetFactura.Rows(k).Item("CotizacionDia")
                                    CantidadDecimales = DetFactura.Rows(k).Item("CantidadDecimales")
                                    ' Rows with an Importe of 0 or less, such as ones already
                                    ' fully paid, are passed over without any writes.
                                    If ImporteCuota > 0 Then
                                        ImporteMonRecPrinc = ImporteCuota
                                        ' Installment in main currency, rounded to the debit
                                        ' currency's decimals: Importe 100 at rate 7000 with 0
                                        ' decimals gives 700000. Math.Round uses banker's rounding
                                        ' here, so a midpoint goes to the even neighbour.
                                        ImporteMonRecPrinc = Math.Round(ImporteMonRecPrinc * CotizacionDebito, CantidadDecimales)
                                        ' If the balance is smaller than the installment, the
                                        ' whole remaining balance goes to this row, which stays
                                        ' partly paid. The form's balance becomes 0, so the next
                                        ' iteration stops.
                                        If ImporteMonRecPrinc > TotSaldoMonRecPrinc Then
                                            ImporteMonRecPrinc = TotSaldoMonRecPrinc
                                            TotSaldoMonRecPrinc = 0
                                        ElseIf ImporteMonRecPrinc <= TotSaldoMonRecPrinc Then
                                            TotSaldoMonRecPrinc = TotSaldoMonRecPrinc - ImporteMonRecPrinc
                                            CuotaPagada = 1
                                        End If
                                        SaldoGtoBco = ImporteMonRecPrinc
                                        ' Slice in the payment form's currency, rounded to that
                                        ' currency's decimals: 700000 at a form rate of 7000 gives
                                        ' 100. This amount is taken off SALDOCOBRO and stored as
                                        ' IMPMONCOBRO.
                                        ImporteMovimiento = Math.Round(ImporteMonRecPrinc / Cotizacion1, CantidadDecimales1)
                                        ' Slice converted back into debit currency, and both
                                        ' variables get the same value. SaldoRecibo lowers the
                                        ' installment balance; ImporteMonRecPrinc becomes the
                                        ' IMPORTE of the affected-debit row.
                                        SaldoRecibo = Math.Round(ImporteMonRecPrinc / CotizacionDebito, CantidadDecimales)
                                        ImporteMonRecPrinc = Math.Round(ImporteMonRecPrinc / CotizacionDebito, CantidadDecimales)
                                        ' For a fully paid installment, the round trip through
                                        ' main currency can overshoot it. With Importe 1, rate 0.6
                                        ' and 0 decimals, 1×0.6 rounds to 1 and 1/0.6 rounds to 2.
                                        ' Both amounts are then clamped back to 1, so no more than
                                        ' the installment's remaining amount is taken off.
                                        If CuotaPagada = 1 Then
                                            If ImporteCuota < SaldoRecibo Then
                                                SaldoRecibo = ImporteCuota
                                                ImporteMonRecPrinc = ImporteCuota
                                            End If
                                        End If
                                        ' CStr follows the current culture. The replacements below
                                        ' expect a comma decimal separator and produce literals
                                        ' such as "100.5" for the SQL text.
                                        Dim StringSaldo As String = CStr(ImporteMonRecPrinc)
                                        Dim StringSaldoMonCobro As String = CStr(SaldoRecibo)
                                        Dim StringSaldoMR As String = CStr(ImporteMovimiento)
                                        StringSaldo = StringSaldo.Replace(".", "")
                                        StringSaldo = StringSaldo.Replace(",", ".")
                                        StringSaldoMonCobro = StringSaldoMonCobro.Replace(".", "")
                                        StringSaldoMonCobro = StringSaldoMonCobro.Replace(",", ".")
                                        StringSaldoMR = StringSaldoMR.Replace(".", "")
                                        StringSaldoMR = StringSaldoMR.Replace(",", ".")
                                        sql = ""
                                        ' Lowers the open balance of the matching COBRANZAS row by
                                        ' the slice in that form's currency. The row is chosen by
                                        ' cobranza, company, payment-form currency and payment
                                        ' type.
                                        sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO - " & StringSaldoMR & " " & _
                                        "WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = " & detFormaCobro.Rows(i).Item("CodMoneda") & _
                                        " and CODFORCOBRO = " & detFormaCobro.Rows(i).Item("CodTipoCobro") & _
                                        " AND CODEMPRESA = " & CodEmpresa & ""

                                        cmd.CommandText = sql
                                        cmd.ExecuteNonQuery()

                                        'M O D I F I C A R  F A C T U R A S  P A G A D A S
                                        If DetFactura.Rows(k).Item("CodPagare") = 0 Then
                                            sql = ""
                                            ' The next CODAFECTADA is MAX + 1, read through the
                                            ' transaction so that rows inserted earlier in this
                                            ' call count.
                                            sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                            cmd.CommandText = sql
                                            dr = cmd.ExecuteReader
                                            ' On an empty table MAX returns DBNull, the addition
                                            ' throws and the empty Catch swallows it. While
                                            ' CodAfectada2 is still 0, the Finally then starts
                                            ' numbering at 1.
                                            Try
                                                dr.Read()
                                                CodAfectada2 = dr.Item("MAXAFECTADA") + 1
                                            Catch
                                            Finally
                                                ' The reader must be closed before the command runs
                                                ' another statement on this connection. Closing it
                                                ' in Finally means even a failed read reaches it.
                                                dr.Close()
                                                If CodAfectada2 = 0 Then
                                                    CodAfectada2 = 1
                                                End If
                                            End Try
                                            sql = ""
                                            ' Links the cobranza to the sale installment, storing
                                            ' the slice in debit currency. FECGRA takes the
                                            ' server's clock.
                                            sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, " & _
                                            "CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada2 & ", " & CodCobranza & ", " & DetFactura.Rows(k).Item("Codventa") & ", " & DetFactura.Rows(k).Item("Cuota") & _
                                            ", " & detFormaCobro.Rows(i).Item("CodMoneda") & _
                                            ", " & "" & detFormaCobro.Rows(i).Item("CodTipoCobro") & ", " & StringSaldo & ", " & CodUsuario & _
                                            ", " & CodEmpresa & ", Getdate())"

                                            cmd.CommandText = sql
                                            cmd.ExecuteNonQuery()
                                            sql = ""
                                            ' Lowers the installment's balance by the slice in
                                            ' debit currency.
                                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA" & "- " & StringSaldoMonCobro & " " & _
                                            "WHERE CODVENTA = " & DetFactura.Rows(k).Item("Codventa") & " AND CODNUMEROCUOTA = " & DetFactura.Rows(k).Item("Cuota") & ""
                                            cmd.CommandText = sql
                                            cmd.ExecuteNonQuery()
                                            sql = ""
                                            ' CodAplicacion groups this call's rows, CODAFECTADA
                                            ' points at the row just inserted and TIPOAFECTADO
                                            ' holds CodPagare. IMPMONCOBRO holds the slice in
                                            ' payment-form currency, the amount the delete routine
                                            ' adds back to SALDOCOBRO. Today's rates go in as
                                            ' literals; the receipt rates and the date go in as
                                            ' parameters.
                                            sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, " & _
                                            "COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & _
                                            CodAplicacion & ", " & CodAfectada2 & "," & CodCobranza & ", " & _
                                            detFormaCobro.Rows(i).Item("CodMoneda") & ", " & detFormaCobro.Rows(i).Item("CodTipoCobro") & ", @FECHACOBRO, " & _
                                            DetFactura.Rows(k).Item("CodPagare") & ", " & "" & Cotizacion1Hoy & ", " & Cotizacion2Hoy & ", " & CodUsuario & ", " & CodEmpresa & _
                                            ",  @COTIZACION1REC, @COTIZACION2REC, " & DetFactura.Rows(k).Item("Codventa") & ", " & DetFactura.Rows(k).Item("Cuota") & _
                                            ", " & StringSaldoMR & ")"

                                            cmd.CommandText = sql
                                            ' Parameters are cleared before and after, because the
                                            ' same command later runs statements that declare
                                            ' none. A FechaCobro of Nothing is sent as an empty
                                            ' string.
                                            cmd.Parameters.Clear()
                                            cmd.Parameters.AddWithValue("@FECHACOBRO", If(FechaCobro, ""))
                                            cmd.Parameters.AddWithValue("@COTIZACION1REC", Cotizacion1Rec)
                                            cmd.Parameters.AddWithValue("@COTIZACION2REC", Cotizacion2Rec)
                                            cmd.ExecuteNonQuery()
                                            cmd.Parameters.Clear()
                                            ' The in-memory Importe is lowered as well. A later
                                            ' payment form that steps back to this row then
                                            ' applies only what is still owed, and a fully paid
                                            ' row reaches 0 and is skipped.
                                            DetFactura.Rows(k).Item("Importe") = DetFactura.Rows(k).Item("Importe") - SaldoRecibo
                                        Else 'si existe pagare
                                            sql = ""
                                            ' Same numbering pattern on FACTURAAFECTADA2, whose
                                            ' codes run independently of FACTURAAFECTADA. An empty
                                            ' table falls back to 1 in the same way.
                                            sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                            cmd.CommandText = sql
                                            dr = cmd.ExecuteReader
                                            Try
                                                dr.Read()
                                                CodAfectada2 = dr.Item("MAXAFECTADA") + 1
                                            Catch
                                            Finally
                                                dr.Close()
                                                If CodAfectada2 = 0 Then
                                                    CodAfectada2 = 1
                                                End If
                                            End Try
                                            sql = ""
                                            ' Promissory-note counterpart of the invoice link,
                                            ' keyed by note and installment number.
                                            sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, " & _
                                            "CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(" & CodAfectada2 & ", " & CodCobranza & ", " & DetFactura.Rows(k).Item("CodPagare") & ", " & DetFactura.Rows(k).Item("Cuota") & _
                                            ", " & detFormaCobro.Rows(i).Item("CodMoneda") & _
                                            ", " & "" & detFormaCobro.Rows(i).Item("CodTipoCobro") & ", " & StringSaldo & ", " & CodUsuario & _
                                            ", " & CodEmpresa & ", Getdate())"
                                            cmd.CommandText = sql
                                            cmd.ExecuteNonQuery()
                                            sql = ""
                                            ' The installment balance and the note's overall
                                            ' SALDOPAGARE both drop by the same slice, so the
                                            ' header moves together with its installment.
                                            sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO" & "- " & StringSaldoMonCobro & " " & _
                                            "WHERE CODPAGARE = " & DetFactura.Rows(k).Item("CodPagare") & " AND NUMEROCUOTA = " & DetFactura.Rows(k).Item("Cuota") & ""
                                            cmd.CommandText = sql
                                            cmd.ExecuteNonQuery()
                                            sql = ""
                                            sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE" & "- " & StringSaldoMonCobro & " " & _
                                            "WHERE CODPAGARE = " & DetFactura.Rows(k).Item("CodPagare") & ""
                                            cmd.CommandText = sql
                                            cmd.ExecuteNonQuery()
                                            sql = ""
                                            ' Same application record as the invoice branch. Here
                                            ' CODAFECTADA carries a FACTURAAFECTADA2 code,
                                            ' TIPOAFECTADO the nonzero CodPagare, and CODVENTA is
                                            ' still filled from the row's Codventa column.
                                            sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, " & _
                                            "COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) VALUES(" & _
                                            CodAplicacion & ", " & CodAfectada2 & ", " & CodCobranza & ",  " & _
                                            detFormaCobro.Rows(i).Item("CodMoneda") & ", " & detFormaCobro.Rows(i).Item("CodTipoCobro") & ", @FECHACOBRO, " & _
                                            DetFactura.Rows(k).Item("CodPagare") & ", " & "" & Cotizacion1Hoy & ", " & Cotizacion2Hoy & ", " & CodUsuario & ", " & CodEmpresa & _
                                            ",  @COTIZACION1REC, @COTIZACION2REC," & DetFactura.Rows(k).Item("Codventa") & ", " & DetFactura.Rows(k).Item("Cuota") & _
                                            ", " & StringSaldoMR & ")"

                                            cmd.CommandText = sql
                                            cmd.Parameters.Clear()
                                            cmd.Parameters.AddWithValue("@FECHACOBRO", If(FechaCobro, ""))
                                            cmd.Parameters.AddWithValue("@COTIZACION1REC", Cotizacion1Rec)
                                            cmd.Parameters.AddWithValue("@COTIZACION2REC", Cotizacion2Rec)
                                            cmd.ExecuteNonQuery()
                                            cmd.Parameters.Clear()
                                            DetFactura.Rows(k).Item("Importe") = DetFactura.Rows(k).Item("Importe") - SaldoRecibo
                                        End If
                                    End If
                                Else
                                    ' Balance exhausted: d becomes 1 and X stays on this
                                    ' unprocessed row, so the next form steps back one.
                                    d = 1
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If


            ' Commit happens once, after every payment form, so a failure anywhere leaves no
            ' partial application.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Rolling back by the name given at BeginTransaction undoes the whole transaction.
            ' Only a SqlException from the rollback is caught. If the transaction has already lost
            ' its connection, the original error is reported below; otherwise the rollback error
            ' is shown and False returned.
            Try
                myTrans.Rollback("GeneraCobro")
            Catch ex2 As SqlException
                If myTrans.Connection Is Nothing Then
                Else
                    MsgBox("Error" & vbNewLine & ex2.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbNewLine & ex.Message)
            Return False
        Finally
            ' Runs after either Return as well; Cnn and cnn are the same field.
            Cnn.Close()
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Undoes one receipt application inside transaction CobranzasEliminar. The application code
    ''' comes from DetFactura's first row, and its APLICACIONRECIBO rows are copied into memory.
    ''' Installment balances are restored from DetFactura rows of that code, the application rows
    ''' are deleted, then each copied row's affected-debit record is removed and its IMPMONCOBRO
    ''' added back to COBRANZAS.SALDOCOBRO. Returns True after commit, or shows the error and
    ''' returns False. An empty DetFactura fails on the first row access and is rolled back.
    ''' </summary>
    Public Function EliminarAplicacionRecibo(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable, ByVal CodEmpresa As Long) As Boolean

        ' This local instance shadows the field of the same name, so this connection is opened and
        ' closed through it.
        Dim ser As New BD.ABD
        Cnn = ser.Abrir
        Dim cmd As SqlCommand = Cnn.CreateCommand
        ' The transaction goes into the shared field, not a local variable.
        myTrans = Cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CobranzasEliminar")
        cmd.Connection = Cnn
        cmd.Transaction = myTrans
        Dim CodAplicada, CodigoAfectada, TipoAfectado As Long
        Dim PrimaryKeyColumn As DataColumn
        Dim PrimaryKeyColumn1 As DataColumn
        Dim PrimaryKeyColumn2 As DataColumn
        Dim PrimaryKeyColumn3 As DataColumn
        Dim PrimaryKeyColumn4 As DataColumn
        Dim PrimaryKeyColumn5 As DataColumn
        Dim PrimaryKeyColumn6 As DataColumn
        Dim PrimaryKeyColumn7 As DataColumn
        Dim PrimaryKeyColumn8 As DataColumn
        Dim tableDetaAplicada As DataTable
        Dim CodigoAplicada, idx As Integer
        ' Insertamos filas en la tabla  
        Dim myNewRowR As DataRow
        Dim impo As Decimal
        Dim ImporteF, ImporteMovimiento As String
        Try

            CodAplicada = DetFactura.Rows(0).Item("CodAplicada")
            sql = ""
            sql = "select * from APLICACIONRECIBO where CODAPLICACION = " & CodAplicada & ""
            cmd.CommandText = sql
            ' All rows are read into memory and the reader is closed before any update, because
            ' the command cannot run other statements while the reader is open on this connection.
            dr = cmd.ExecuteReader()
            ' The copy is needed because the APLICACIONRECIBO rows are deleted before their
            ' affected records and SALDOCOBRO amounts are processed. Despite the variable names,
            ' no PrimaryKey is set on the table.
            tableDetaAplicada = New DataTable("DetAplicada")
            PrimaryKeyColumn = New DataColumn("CodAplicacion", GetType(System.Int64))
            PrimaryKeyColumn2 = New DataColumn("CodAfectada", GetType(System.Int64))
            PrimaryKeyColumn3 = New DataColumn("Codcobranza", GetType(System.Int64))
            PrimaryKeyColumn6 = New DataColumn("CodMoneda", GetType(System.Int64))
            PrimaryKeyColumn1 = New DataColumn("CodForcobro", GetType(System.Int64))
            PrimaryKeyColumn5 = New DataColumn("TipoAfectado", GetType(System.Int64))
            PrimaryKeyColumn4 = New DataColumn("Codventa", GetType(System.Int64))
            PrimaryKeyColumn7 = New DataColumn("Numcuota", GetType(System.Int64))
            PrimaryKeyColumn8 = New DataColumn("ImporteMonedaCobro", GetType(System.Decimal))
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn2)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn3)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn6)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn1)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn5)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn4)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn7)
            tableDetaAplicada.Columns.Add(PrimaryKeyColumn8)
            While dr.Read
                ' idx is the new row's 1-based position, so idx - 1 addresses the row just added.
                ' Column names are matched regardless of case when no exact match exists, which is
                ' why "CodAPLICACION" finds "CodAplicacion".
                idx = tableDetaAplicada.Rows.Count + 1
                myNewRowR = tableDetaAplicada.NewRow()
                tableDetaAplicada.Rows.Add(myNewRowR)
                tableDetaAplicada.Rows(idx - 1).Item("CodAPLICACION") = dr.Item("CODAPLICACION")
                tableDetaAplicada.Rows(idx - 1).Item("CodAfectada") = dr.Item("Codafectada")
                tableDetaAplicada.Rows(idx - 1).Item("Codcobranza") = dr.Item("Codcobranza")
                tableDetaAplicada.Rows(idx - 1).Item("CodMoneda") = dr.Item("CodMoneda")
                tableDetaAplicada.Rows(idx - 1).Item("CodforCobro") = dr.Item("CodForCobro")
                tableDetaAplicada.Rows(idx - 1).Item("TipoAfectado") = dr.Item("TipoAfectado")
                tableDetaAplicada.Rows(idx - 1).Item("Codventa") = dr.Item("Codventa")
                ' CodNumcuota and ImpMonCobro are stored under the table's own names, Numcuota and
                ' ImporteMonedaCobro.
                tableDetaAplicada.Rows(idx - 1).Item("Numcuota") = dr.Item("CodNumcuota")
                tableDetaAplicada.Rows(idx - 1).Item("ImporteMonedaCobro") = dr.Item("ImpMonCobro")
            End While
            dr.Close()
            If DetFactura.Rows.Count > 0 Then
                For idx = 0 To DetFactura.Rows.Count - 1
                    ' Only DetFactura rows whose Codaplica equals the application code restore
                    ' balances; rows of other applications are left alone.
                    CodigoAplicada = DetFactura.Rows(idx).Item("Codaplica")
                    impo = DetFactura.Rows(idx).Item("Importe")
                    ' Importe becomes a SQL literal through the same comma-to-dot normalisation
                    ' used in Modificar, e.g. "150,25" becomes "150.25".
                    ImporteF = CStr(impo)
                    ImporteF = ImporteF.Replace(".", "")
                    ImporteF = ImporteF.Replace(",", ".")
                    If CodigoAplicada = CodAplicada Then
                        ' CodPagare 0 restores the invoice installment. Otherwise the note
                        ' installment and the note header are both raised by the same amount,
                        ' mirroring Modificar's decrements.
                        If DetFactura.Rows(idx).Item("CodPagare") = 0 Then
                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA" & "+ " & ImporteF & " " & _
                            "WHERE CODVENTA = " & DetFactura.Rows(idx).Item("Codventa") & " AND CODNUMEROCUOTA = " & DetFactura.Rows(idx).Item("Cuota") & ""
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()

                        Else
                            sql = ""
                            sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO" & "+ " & ImporteF & " " & _
                            "WHERE CODPAGARE = " & DetFactura.Rows(idx).Item("CodPagare") & " AND NUMEROCUOTA = " & DetFactura.Rows(idx).Item("Cuota") & ""

                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                            sql = ""
                            sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE" & "+ " & ImporteF & " " & _
                            "WHERE CODPAGARE = " & DetFactura.Rows(idx).Item("CodPagare") & ""

                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Next
            End If
            sql = ""
            ' One statement removes every row of the application; the in-memory copy keeps what
            ' the loop below still needs.
            sql = "DELETE FROM APLICACIONRECIBO WHERE CODAPLICACION = " & CodAplicada & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            If tableDetaAplicada.Rows.Count > 0 Then
                For idx = 0 To tableDetaAplicada.Rows.Count - 1
                    CodigoAfectada = tableDetaAplicada.Rows(idx).Item("Codafectada")
                    TipoAfectado = tableDetaAplicada.Rows(idx).Item("TipoAfectado")
                    ImporteMovimiento = CStr(tableDetaAplicada.Rows(idx).Item("ImporteMonedaCobro"))
                    ImporteMovimiento = ImporteMovimiento.Replace(".", "")
                    ImporteMovimiento = ImporteMovimiento.Replace(",", ".")
                    ' TipoAfectado holds the CodPagare that Modificar wrote: 0 means the code
                    ' belongs to FACTURAAFECTADA, anything else to FACTURAAFECTADA2.
                    If TipoAfectado = 0 Then
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA WHERE CODAFECTADA = " & CodigoAfectada & ""
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    Else
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA2 WHERE CODAFECTADA2 = " & CodigoAfectada & ""
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    End If
                    sql = ""
                    ' Adds the slice back, in that form's currency, to the payment-form row it was
                    ' taken from. The row is identified by the cobranza, currency and form stored
                    ' in the copied row.
                    sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO + " & ImporteMovimiento & " " & _
                    "WHERE CODCOBRANZA = " & tableDetaAplicada.Rows(idx).Item("CodCobranza") & " and MON_CODMONEDA = " & tableDetaAplicada.Rows(idx).Item("CodMoneda") & _
                    " and CODFORCOBRO = " & tableDetaAplicada.Rows(idx).Item("CodForcobro") & " AND CODEMPRESA = " & CodEmpresa & ""
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next

            End If

            ' Commit, rollback and message handling follow the same pattern as Modificar.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("CobranzasEliminar")
            Catch ex2 As SqlException
                If myTrans.Connection Is Nothing Then
                Else
                    MsgBox("Error" & vbNewLine & ex2.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbNewLine & ex.Message)
            Return False
        Finally
            ' Cnn and cnn are one field; it is closed directly and then handed to the local ser.
            Cnn.Close()
            ser.Cerrar(cnn)
        End Try

    End Function


    ''' <summary>
    ''' Lists distinct cobranza codes of the company whose TIPCOBRO lies between the two bounds,
    ''' both inclusive. Grouping collapses the several payment-form rows of a cobranza into one. A
    ''' bound of Nothing is sent as an empty string.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal empcodigo As Long, ByVal TIPOCOBRO1 As String, ByVal TIPOCOBRO2 As String) As DataSet
        Dim clases As New BD.ABD
        Cnn = clases.Abrir
        sql = ""
        sql = "SELECT C.CODCOBRANZA FROM COBRANZAS C WHERE C.CODEMPRESA = " & empcodigo & " AND C.TIPCOBRO BETWEEN @TIPOCOBRO1 AND @TIPOCOBRO2 GROUP BY C.CODCOBRANZA"
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@TIPOCOBRO1", If(TIPOCOBRO1, ""))
        da.SelectCommand.Parameters.AddWithValue("@TIPOCOBRO2", If(TIPOCOBRO2, ""))
        ds = New DataSet
        da.Fill(ds)
        clases.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Builds one header row per cobranza from its payment-form rows. Identifying columns are taken
    ''' with MAX since they repeat on every row. Amounts are summed in main currency (IMPORTECOBRO ×
    ''' COTIZACION1) and in receipt currency (also divided by COTIZACION1MR). Forms of 100 at rate
    ''' 7000 and 50000 at rate 1, with a receipt rate of 1, give 750000. Descriptions come from
    ''' company-filtered scalar subqueries and default to an empty string.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal Codigo_de_Busqueda As Long, ByVal EmpCodigo As Long) As DataSet
        Dim clase As New BD.ABD
        Cnn = clase.Abrir
        sql = " "
        ' @EMPRE is declared once in the batch so that every lookup subquery filters by the same
        ' company. Dates use style 103, day/month/year. The NETO1 and MONEDARECIBO1 columns
        ' subtract VUELTOMR from the receipt-currency totals.
        sql = "DECLARE @EMPRE NUMERIC(9) " & vbNewLine & _
        "SET @EMPRE = " & EmpCodigo & vbNewLine & _
        " " & vbNewLine & _
        "SELECT max(CO.CODCOBRANZA) as CODCOBRANZA, MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, SUM(CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, " & vbNewLine & _
        "MAX(CO.TOTALDESCUENTO) AS TOTALDESCUENTO,  MAX(CONVERT(VARCHAR(10),CO.FECHACOBRO,103)) AS FECHACOBRO, MAX(CO.CODSUCURSAL) AS CODSUCURSAL," & vbNewLine & _
        "MAX(CO.CODMONEDA) AS CODMONEDA, MAX(CO.CODCLIENTE) AS CODCLIENTE, " & vbNewLine & _
        "MAX(CO.CODCOMPROBANTE) AS CODCOMPROBANTE, MAX(CO.CODFORCOBRO) AS CODFORCOBRO, " & vbNewLine & _
        "ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTEMONEDARECIBO,ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTERECIBONETO, ISNULL(MAX(CO.SALDORECIBO),0) AS SALDOMONEDARECIBO, " & vbNewLine & _
        "MAX(CO.CODCOBRADOR) AS CODCOBRADOR, MAX(CO.CODUSUARIO)AS CODUSUARIO, MAX(CO.CODEMPRESA) AS CODEMPRESA, SUM(CO.SALDOCOBRO) AS SALDOCOBRO, " & vbNewLine & _
        "MAX(CO.TIPCOBRO) AS TIPCOBRO, MAX(CO.COTIZACION1) AS COTIZACION1, MAX(CO.COTIZACION2) AS COTIZACION2, MAX(CO.COTIZACION1MR) AS COTIZACION1MR, MAX(CO.COTIZACION2MR) AS COTIZACION2MR, " & vbNewLine & _
        "MAX(CO.MONEDARECIBO) AS MONEDARECIBO, SUM(CO.SALDOCOBRO*CO.COTIZACION1) AS SALDOMONEDAPRINCIPAL, " & vbNewLine & _
        "ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS SALDORECIBOMR, " & vbNewLine & _
        "ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS IMPORTEMONEDARECIBO1, " & vbNewLine & _
        "ISNULL(MAX(CO.VUELTOMR),0) AS VUELTOMONEDARECIBO, ISNULL(MAX(CONVERT(VARCHAR(10),CO.FECHAPROCESO,103)),'') AS FECHAPROCESO, " & vbNewLine & _
        "(ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)- ISNULL(MAX(CO.VUELTOMR),0)) AS IMPORTERECIBONETO1, " & vbNewLine & _
        "(ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)-ISNULL(MAX(CO.VUELTOMR),0)) AS SALDOMONEDARECIBO1, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDARECIBO, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDARECIBO, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE," & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, " & vbNewLine & _
        "isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR " & vbNewLine & _
        "FROM COBRANZAS CO " & vbNewLine & _
        "WHERE CO.CODCOBRANZA = " & Codigo_de_Busqueda & " AND CO.CODEMPRESA = @EMPRE " & vbNewLine & _
        "GROUP BY CO.CODCOBRANZA"

        ' DECLARE and SET return no result set, so Fill puts the SELECT's rows in the DataSet's
        ' first table.
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        clase.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Returns one row per payment form of the cobranza, without grouping, with currency, branch,
    ''' voucher type, collector and payment-type descriptions. The reader is returned still open on
    ''' the connection in the shared field. It is created without CommandBehavior.CloseConnection,
    ''' so closing the reader leaves that connection open.
    ''' </summary>
    Public Function Cobranzas_FormaCobro(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        ' Amounts appear in main currency (× COTIZACION1) and in receipt currency (÷
        ' COTIZACION1MR). Null values become 0 and missing descriptions become an empty string.
        sql = "DECLARE @EMPRE NUMERIC(9) " & _
        "SET @EMPRE = " & CodEmpresa & "" & _
        "  SELECT CO.CODCOBRANZA,  RTRIM(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, (CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, " & _
        "ISNULL(CO.TOTALDESCUENTO,0) AS TOTALDESCUENTO, CONVERT(VARCHAR(10),CO.FECHACOBRO,103) AS FECHACOBRO, CO.CODSUCURSAL," & _
        "ISNULL(CO.CODMONEDA,0) AS CODMONEDA, ISNULL(CO.CODCLIENTE,0) AS CODCLIENTE,  ISNULL(IMPORTECOBRO,0) AS IMPORTECOBRO, " & _
        "ISNULL(CO.CODCOMPROBANTE,0) AS CODCOMPROBANTE, ISNULL(CO.CODFORCOBRO,0) AS CODFORCOBRO, " & _
        "ISNULL(CO.CODCOBRADOR,0) AS CODCOBRADOR, ISNULL(CO.CODUSUARIO,0)AS CODUSUARIO, ISNULL(CO.CODEMPRESA,0) AS CODEMPRESA, ISNULL(CO.SALDOCOBRO,0) AS SALDOCOBRO," & _
        "ISNULL(CO.TIPCOBRO,0) AS TIPCOBRO, ISNULL(CO.COTIZACION1,0) AS COTIZACION1, ISNULL(CO.COTIZACION2,0) AS COTIZACION2, " & _
        "ISNULL(CO.COTIZACION1MR,0) AS COTIZACION1MR, ISNULL(CO.COTIZACION2MR,0) AS COTIZACION2MR," & _
        "ISNULL(CO.MONEDARECIBO,0) AS MONEDARECIBO, ISNULL(CO.SALDOCOBRO*CO.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & _
        "ISNULL(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS SALDOMONEDARECIBO," & _
        "ISNULL(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS IMPORTEMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, " & _
        "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
        "isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, " & _
        "isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDAREC FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDAREC, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDAREC FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDAREC, " & _
        " isnull(rtrim(cast((SELECT RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFORCOBRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFORCOBRO " & _
        " FROM COBRANZAS CO WHERE CO.CODCOBRANZA = " & CodCobranza & " AND CO.CODEMPRESA = @EMPRE "

        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function
    ''' <summary>
    ''' Lists FACTURAAFECTADA rows of a cobranza grouped by sale and installment. An installment
    ''' paid from several payment forms shows once, with IMPORTEDEBITO summed in debit currency;
    ''' other columns take MAX within the group. Sale, currency and receipt data come from
    ''' subqueries cast to VARCHAR(40), so rates and codes arrive as text. CODAPLICACION is the
    ''' highest application code recorded for the cobranza. Returns an open reader, as
    ''' Cobranzas_FormaCobro does.
    ''' </summary>
    Public Function Cobranzas_FacturaAfectada(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCOBRANZA = " & CodCobranza & "" & _
        "  SELECT ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA," & _
        " ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA," & _
        " ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA," & _
        " ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE," & _
        "isnull(rtrim(cast((SELECT V.NUMVENTA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO," & _
        "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO," & _
        " isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION" & _
        " FROM FACTURAAFECTADA FA WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & _
        "GROUP BY CODCOBRANZA,  CODVENTA, CODNUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function


    ''' <summary>
    ''' Like Cobranzas_FacturaAfectada, but joined to APLICACIONRECIBO and grouped per application,
    ''' sale and installment, with each group's code exposed as CODAPLICADA. TIPOAFECTADO = 0 is
    ''' needed because APLICACIONRECIBO.CODAFECTADA also holds FACTURAAFECTADA2 codes. Those are
    ''' numbered independently and could match a FACTURAAFECTADA code.
    ''' </summary>
    Public Function ReciboAplicado_Facturas(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        ' The select list has two CODMONEDA columns: the aggregated FA value first, then the
        ' sale's currency as text. A lookup by name on the reader returns the first.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCOBRANZA = " & CodCobranza & "" & _
        "  SELECT ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA," & _
        " ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA," & _
        " ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO," & _
        " ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA," & _
        " ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA," & _
        " ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO, " & _
        "ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE," & _
        "isnull(rtrim(cast((SELECT V.NUMVENTA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & _
        "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDA," & _
        "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO," & _
        " isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION" & _
        " FROM FACTURAAFECTADA FA, APLICACIONRECIBO AP WHERE FA.CODAFECTADA = AP.CODAFECTADA AND AP.TIPOAFECTADO = 0 AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & _
        "GROUP BY AP.CODAPLICACION, FA.CODVENTA, FA.CODNUMEROCUOTA "
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function


    ''' <summary>
    ''' Promissory-note counterpart of ReciboAplicado_Facturas: joins FACTURAAFECTADA2 to
    ''' APLICACIONRECIBO where TIPOAFECTADO is not 0, grouped per application, note and installment.
    ''' CODAFECTADA2 and NUMEROCUOTA are aliased CODAFECTADA and CODNUMEROCUOTA. Apart from
    ''' CODPAGARE and IMPORTEPAGARE, the column names therefore match the invoice version.
    ''' </summary>
    Public Function ReciboAplicado_Pagare(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCOBRANZA = " & CodCobranza & " " & _
        "SELECT ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA," & _
        " ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA," & _
        " ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA," & _
        " ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE," & _
        " ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
        "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & _
        "isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS CODMONEDADEBITO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO," & _
        " isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION" & _
        " FROM FACTURAAFECTADA2 FA, APLICACIONRECIBO AP WHERE FA.CODAFECTADA2 = AP.CODAFECTADA AND AP.TIPOAFECTADO <> 0 AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & _
        "GROUP BY  AP.CODAPLICACION, FA.CODCOBRANZA, FA.CODPAGARE, FA.NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function
    ''' <summary>
    ''' Lists FACTURAAFECTADA2 rows of a cobranza grouped by note and installment, with
    ''' IMPORTEPAGARE summed. It skips the application join but adds note, currency and receipt
    ''' lookups, and returns an open reader.
    ''' </summary>
    Public Function Cobranzas_PagareAfectado(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCOBRANZA = " & CodCobranza & " " & _
        "SELECT ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA," & _
        " ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA," & _
        " ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA," & _
        " ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
        "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & _
        "isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS CODMONEDADEBITO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO," & _
        " isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION" & _
        " FROM FACTURAAFECTADA2 FA WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & _
        "GROUP BY CODCOBRANZA,  CODPAGARE, NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function

    ''' <summary>
    ''' Retention vouchers tied to the cobranza through COBRORETEN, which also supplies the currency
    ''' and payment form each voucher was entered under.
    ''' </summary>
    Public Function DsRecorrerCodigoReten(ByVal codcobranza As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        sql = ""
        sql = "SELECT CRT.CODCOMPRARETEN, CRT.FECHA, CRT.CONCEPTO, CRT.VALORRENTA, CRT.VALORRENTA2, CRT.VALORIVA, CRT.MONTO, CRT.BASE, CRT.IMPORTE, CRT.RESPONSABLE, CRT.RUCCI, CRT.NUMCOMPRARETEN, CR.CODMONEDA, CR.CODFORCOBRO" & _
        " FROM COBRORETENCION CRT, COBRORETEN CR WHERE CRT.CODCOMPRARETEN = CR.CODCOMPRARETEN AND CR.CODCOBRANZA = " & codcobranza & " AND CRT.CODEMPRESA = " & empcodigo & " "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Breakdown of one retention voucher by retention type, with amount and percentage for each.
    ''' </summary>
    Public Function DsRecorrerRetencion(ByVal codcomprareten As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        da = New SqlDataAdapter("SELECT CTR.CODCOMPRARETEN, CTR.CODTIPORETEN, RTRIM(TR.NUMTIPORETEN) AS NUMTIPORETEN, RTRIM(TR.DESTIPORETEN) AS DESTIPORETEN, CTR.IMPORTE, CTR.PORCENTAJE" & _
        " FROM COBROTIPORETEN CTR, TIPORETENCION TR WHERE CTR.CODEMPRESA = " & empcodigo & " AND CTR.CODCOMPRARETEN = " & codcomprareten & " AND CTR.CODTIPORETEN = TR.CODTIPORETEN ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Cheques of the cobranza with bank and currency descriptions. Rows are filtered by company
    ''' and cobranza only, and each carries its own CODMONEDA and CODFORCOBRO.
    ''' </summary>
    Public Function DsCargarCheque(ByVal codcobranza As Long, ByVal codmoneda As Long, ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        da = New SqlDataAdapter("SELECT CH.NUMCHEQUE, CH.CODBANCO, RTRIM(BA.NUMBANCO) AS NUMBANCO, RTRIM(BA.DESBANCO) AS DESBANCO, CH.CODMONEDA, RTRIM(MO.NUMMONEDA) AS NUMMONEDA, RTRIM(MO.DESMONEDA) AS DESMONEDA," & _
        " CH.FECHAVCTO, CH.IMPORTE, CH.COTIZACION1, CH.COTIZACION2, CH.LIBRADOR, CH.CODFORCOBRO" & _
        " FROM CHEQUERECIBIDO CH, BANCO BA, MONEDA MO WHERE CH.CODEMPRESA = " & empcodigo & " AND CH.CODCOBRANZA = " & codcobranza & " AND CH.CODBANCO = BA.CODBANCO AND CH.CODMONEDA = MO.CODMONEDA ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Credit notes of the cobranza with voucher-type descriptions, filtered only by cobranza code.
    ''' </summary>
    Public Function DsCargarNCredito(ByVal codcobranza As Long, ByVal codmoneda As Long, ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        da = New SqlDataAdapter("SELECT NC.NUMNOTACREDITO, NC.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, NC.CODCOBRANZA, NC.CODFORCOBRO, NC.CODMONEDA" & _
        " FROM NOTACREDITO NC, TIPOCOMPROBANTE TC WHERE NC.CODCOBRANZA = " & codcobranza & " AND NC.CODCOMPROBANTE = TC.CODCOMPROBANTE ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Cards of the cobranza with card-type descriptions, filtered only by cobranza code.
    ''' </summary>
    Public Function DsCargarTarjeta(ByVal codcobranza As Long, ByVal codmoneda As Long, ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        da = New SqlDataAdapter("SELECT TA.NUMTARJETA, TA.CODTARJETA, RTRIM(TT.NUMTIPOTARJE) AS NUMTIPOTARJE, RTRIM(TT.DESTARJETA) AS DESTARJETA, TA.CODCOBRANZA, TA.CODFORCOBRO, TA.CODMONEDA" & _
        " FROM TARJETA TA, TIPOTARJETA TT WHERE TA.CODCOBRANZA = " & codcobranza & " AND TA.CODTARJETA = TT.CODTARJETA ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' DEFINIDOS rows of the cobranza with their description, filtered only by cobranza code.
    ''' </summary>
    Public Function DsCargarDefinido(ByVal codcobranza As Long, ByVal codmoneda As Long, ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet
        Dim rec As New BD.ABD
        Cnn = rec.Abrir
        da = New SqlDataAdapter("SELECT RTRIM(D.DESDEFINIDO) AS DESDEFINIDO, D.CODCOBRANZA, D.CODFORCOBRO, D.CODMONEDA" & _
        " FROM DEFINIDOS D WHERE D.CODCOBRANZA = " & codcobranza & " ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        rec.Cerrar(cnn)
        Return ds
    End Function

    'funciones nuevas para la venta
    Public Function Ventas_Debitos(ByVal CodVenta As Long, ByVal CodigoEmpresa As Integer) As DataSet
        ' Summary of one sale: currency, rates and client descriptions, plus aggregates over
        ' FACTURACOBRAR. These are total balance, total amount, the lowest installment number with
        ' a positive balance (0 when all are paid) and the highest installment number. @codventa
        ' receives the code as quoted text, which SQL Server converts to numeric.
        Cnn = ser.Abrir
        sql = ""
        sql = "Declare @empre numeric(5), @codventa numeric(18) Set @empre    = " & CodigoEmpresa & " set @codventa = '" & CodVenta & "' " & _
        " select  v.codventa, v.codcliente, v.codmoneda, v.cotizacion1, v.cotizacion2,V.CODCOMPROBANTE, V.NUMVENTA," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & _
        "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE, " & _
        "isnull((SELECT MAX(FC.CODVENTA) AS DEBITO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS CODDEBITO," & _
        "isnull((SELECT SUM(FC.SALDOCUOTA) AS SALDO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS SALDO," & _
        "isnull((SELECT SUM(FC.IMPORTECUOTA) AS IMPORTE FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS IMPORTE," & _
        "isnull((SELECT MIN(FC.CODNUMEROCUOTA) AS CUOTACONSALDO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE AND FC.SALDOCUOTA > 0),0) AS CUOTACONSALDO," & _
        " isnull((SELECT MAX(FC.CODNUMEROCUOTA) AS CANTIDADCUOTA FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS CANTIDADCUOTA" & _
        " FROM VENTAS V WHERE V.CODVENTA = @CODVENTA AND V.CODEMPRESA = @EMPRE"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Installments of one or more sales. CodVenta is not a code but a SQL condition placed inside
    ''' AND (...), such as "FC.CODVENTA = 12 OR FC.CODVENTA = 15", so the caller decides which sales
    ''' are included. When the sale is missing, rates default to 1 and currency to 0.
    ''' SALDOMONEDAPRINCIPAL is the installment balance times COTIZACION1. Rows come ordered by sale
    ''' code.
    ''' </summary>
    Public Function Ventas_Debitos_Cuotas(ByVal CodVenta As String, ByVal CodigoEmpresa As Integer) As DataSet
        Cnn = ser.Abrir
        sql = ""
        sql = "Declare @empre numeric(5) Set @empre    = " & CodigoEmpresa & " " & _
        " select FC.CODVENTA, FC.CODNUMEROCUOTA, FC.IMPORTECUOTA, FC.SALDOCUOTA, CONVERT(VARCHAR(10),FC.FECHAVCTO,103) AS FECHAVCTO," & _
        " ISNULL((SELECT (V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),0)AS NUMVENTA," & _
        "ISNULL((SELECT (V.FECHAVENTA) AS FECHAVENTA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),'')AS FECHAMOV," & _
        "ISNULL((SELECT (V.COTIZACION1) AS COTIZACION1 FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION1," & _
        "ISNULL((SELECT (V.COTIZACION2) AS COTIZACION1 FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION2," & _
        "ISNULL((SELECT (V.CODMONEDA) AS CODMONEDA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),0)AS CODMONEDA," & _
        "ISNULL((SELECT (V.COTIZACION1*FC.SALDOCUOTA) AS SALDOCUOTAMONEDAPRIN FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1) AS  SALDOMONEDAPRINCIPAL" & _
        " from FACTURACOBRAR FC WHERE FC.CODEMPRESA = @EMPRE  AND (" & CodVenta & ") ORDER BY FC.CODVENTA"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function
    'funciones nuevas para el pagare
    Public Function Pagares(ByVal CodPagare As Long, ByVal CodEmpresa As Long) As DataSet
        ' Header of one promissory note, with dates as day/month/year text and its balance in main
        ' currency (SALDOPAGARE × COTIZACION1). It also gives the lowest installment number with a
        ' positive balance (0 when none) and currency and client descriptions.
        Cnn = ser.Abrir
        sql = ""
        sql = "Declare @empre numeric(9), @codpagare numeric(18) Set @empre    = " & CodEmpresa & " set @codpagare = " & CodPagare & " " & _
        " select P.CODPAGARE, P.CODSUCURSAL, P.CODOPERACION, P.NUMPAGARE, P.CODCLIENTE, P.CODCOMPROBANTE," & _
        "CONVERT(VARCHAR(10),P.FECHAVCTO,103) AS FECHAVCTO,CONVERT(VARCHAR(10),P.FECHAEMISION,103) AS FECHAEMISION," & _
        "P.IMPORTE, P.SALDOPAGARE, P.CODMONEDA, P.COTIZACION1, P.COTIZACION2,ISNULL(P.SALDOPAGARE*P.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & _
        "isnull((SELECT MIN(PC.NUMEROCUOTA) AS CUOTACONSALDO FROM PAGARECUOTAS PC WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE AND PC.SALDO > 0),0) AS CUOTACONSALDO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE P.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & _
        "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE P.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE" & _
        " FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND P.CODPAGARE = @CODPAGARE"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' One installment of a note, selected by note code and installment number, with the note's
    ''' rates (default 1) and currency (default 0). The PAGARECUOTAS rows are not filtered by
    ''' company; only the subqueries are.
    ''' </summary>
    Public Function PAGARE_CUOTAS(ByVal CodPagare As Long, ByVal CodCuota As Long, ByVal CodEmpresa As Long) As DataSet
        Cnn = ser.Abrir
        sql = ""
        sql = "DECLARE @EMPRE NUMERIC(9), @CODPAGARE NUMERIC(18), @CODCUOTA NUMERIC(9) SET @EMPRE = " & CodEmpresa & " SET @CODPAGARE = " & CodPagare & " SET @CODCUOTA = " & CodCuota & "" & _
        "  SELECT PC.CODPAGARE, PC.NUMEROCUOTA, PC.IMPORTE, PC.SALDO, CONVERT(VARCHAR(10),PC.FECVENCIMIENTO,103) AS FECHAVCTO,ISNULL((SELECT (P.COTIZACION1) AS COTIZACION1 FROM PAGARE P" & _
        " WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),1)AS COTIZACION1," & _
        "ISNULL((SELECT (P.COTIZACION2) AS COTIZACION1 FROM PAGARE P WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),1)AS COTIZACION2," & _
        "ISNULL((SELECT (P.CODMONEDA) AS CODMONEDA FROM PAGARE P WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),0)AS CODMONEDA" & _
        " FROM PAGARECUOTAS PC WHERE PC.CODPAGARE = @CODPAGARE AND PC.NUMEROCUOTA = @CODCUOTA"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Open debits of a client in the receipt currency: invoice installments marked 'D' and note
    ''' installments marked 'P', joined with UNION ALL and ordered by due date. Any balance other
    ''' than zero qualifies. The result takes its column names from the first SELECT. For 'P' rows,
    ''' CODVENTA holds the note code, CODNUMEROCUOTA the installment number, NUMVENTA the note
    ''' number and FECHAVENTA the issue date.
    ''' </summary>
    Public Function Debitos_Cliente(ByVal CodCliente As Long, ByVal CodEmpresa As Long, ByVal MonedaRecibo As Long) As SqlDataReader
        Cnn = ser.Abrir
        sql = " "
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCLIENTE  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCLIENTE = " & CodCliente & "" & _
        "  select 'D' as DEBITO, FA.CODVENTA, FA.IMPORTECUOTA, FA.SALDOCUOTA, V.CODMONEDA, V.COTIZACION1, V.COTIZACION2, V.CODCLIENTE," & _
        " V.FECHAVENTA, FA.FECHAVCTO,CONVERT(DATETIME, FA.FECHAVCTO, 103) AS FECHA,FA.CODNUMEROCUOTA, V.NUMVENTA, V.CODCOMPROBANTE," & _
        "CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAEMISION,CONVERT(VARCHAR(10),FA.FECHAVCTO,103) AS FECHAVENCIMIENTO," & _
        "ISNULL(FA.SALDOCUOTA*V.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE" & _
        " FROM FACTURACOBRAR FA, VENTAS V WHERE FA.CODVENTA = V.CODVENTA AND FA.SALDOCUOTA <> 0 AND V.CODMONEDA = " & MonedaRecibo & " AND V.CODCLIENTE = @CODCLIENTE AND V.CODEMPRESA = @EMPRE" & _
        " UNION ALL " & _
        "select 'P' as DEBITO, PC.CODPAGARE, PC.IMPORTE, PC.SALDO, P.CODMONEDA, P.COTIZACION1, P.COTIZACION2, P.CODCLIENTE," & _
        "P.FECHAEMISION, PC.FECVENCIMIENTO, CONVERT(DATETIME, PC.FECVENCIMIENTO, 103) AS FECHA,PC.NUMEROCUOTA, P.NUMPAGARE, P.CODCOMPROBANTE," & _
        "CONVERT(VARCHAR(10),P.FECHAEMISION,103) AS FECHAEMISION,CONVERT(VARCHAR(10),PC.FECVENCIMIENTO,103) AS FECHAVENCIMIENTO," & _
        "ISNULL(PC.SALDO*P.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE" & _
        " FROM PAGARECUOTAS PC, PAGARE P WHERE PC.CODPAGARE = P.CODPAGARE AND PC.SALDO <> 0 AND P.CODCLIENTE = @CODCLIENTE AND P.CODMONEDA = " & MonedaRecibo & " AND P.CODEMPRESA = @EMPRE" & _
        " ORDER BY FECHA"
        ' The reader stays open on the shared connection, as in the other reader functions.
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader()
        Return dr
    End Function
End Class
