' Reads and writes import data in SQL Server: it bulk-loads rows, removes documents that are being
' re-imported, hands out folio and identity numbers, and syncs cancellation flags between two
' databases. The re-import cleanup runs in a set order on one transaction:
' CreateTemporalTableExistingUUIDs, then InsertExistingUUIDsToTemporalTable, then
' DeleteExistingUUIDsOnOriginalTables, then DropTemporalTableExistingUUIDs. All four share the
' session temp table #UUIDExistentes, so they must use the same connection. Physical table names
' are looked up through CLS_MAESTRA instead of being hard-coded. Each method rethrows a new
' Exception whose message is a fixed prefix plus the original message, so the original exception
' type and stack trace are lost.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports System.Data.SqlClient
Imports System.Text

Public Class CLS_ImportationDAL

#Region "Private Properties"

    ''' <summary>
    ''' Used for the CLS_MAESTRA table-name lookups and by the cancellation methods, which open
    ''' their own connections rather than joining a caller's transaction.
    ''' </summary>
    Private ReadOnly _connectionString As String

#End Region

#Region "Constructors"

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub


#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Opens the re-import sequence. The table lives only for this session, so later calls in the
    ''' sequence must use the same transaction and its connection.
    ''' </summary>
    Public Sub CreateTemporalTableExistingUUIDs(ByRef transaction As SqlClient.SqlTransaction)
        Try
            'Create temporal sql table
            Dim query = "CREATE TABLE #UUIDExistentes(NUM_DOC numeric (9, 0), UUID NVARCHAR(50))"
            SqlHelper.ExecuteDatatable(query, transaction)
        Catch ex As Exception
            Throw New Exception($"CreateTemporalTableExistingUUIDs: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every stored document whose UUID matches a row in #UUIDExistentes, along with all
    ''' its child rows, in one SQL batch. It fails if #UUIDExistentes has not been created on this
    ''' session.
    ''' </summary>
    Public Sub DeleteExistingUUIDsOnOriginalTables(ByRef transaction As SqlClient.SqlTransaction)
        Try
            ' Each logical name resolves to the physical table for this connection. Detail tables
            ' come from GetDetailTableName on the same logical name as their header.
            Dim maestraDAL = New CLS_MAESTRA() With {.ConnectionString = _connectionString}
            Dim headerTableName = maestraDAL.GetHeaderTableName("gMaestra")
            Dim headerTableGComprobanteENC = maestraDAL.GetHeaderTableName("gComprobanteENC")
            Dim detailTableGComprobanteDET = maestraDAL.GetDetailTableName("gComprobanteENC")
            Dim headerTableGAccountTerceros = maestraDAL.GetHeaderTableName("ACuentaTerceros")
            Dim headerTableGTraslado = maestraDAL.GetHeaderTableName("gTraslados")
            Dim headerTableGRetenciones = maestraDAL.GetHeaderTableName("gRetenciones")
            Dim gComplePagosPagoTable = maestraDAL.GetHeaderTableName("ComplementosPagosPago")
            Dim gComplePagosDoctoRelTable = maestraDAL.GetHeaderTableName("ComplementosPagosDoctoRelacionado")
            Dim gComplePagosImpuestosTable = maestraDAL.GetHeaderTableName("ComplementosPagosImpuestos")
            Dim gComplePagosTrasladoTable = maestraDAL.GetHeaderTableName("ComplementosPagosTraslado")
            Dim gComplePagosRetencionTable = maestraDAL.GetHeaderTableName("ComplementosPagosRetencion")
            Dim gComplePagosTotalesTable = maestraDAL.GetHeaderTableName("ComplementosPagosTotales")
            Dim gRecibosTable = maestraDAL.GetHeaderTableName("gRecibos")
            Dim gComercioExterior = maestraDAL.GetHeaderTableName("gComercioExterior")
            Dim gComercioExteriorMercancia = maestraDAL.GetHeaderTableName("gComercioExteriorMercancia")
            Dim gMercanciaDescripcionEspecifica = maestraDAL.GetHeaderTableName("gMercanciaDescripcionEspecifica")
            Dim gImpuestoProductoTable = maestraDAL.GetHeaderTableName("gImpuestoProducto")
            Dim AddendaNumOrdenTable = maestraDAL.GetHeaderTableName("AddendaNumOrden")
            Dim EstadoDeCuentaCombustibleTable = maestraDAL.GetHeaderTableName("EstadoDeCuentaCombustible")

            Dim ValesDeDespensaTable = maestraDAL.GetHeaderTableName("ValesDeDespensa")
            Dim ValesDeDespensaDetalleTable = maestraDAL.GetDetailTableName("ValesDeDespensa")


            Dim TipoRelacionCFDITable = maestraDAL.GetHeaderTableName("TipoRelacionCFDI")
            Dim UUIDRelacionadoCFDITable = maestraDAL.GetHeaderTableName("UUIDRelacionadoCFDI")

            Dim query As New StringBuilder

            ' Each helper table captures the keys of one level before that level is deleted. Child
            ' deletes join on these captured keys, because the parent rows are already gone by the
            ' time the child delete runs.
            query.AppendLine("CREATE TABLE #UUIDSELIMINAR(NUM_DOC INT, UUID NVARCHAR(50))")
            query.AppendLine("CREATE TABLE #GCOMPENC (NUM_DOC INT , IDMAESTRA INT)")
            query.AppendLine("CREATE TABLE #GCOMPDET (NUM_DOC INT , IDDET INT)")
            query.AppendLine("CREATE TABLE #IDSPAGOS(NUM_DOC INT)")
            query.AppendLine("CREATE TABLE #IDCOMERCIO (NUM_DOC INT)")
            query.AppendLine("CREATE TABLE #IDCOMERCIOM (NUM_DOC INT)")
            query.AppendLine("CREATE TABLE #IDVALES(NUM_DOC INT)")
            query.AppendLine("CREATE TABLE #IDIMPUESTOS(NUM_DOC INT)")
            query.AppendLine("")

            query.AppendLine("--GMAESTRA")
            query.AppendLine("INSERT INTO #UUIDSELIMINAR")
            ' The match is by prefix: an incoming 'ABC' selects stored UUIDs 'ABC' and 'ABCD'.
            ' COLLATE DATABASE_DEFAULT on both sides avoids collation conflicts between the tempdb
            ' column and the database column. The stored UUID, not the incoming one, is kept for
            ' the exact-match joins further down.
            query.AppendLine($"SELECT G.NUM_DOC, G.UUID FROM #UUIDEXISTENTES U INNER JOIN {headerTableName} G ON G.UUID COLLATE DATABASE_DEFAULT LIKE U.UUID +'%' COLLATE DATABASE_DEFAULT WHERE G.NUM_DOC > 0")
            query.AppendLine("")

            ' Runs only after #UUIDSELIMINAR is filled, so the document numbers remain available
            ' to every later step.
            query.AppendLine($"DELETE G FROM {headerTableName} G INNER JOIN #UUIDSELIMINAR U ON G.NUM_DOC = U.NUM_DOC ")
            query.AppendLine("")

            query.AppendLine("--GCOMPROBANTEENC")
            query.AppendLine("INSERT INTO #GCOMPENC")
            ' Voucher headers point to the master document through IDGMAESTRA. Their own NUM_DOC
            ' values are saved for the detail and receipt deletes.
            query.AppendLine($"SELECT C.NUM_DOC, C.IDGMAESTRA FROM #UUIDSELIMINAR U INNER JOIN {headerTableGComprobanteENC} C ON C.IDGMAESTRA = U.NUM_DOC ")
            query.AppendLine("")
            query.AppendLine($"DELETE C FROM {headerTableGComprobanteENC} C INNER JOIN #GCOMPENC GC ON GC.NUM_DOC = C.NUM_DOC ")
            query.AppendLine("")

            query.AppendLine("--GCOMPROBANTEDET")
            query.AppendLine("INSERT INTO #GCOMPDET")
            ' IDDET is saved alongside NUM_DOC because product taxes link to the detail through
            ' IDDETALLE, the column that UpdateIdDetail fills.
            query.AppendLine($"SELECT D.NUM_DOC, D.IDDET FROM #GCOMPENC GC INNER JOIN {detailTableGComprobanteDET} D ON GC.NUM_DOC = D.NUM_DOC")

            query.AppendLine("")
            query.AppendLine($"DELETE D FROM {detailTableGComprobanteDET} D INNER JOIN #GCOMPDET GC ON GC.NUM_DOC = D.NUM_DOC ")
            query.AppendLine("")

            query.AppendLine("--gIMPUESTOPRODUCTO")
            ' Reaches product taxes two levels down, through the detail IDs captured from the
            ' headers already deleted.
            query.AppendLine($"DELETE P FROM {gImpuestoProductoTable} P INNER JOIN #GCOMPDET D ON D.IDDET = P.IDDETALLE WHERE P.NUM_DOC > 0")
            query.AppendLine("")

            query.AppendLine("--gTRASLADOS")
            query.AppendLine($"DELETE C FROM {headerTableGTraslado} C INNER JOIN #UUIDSELIMINAR U ON C.IDCOMPROBANTE = U.NUM_DOC ")
            query.AppendLine("")

            query.AppendLine("--gRETENCIONES")
            query.AppendLine($"DELETE C FROM {headerTableGRetenciones} C INNER JOIN #UUIDSELIMINAR U ON C.IDCOMPROBANTE = U.NUM_DOC ")
            query.AppendLine("")

            query.AppendLine("--COMPLEMENTOSPAGOSPAGO")
            query.AppendLine("INSERT INTO #IDSPAGOS")
            ' Payment complements hang off the master document through OPERACIONID. Their NUM_DOC
            ' values then serve as the parent key for related documents and payment taxes.
            query.AppendLine($"SELECT P.NUM_DOC FROM {gComplePagosPagoTable} P INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = P.OPERACIONID WHERE P.NUM_DOC > 0")
            query.AppendLine("")
            query.AppendLine($"DELETE P FROM {gComplePagosPagoTable} P INNER JOIN #IDSPAGOS U ON U.NUM_DOC = P.NUM_DOC WHERE P.NUM_DOC >0")
            query.AppendLine("")

            query.AppendLine("--COMPLEMENTOSPAGOSDOCTORELACIONADO")
            query.AppendLine($"DELETE D FROM {gComplePagosDoctoRelTable} D INNER JOIN #IDSPAGOS U ON U.NUM_DOC = D.OPERACIONID WHERE D.NUM_DOC > 0")
            query.AppendLine("")

            query.AppendLine("--COMPLEMENTOSPAGOSIMPUESTOS")
            query.AppendLine("INSERT INTO #IDIMPUESTOS")
            ' Payment tax IDs are captured before deletion because transferred and withheld taxes
            ' reference them through OPERACIONID.
            query.AppendLine($"SELECT I.NUM_DOC FROM {gComplePagosImpuestosTable} I INNER JOIN #IDSPAGOS P ON P.NUM_DOC = I.OPERACIONID WHERE I.NUM_DOC > 0")
            query.AppendLine("")
            query.AppendLine($"DELETE I FROM {gComplePagosImpuestosTable} I INNER JOIN #IDIMPUESTOS IMP ON IMP.NUM_DOC = I.NUM_DOC")
            query.AppendLine("")

            query.AppendLine("--COMPLEMENTOSPAGOSTRASLADO")
            query.AppendLine($"DELETE T FROM {gComplePagosTrasladoTable} T INNER JOIN #IDIMPUESTOS IMP ON IMP.NUM_DOC = T.OPERACIONID")
            query.AppendLine("")
            query.AppendLine("--COMPLEMENTOSPAGOSRETENCION")
            query.AppendLine($"DELETE R FROM {gComplePagosRetencionTable} R INNER JOIN #IDIMPUESTOS IMP ON IMP.NUM_DOC = R.OPERACIONID")
            query.AppendLine("")

            query.AppendLine("--COMPLEMENTOSPAGOSTOTALES")
            ' Totals link straight to the master document, not to the payment rows.
            query.AppendLine($"DELETE D FROM {gComplePagosTotalesTable} D INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = D.OperacionId WHERE D.NUM_DOC > 0")
            query.AppendLine("")

            query.AppendLine("--GRECIBOS")
            ' Receipts link to the voucher header (COMPROBANTEID), so they use #GCOMPENC rather
            ' than the master keys.
            query.AppendLine($"DELETE R FROM {gRecibosTable} R INNER JOIN #GCOMPENC C ON C.NUM_DOC = R.COMPROBANTEID WHERE R.NUM_DOC >0")
            query.AppendLine("")

            query.AppendLine("--COMERCIOEXTERIORS")
            query.AppendLine("INSERT INTO #IDCOMERCIO")
            ' Foreign-trade data is a chain of three levels: master to #IDCOMERCIO to #IDCOMERCIOM
            ' to specific goods descriptions. Each level is captured before it is deleted.
            query.AppendLine($"SELECT C.NUM_DOC FROM {gComercioExterior} C INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = C.OPERACIONID WHERE C.NUM_DOC > 0")
            query.AppendLine("")
            query.AppendLine($"DELETE C FROM {gComercioExterior} C INNER JOIN #IDCOMERCIO U ON U.NUM_DOC = C.NUM_DOC")
            query.AppendLine("")

            query.AppendLine("--COMERCIOEXTERIORMERCANCIA")
            query.AppendLine("INSERT INTO #IDCOMERCIOM")
            query.AppendLine($"SELECT CM.NUM_DOC FROM {gComercioExteriorMercancia} CM INNER JOIN #IDCOMERCIO IC ON IC.NUM_DOC = CM.OPERACIONID")
            query.AppendLine("")
            query.AppendLine($"DELETE CM FROM {gComercioExteriorMercancia} CM INNER JOIN #IDCOMERCIOM IC ON IC.NUM_DOC = CM.NUM_DOC ")

            query.AppendLine("")

            query.AppendLine("--MERCANCIADESCRIPCIONESPECIFICA")
            query.AppendLine($"DELETE MD FROM {gMercanciaDescripcionEspecifica} MD INNER JOIN #IDCOMERCIOM IC ON IC.NUM_DOC = MD.OPERACIONID")
            query.AppendLine("")

            query.AppendLine("--ADDENDANUMORDEN")
            ' Addenda and fuel statements have no document-number link. They are joined only by an
            ' exact match on the stored UUID.
            query.AppendLine($"DELETE AN FROM {AddendaNumOrdenTable} AN INNER JOIN #UUIDSELIMINAR U ON U.UUID COLLATE DATABASE_DEFAULT = AN.UUID COLLATE DATABASE_DEFAULT")
            query.AppendLine("")

            query.AppendLine("--ESTADODECUENTACOMBUSTIBLE")
            query.AppendLine($"DELETE AN FROM {EstadoDeCuentaCombustibleTable} AN INNER JOIN #UUIDSELIMINAR U ON U.UUID COLLATE DATABASE_DEFAULT = AN.UUID COLLATE DATABASE_DEFAULT")
            query.AppendLine("")

            query.AppendLine("--VALESDEDESPENSA")
            query.AppendLine("INSERT INTO #IDVALES")
            ' The voucher IDs are captured first, so the detail delete still finds its rows after
            ' the headers are removed.
            query.AppendLine($"SELECT V.NUM_DOC FROM {ValesDeDespensaTable} V INNER JOIN #UUIDSELIMINAR U ON U.UUID COLLATE DATABASE_DEFAULT = V.UUID COLLATE DATABASE_DEFAULT WHERE V.NUM_DOC > 0")
            query.AppendLine("")
            query.AppendLine($"DELETE V FROM {ValesDeDespensaTable} V INNER JOIN #IDVALES IV ON IV.NUM_DOC = V.NUM_DOC")
            query.AppendLine($"DELETE DV FROM {ValesDeDespensaDetalleTable} DV INNER JOIN #IDVALES IV ON IV.NUM_DOC = DV.NUM_DOC WHERE DV.NUM_DOC > 0")

            query.AppendLine("")

            query.AppendLine("--ACUENTATERCEROS")
            query.AppendLine($"DELETE CT FROM {headerTableGAccountTerceros} CT INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = CT.MAESTRAID")

            query.AppendLine("")

            query.AppendLine("--TipoRelacionCFDI")
            ' Both relation tables need the document number and the stored UUID to agree.
            query.AppendLine($"DELETE TRC FROM {TipoRelacionCFDITable} TRC INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = TRC.IdOperacion AND U.UUID COLLATE DATABASE_DEFAULT = TRC.UUIDMaestra COLLATE DATABASE_DEFAULT WHERE TRC.NUM_DOC > 0")

            query.AppendLine("")

            query.AppendLine("--UUIDRelacionadoCFDI")
            query.AppendLine($"DELETE URC FROM {UUIDRelacionadoCFDITable} URC INNER JOIN #UUIDSELIMINAR U ON U.NUM_DOC = URC.IdOperacion AND U.UUID COLLATE DATABASE_DEFAULT = URC.UUIDMaestra COLLATE DATABASE_DEFAULT WHERE URC.NUM_DOC > 0")

            query.AppendLine("")

            ' Dropping the helpers lets a later call on the same session create them again.
            ' #UUIDExistentes is left in place for DropTemporalTableExistingUUIDs.
            query.AppendLine("DROP TABLE #GCOMPENC")
            query.AppendLine("DROP TABLE #GCOMPDET")
            query.AppendLine("DROP TABLE #IDSPAGOS")
            query.AppendLine("DROP TABLE #IDIMPUESTOS")
            query.AppendLine("DROP TABLE #IDCOMERCIO")
            query.AppendLine("DROP TABLE #IDCOMERCIOM")
            query.AppendLine("DROP TABLE #IDVALES")
            query.AppendLine("DROP TABLE #UUIDSELIMINAR")

            ' The whole script goes to the server as a single batch on the caller's transaction,
            ' so a failed statement can be rolled back along with the rest of the transaction.
            SqlHelper.ExecuteDatatable(query.ToString(), transaction)
        Catch ex As Exception
            Throw New Exception($"DeleteExistingUUIDsOnOriginalTables: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the DataTable into the configured destination table on the caller's transaction and
    ''' connection. If Detalle is Nothing, no mappings are added and SqlBulkCopy matches columns by
    ''' position.
    ''' </summary>
    Public Sub BulkInsertTable(table As DataTable, importationSettings As CLS_FieldsImport_Info, sqlTransaction As SqlClient.SqlTransaction)

        Try
            'Insert 
            Using bulkCopy As New SqlBulkCopy(sqlTransaction.Connection, SqlBulkCopyOptions.Default, sqlTransaction)
                bulkCopy.DestinationTableName = importationSettings.BookDestinoInterno

                ' Each configured pair maps a source column name in the DataTable to a destination
                ' column name.
                importationSettings.Detalle?.ForEach(Function(config) bulkCopy.ColumnMappings.Add(config.CampoOrigen, config.CampoDestino))

                ' The value is in seconds.
                bulkCopy.BulkCopyTimeout = 9999

                bulkCopy.WriteToServer(table)
            End Using
        Catch ex As Exception
            Throw New Exception($"SQLBulkInsert: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the current folio of the first active dbconf_bloq row for the book without advancing
    ''' it. It returns 0 when no active row exists.
    ''' </summary>
    Public Function GetFolioOnly(ByVal BookName As String, ByVal transaction As SqlTransaction) As Int32
        Try
            Dim strCommand = "begin tran 
                   declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = '" & EscapeSqlLiteral(BookName) & "' and estatus = 'A' 
                   select @fol 
                   commit tran"

            Dim num = SqlHelper.ExecuteScalar(strCommand, transaction.Connection, transaction)
            ' When no row matches, @fol stays NULL and comes back as DBNull, which takes the 0
            ' path.
            If Not (IsNothing(num)) AndAlso Not (IsDBNull(num)) Then
                Return CType(num, Integer)
            End If

            Return 0

        Catch ex As Exception
            Throw New Exception($"GetFolioOnly: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Predicts the next identity value from IDENT_CURRENT: a current value of 41 gives 42. It
    ''' reads the counter without reserving it.
    ''' </summary>
    Public Function GetNextBookId(ByVal BookName As String, transaction As SqlClient.SqlTransaction) As Int32
        Try

            Dim strCommand As String = $"SELECT IDENT_CURRENT ('{EscapeSqlLiteral(BookName)}') AS Current_Identity;"

            Dim obj = SqlHelper.ExecuteScalar(strCommand, transaction.Connection, transaction)
            ' IDENT_CURRENT gives NULL for a name that is not a table with an identity column, and
            ' that case returns 1.
            If obj Is Nothing OrElse IsDBNull(obj) Then
                Return 1
            End If
            Return Convert.ToInt32(obj) + 1

        Catch ex As Exception
            Throw New Exception($"GetNextId: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Loads incoming UUIDs into the session temp table. It requires
    ''' CreateTemporalTableExistingUUIDs to have run first on the same transaction.
    ''' </summary>
    Public Sub InsertExistingUUIDsToTemporalTable(dtUUIDsExistentes As DataTable, transaction As SqlClient.SqlTransaction)
        Try
            'Insert UUIDs
            Using objBulk As New SqlBulkCopy(transaction.Connection, SqlBulkCopyOptions.Default, transaction)
                ' Columns are matched by position, so the DataTable must list NUM_DOC first and
                ' UUID second, matching the CREATE TABLE.
                objBulk.DestinationTableName = "#UUIDExistentes"
                objBulk.BulkCopyTimeout = 9999
                objBulk.WriteToServer(dtUUIDsExistentes)
            End Using
        Catch ex As Exception
            Throw New Exception($"InsertExistingUUIDsToSqlTable: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Links child rows to their detail row by copying IDDET into IDDETALLE wherever the two rows
    ''' share a CLAVEGUIDDET.
    ''' </summary>
    Public Sub UpdateIdDetail(comprobanteDetTableName As String, headerTableName As String, transaction As SqlClient.SqlTransaction)
        Try
            Dim query As New StringBuilder

            query.AppendLine($"UPDATE P SET P.IDDETALLE = C.IDDET FROM {headerTableName} P")
            query.AppendLine($"INNER JOIN {comprobanteDetTableName} C ON P.CLAVEGUIDDET =  C.CLAVEGUIDDET")
            ' Only rows still at 0 are updated, so rows already linked keep their value when the
            ' method is called again.
            query.AppendLine($"WHERE P.IDDETALLE = 0;")
            SqlHelper.ExecuteDatatable(query.ToString, transaction)

        Catch ex As Exception
            Throw New Exception($"UpdateIdDetail: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reserves a block of folios. The SQL reads fol_act, adds numdoc, and returns the value from
    ''' before the increment: with fol_act 100 and numdoc 5, it returns 100 and stores 105, so the
    ''' caller owns folios 100 through 104.
    ''' </summary>
    Public Function UpdateFolioNumber(ByVal BookName As String, ByVal numdoc As Integer, ByVal transaction As SqlTransaction) As Int32
        Try
            ' The inner begin tran/commit nests inside the caller's transaction. On SQL Server the
            ' inner commit only lowers the nesting count, so the increment is still undone if the
            ' outer transaction rolls back.
            Dim strCommand As String = "begin tran declare @fol as int SELECT TOP 1 @fol = fol_act FROM dbconf_bloq where des_bloq = '" & EscapeSqlLiteral(BookName) & "' and estatus = 'A' 
                   update dbconf_bloq set fol_act = (fol_act + " & numdoc.ToString() & ") where des_bloq = '" & EscapeSqlLiteral(BookName) & "' and estatus = 'A' select @fol commit tran"

            Return CType(SqlHelper.ExecuteScalar(strCommand, transaction.Connection, transaction), Integer)

        Catch ex As Exception
            Throw New Exception($"UpdateFolioNumber: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Ends the re-import sequence by removing the session table. It fails if the table was never
    ''' created on this session.
    ''' </summary>
    Public Sub DropTemporalTableExistingUUIDs(ByRef transaction As SqlClient.SqlTransaction)
        Try
            'Drop temporal sql table
            Dim query = "DROP TABLE #UUIDExistentes"
            SqlHelper.ExecuteDatatable(query, transaction)
        Catch ex As Exception
            Throw New Exception($"DropTemporalTableExistingUUIDs: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this creates a permanent dbo table under the given name. Each FieldsList
    ''' entry must be a full column definition, and the entries are joined by commas and inserted as
    ''' written. The statement runs on the connection with no transaction.
    ''' </summary>
    Public Sub CreateTemporalTable(FieldsList As List(Of String), TableNameTemp As String, connection As SqlConnection)
        Try
            'Create temporal sql table
            Dim query = $"CREATE TABLE [dbo].[{EscapeSqlIdentifier(TableNameTemp)}] ({String.Join(",", FieldsList)});"
            SqlHelper.ExecuteNonQuery(query, connection, Nothing, 0)
        Catch ex As Exception
            Throw New Exception($"CreateTemporalTable: {ex.Message}")
        End Try
    End Sub

    Public Function ExecuteStoreProcedureBulkInsertToTables(temporalTableName As String, configurationRow As DataRow, connection As SqlConnection) As DataTable
        Try
            ' The user initials, the temp table name, Book, Fields and FieldsKey are passed as
            ' quoted string literals. Overwrite is inserted unquoted, as the text of the row
            ' value.
            Dim query = $"EXEC [dbo].[SP_BulkInsertToTables] '{EscapeSqlLiteral([GLOBAL].gUsuario.Iniciales)}', '{EscapeSqlLiteral(temporalTableName)}', '{EscapeSqlLiteral(configurationRow("Book").ToString())}', '{EscapeSqlLiteral(configurationRow("Fields").ToString())}', '{EscapeSqlLiteral(configurationRow("FieldsKey").ToString())}', {configurationRow("Overwrite")}"
            Return SqlHelper.ExecuteDatatable(query, connection)
        Catch ex As Exception
            Throw New Exception($"ExecuteStoreProcedureBulkInsertToTables: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Returns the UUIDs of received CFDs flagged as cancelled by SAT among the given document
    ''' numbers. The result is meant to feed UpdateGuardataCancellationStatus and
    ''' UpdateFieldGDCancellationInReceivedCFD.
    ''' </summary>
    Public Function GetCancelatedUUIDsReceivedCFDByIds(IdList As List(Of Integer)) As List(Of String)
        Try
            Dim result = New List(Of String)()
            ' The integers are joined into the IN list as plain text, for example 3,7,9. The list
            ' needs at least one element for the IN clause to be valid.
            Dim ids = String.Join(",", IdList)
            Dim maestraDAL As New CLS_MAESTRA With {.ConnectionString = _connectionString}
            Dim eFact_ReceivedCFDTable = maestraDAL.GetHeaderTableName("eFact_ReceivedCFD")
            Const uuidFieldName As String = "UUID"
            Const cancelledFieldName As String = "IsCancelledSAT"
            Dim query = $"SELECT {uuidFieldName} FROM {eFact_ReceivedCFDTable} WHERE(num_doc >0) AND {cancelledFieldName} = 1 AND num_doc IN ({ids})"
            ' The query runs on its own connection built from the stored connection string,
            ' outside any caller transaction.
            Dim dtResult = SqlHelper.ExecuteDatatable(query, _connectionString)

            If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 Then
                For index = 0 To dtResult.Rows.Count - 1
                    result.Add(dtResult.Rows(index)(uuidFieldName))
                Next
            End If

            Return result
        Catch ex As Exception
            Throw New Exception($"GetCancelatedUUIDsReceivedCFDByIds: {ex.Message}")
        End Try
    End Function


    ''' <summary>
    ''' Marks matching master documents as cancelled in the second database. The table name is
    ''' resolved against that database's connection string, and the method returns the number of
    ''' affected rows.
    ''' </summary>
    Public Function UpdateGuardataCancellationStatus(UUIDList As List(Of String), GuardataConnectionString As String) As Integer
        Try
            ' Each UUID has its quotes doubled and is then wrapped into a quoted list: a and b'c
            ' become 'a','b''c' once the surrounding quotes are added.
            Dim UUIDs = String.Join("','", UUIDList.Select(AddressOf EscapeSqlLiteral))
            Dim maestraDAL As New CLS_MAESTRA With {.ConnectionString = GuardataConnectionString}
            Dim gMaestraTable = maestraDAL.GetHeaderTableName("gMaestra")
            Const updateField = "Cancelado"
            Dim query As New StringBuilder

            query.AppendLine($"UPDATE {gMaestraTable} SET {updateField} = 1")
            query.AppendLine($"WHERE (Num_Doc > 0) AND UUID IN ('{UUIDs}')")


            Return SqlHelper.ExecuteNonQuery(query.ToString(), GuardataConnectionString)
        Catch ex As Exception
            Throw New Exception($"UpdateGuardataCancellationStatus: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the cancellation back to the local received-CFD table, so the same UUIDs are flagged
    ''' as cancelled in the second database as well.
    ''' </summary>
    Public Sub UpdateFieldGDCancellationInReceivedCFD(UUIDList As List(Of String))
        Try
            Dim UUIDs = String.Join("','", UUIDList.Select(AddressOf EscapeSqlLiteral))
            Dim query As New StringBuilder

            Dim maestraDAL As New CLS_MAESTRA With {.ConnectionString = _connectionString}
            Dim eFact_ReceivedCFDTable = maestraDAL.GetHeaderTableName("eFact_ReceivedCFD")

            query.AppendLine($"UPDATE {eFact_ReceivedCFDTable} SET IsCancelledInGuardata = 1 ")
            query.AppendLine($"WHERE (num_doc > 0) AND  UUID IN ('{UUIDs}')")

            SqlHelper.ExecuteNonQuery(query.ToString(), _connectionString)
        Catch ex As Exception
            Throw New Exception($"UpdateFieldGDCancellationInReceivedCFD: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Doubles single quotes and treats Nothing as an empty string, so the value can sit inside a
    ''' '...' literal: O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Doubles closing brackets so the name can sit inside [...]: a]b becomes a]]b.
    ''' </summary>
    Private Shared Function EscapeSqlIdentifier(value As String) As String
        Return If(value, String.Empty).Replace("]", "]]")
    End Function

#End Region
End Class
