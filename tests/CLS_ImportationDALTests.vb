''' <summary>Each job against the SQL Server stand-in, on a fresh database made from sql/Schema.sql.</summary>
Public Class CLS_ImportationDALTests

    ''' <summary>
    ''' Shared, so a single server serves every test in the class; its data goes under a new folder
    ''' in the temp path, so runs don't share files.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = SqlServerStandIn.CLS_StandInServer.Start(0, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))

    ''' <summary>
    ''' Each test gets its own database, since xUnit builds a new instance per test. This field must
    ''' stay above _dal: initializers run in declaration order, and _dal reads it.
    ''' </summary>
    Private ReadOnly _facturak As String = NewDatabase()
    Private ReadOnly _dal As New CLS_ImportationDAL(_facturak)

#Region "Jobs"

    ' Documents 1 ('AAA-1') and 2 ('BBB-1') with a row each in every table of the chain; the parent
    ' ids alternate (2, then 1) so that a join on the wrong id removes the wrong row.
    Private Shared ReadOnly Chain As String = "INSERT INTO FK_Maestra (UUID) VALUES ('AAA-1'), ('BBB-1'); INSERT INTO FK_AddendaNumOrden (UUID) VALUES ('AAA-1'), ('BBB-1');
        INSERT INTO FK_EstadoDeCuentaCombustible (UUID) VALUES ('AAA-1'), ('BBB-1'); INSERT INTO FK_ValesDeDespensa (UUID) VALUES ('AAA-1'), ('BBB-1');
        INSERT INTO FK_TipoRelacionCFDI (IdOperacion, UUIDMaestra) VALUES (2, 'BBB-1'), (1, 'AAA-1'); INSERT INTO FK_UUIDRelacionadoCFDI (IdOperacion, UUIDMaestra) VALUES (2, 'BBB-1'), (1, 'AAA-1');" &
        String.Join(";", "ComprobanteENC IDGMAESTRA ComprobanteDET NUM_DOC ImpuestoProducto IDDETALLE Traslados IDCOMPROBANTE Retenciones IDCOMPROBANTE PagosPago OPERACIONID
        PagosDoctoRelacionado OPERACIONID PagosImpuestos OPERACIONID PagosTraslado OPERACIONID PagosRetencion OPERACIONID PagosTotales OperacionId Recibos COMPROBANTEID
        ComercioExterior OPERACIONID ComercioExteriorMercancia OPERACIONID MercanciaDescripcionEspecifica OPERACIONID ValesDeDespensaDET NUM_DOC CuentaTerceros MAESTRAID".
        Split().Where(Function(w) w <> "").Chunk(2).Select(Function(t) $"INSERT INTO FK_{t(0)} ({t(1)}) VALUES (2), (1)"))

    ''' <summary>
    ''' Runs twice. The committed case checks what the delete removed, and the rolled-back case
    ''' checks that every row comes back.
    ''' </summary>
    <Theory, InlineData(True), InlineData(False)>
    Public Sub ReplacesTheDocumentWhoseUUIDBeginsWithAnIncomingOneWithItsChain_RollbackUndoesIt(commit As Boolean)
        ' Seeds both documents before any temporary table exists, so the chain is already in place
        ' when the delete runs.
        SqlHelper.ExecuteNonQuery(Chain, _facturak)
        Dim incoming As New DataTable
        incoming.Columns.Add("NUM_DOC", GetType(Integer)) : incoming.Columns.Add("UUID")
        incoming.Rows.Add(0, "AAA")
        ' The four calls share one transaction and run in this order. The temporary table must
        ' exist before it is filled, and must be filled before the delete reads it. Dropping it
        ' last leaves nothing behind on the connection.
        InTransaction(Sub(transaction)
                          _dal.CreateTemporalTableExistingUUIDs(transaction)
                          _dal.InsertExistingUUIDsToTemporalTable(incoming, transaction)
                          _dal.DeleteExistingUUIDsOnOriginalTables(transaction)
                          _dal.DropTemporalTableExistingUUIDs(transaction)
                      End Sub, commit)
        ' The keys left add up to document 2's rows alone, or to all 23 tables' 1 + 2 after a rollback.
        Dim tables = SqlHelper.ExecuteDatatable("SELECT TABLA_ENC, TABLA_DET FROM MAESTRA WHERE BOOK <> 'eFact_ReceivedCFD'", _facturak)
        ' Each MAESTRA row gives its ENC and DET table names. OfType(Of String) drops DBNull
        ' cells, so a book without a detail table adds nothing. The first column of every row in
        ' each named table is then summed.
        Dim keys = tables.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray).OfType(Of String).
            Sum(Function(table) SqlHelper.ExecuteDatatable($"SELECT * FROM {table}", _facturak).Rows.Cast(Of DataRow).Sum(Function(row) CInt(row(0))))
        Assert.Equal(If(commit, 32, 69), keys)
    End Sub

    ''' <summary>
    ''' One table is loaded through CampoOrigen→CampoDestino pairs whose names differ from the
    ''' destination's. The other has no Detalle, so its three columns must land in dbconf_bloq by
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub BulkLoadsByMappingOrByPosition()
        Dim mapped As New DataTable, byPosition As New DataTable
        mapped.Columns.AddRange({New DataColumn("GUID"), New DataColumn("DOC", GetType(Integer))})
        mapped.Rows.Add("G-1", 7)
        byPosition.Columns.AddRange({New DataColumn("NAME"), New DataColumn("FOLIO", GetType(Integer)), New DataColumn("STATUS")})
        byPosition.Rows.Add("gMaestra", 41, "A")
        InTransaction(Sub(transaction)
                          _dal.BulkInsertTable(mapped, New CLS_FieldsImport_Info With {.BookDestinoInterno = "FK_ComprobanteDET", .Detalle = New List(Of CLS_FieldsImportDetail_Info) From {
                              New CLS_FieldsImportDetail_Info With {.CampoOrigen = "GUID", .CampoDestino = "CLAVEGUIDDET"},
                              New CLS_FieldsImportDetail_Info With {.CampoOrigen = "DOC", .CampoDestino = "NUM_DOC"}}}, transaction)
                          _dal.BulkInsertTable(byPosition, New CLS_FieldsImport_Info With {.BookDestinoInterno = "dbconf_bloq"}, transaction)
                      End Sub, True)
        ' Only the mapping puts 7 in NUM_DOC and G-1 in CLAVEGUIDDET, since the source columns are
        ' named GUID and DOC.
        Assert.Equal("7 G-1", Scalar("SELECT NUM_DOC || ' ' || CLAVEGUIDDET FROM FK_ComprobanteDET"))
        Assert.Equal("gMaestra 41 A", Scalar("SELECT des_bloq || ' ' || fol_act || ' ' || estatus FROM dbconf_bloq"))
    End Sub

    ''' <summary>
    ''' gMaestra has an inactive row at 900 and an active one at 100, so the folio calls must pick
    ''' the 'A' row. FK_Maestra holds two rows, so the next id is 2 + 1 = 3.
    ''' </summary>
    <Fact>
    Public Sub NumbersFromTheActiveFolioAndTheLastIdentity_UnknownBookOrTableGivesZeroOneOrTheLabelledException()
        SqlHelper.ExecuteNonQuery("INSERT INTO dbconf_bloq VALUES ('gMaestra', 900, 'I'), ('gMaestra', 100, 'A'); INSERT INTO FK_Maestra (UUID) VALUES ('A'), ('B')", _facturak)
        InTransaction(Sub(transaction)
                          Assert.Equal(3, _dal.GetNextBookId("FK_Maestra", transaction))
                          Assert.Equal(1, _dal.GetNextBookId("Unknown", transaction))
                          Assert.Equal(100, _dal.GetFolioOnly("gMaestra", transaction))
                          ' Returns the folio before the update (100) and adds 5, so the next read
                          ' gives 105.
                          Assert.Equal(100, _dal.UpdateFolioNumber("gMaestra", 5, transaction))
                          Assert.Equal(105, _dal.GetFolioOnly("gMaestra", transaction))
                          Assert.Equal(0, _dal.GetFolioOnly("Unknown", transaction))
                          Assert.StartsWith("UpdateFolioNumber: ", Assert.ThrowsAny(Of Exception)(Function() _dal.UpdateFolioNumber("Unknown", 5, transaction)).Message)
                      End Sub, True)
        ' The inactive row keeps 900 after the commit, so the update touched only the active row.
        Assert.Equal("900", Scalar("SELECT fol_act FROM dbconf_bloq WHERE estatus = 'I'"))
    End Sub

    ''' <summary>
    ''' Both detail rows have NUM_DOC 1, so only CLAVEGUIDDET tells them apart. 'G' is the second
    ''' detail row, so the tax row at 0 becomes 2. The one already at 7 is left as it is, giving
    ''' "2,7".
    ''' </summary>
    <Fact>
    Public Sub LinksOnlyTaxRowsStillAtZero()
        SqlHelper.ExecuteNonQuery("INSERT INTO FK_ComprobanteDET (NUM_DOC, CLAVEGUIDDET) VALUES (1, 'X'), (1, 'G'); INSERT INTO FK_ImpuestoProducto (IDDETALLE, CLAVEGUIDDET) VALUES (0, 'G'), (7, 'G')", _facturak)
        InTransaction(Sub(transaction) _dal.UpdateIdDetail("FK_ComprobanteDET", "FK_ImpuestoProducto", transaction), True)
        Assert.Equal("2,7", Scalar("SELECT GROUP_CONCAT(IDDETALLE) FROM (SELECT IDDETALLE FROM FK_ImpuestoProducto ORDER BY NUM_DOC)"))
    End Sub

    <Fact>
    Public Sub CreatesTheStagingTableAndHandsItToTheProcedure()
        ' The procedure call carries these initials as its first argument, as checked below.
        [GLOBAL].gUsuario.Iniciales = "ADM"
        Dim configuration As New DataTable
        configuration.Columns.AddRange({New DataColumn("Book"), New DataColumn("Fields"), New DataColumn("FieldsKey"), New DataColumn("Overwrite")})
        ' Everything runs on one open connection, so the table created here is visible to the
        ' insert and to the procedure call.
        Using connection As New SqlConnection(_facturak)
            connection.Open()
            _dal.CreateTemporalTable(New List(Of String) From {"UUID NVARCHAR(50)", "TOTAL INT"}, "TMP_Import", connection)
            ' No transaction and a timeout of 0 are passed; one row affected shows the new table
            ' has the two columns asked for.
            Assert.Equal(1, SqlHelper.ExecuteNonQuery("INSERT INTO TMP_Import (UUID, TOTAL) VALUES ('A', 1)", connection, Nothing, 0))
            ' The procedure runs only on SQL Server: the stand-in answers with an error.
            Dim failure = Assert.ThrowsAny(Of Exception)(Function() _dal.ExecuteStoreProcedureBulkInsertToTables("TMP_Import", configuration.Rows.Add("gMaestra", "UUID", "UUID", "1"), connection))
            Assert.StartsWith("ExecuteStoreProcedureBulkInsertToTables: ", failure.Message)
            Assert.Contains("SP_BulkInsertToTables] 'ADM', 'TMP_Import', 'gMaestra', 'UUID', 'UUID', 1", failure.Message)
        End Using
    End Sub

    <Fact>
    Public Sub FindsCancelledUUIDsAmongTheIdsAndMarksThemInTheArchiveAndLocally()
        ' A second database plays the archive, so the local ReceivedCFD and the archive's
        ' FK_Maestra are updated apart.
        Dim guardata = NewDatabase()
        ' The ReceivedCFD rows get NUM_DOC 1 to 4. Ids 1 to 3 cover A, B'C (quote doubled in SQL)
        ' and D, which isn't cancelled. E, at 4, is cancelled but outside the list.
        SqlHelper.ExecuteNonQuery("INSERT INTO FK_ReceivedCFD (UUID, IsCancelledSAT) VALUES ('A', 1), ('B''C', 1), ('D', 0), ('E', 1)", _facturak)
        SqlHelper.ExecuteNonQuery("INSERT INTO FK_Maestra (UUID) VALUES ('A'), ('B''C'), ('D'), ('E')", guardata)
        Dim cancelled = _dal.GetCancelatedUUIDsReceivedCFDByIds(New List(Of Integer) From {1, 2, 3})
        Assert.Equal({"A", "B'C"}, cancelled)
        ' Two archive rows match the two UUIDs, so the returned count is 2.
        Assert.Equal(2, _dal.UpdateGuardataCancellationStatus(cancelled, guardata))
        _dal.UpdateFieldGDCancellationInReceivedCFD(cancelled)
        Assert.Equal("1,2", Scalar("SELECT GROUP_CONCAT(NUM_DOC) FROM FK_Maestra WHERE Cancelado = 1", guardata))
        Assert.Equal("1,2", Scalar("SELECT GROUP_CONCAT(NUM_DOC) FROM FK_ReceivedCFD WHERE IsCancelledInGuardata = 1"))
        ' An empty id list fails, and the message carries the method's name as a prefix.
        Assert.StartsWith("GetCancelatedUUIDsReceivedCFDByIds: ", Assert.ThrowsAny(Of Exception)(Function() _dal.GetCancelatedUUIDsReceivedCFDByIds(New List(Of Integer))).Message)
    End Sub

#End Region

#Region "Helpers"

    Private Shared Function NewDatabase() As String
        ' The N format gives a GUID without dashes, so every test's database name is unique.
        Dim connectionString = $"Server=127.0.0.1,{Port};User Id=sa;Password=x;Database=D{Guid.NewGuid():N}"
        SqlHelper.ExecuteNonQuery(File.ReadAllText("Schema.sql"), connectionString)
        Return connectionString
    End Function

    Private Function Scalar(query As String, Optional connectionString As String = Nothing) As String
        ' First cell of the first row as text, read from the test's own database unless another
        ' connection string is given.
        Return SqlHelper.ExecuteDatatable(query, If(connectionString, _facturak)).Rows(0)(0).ToString()
    End Function

    Private Sub InTransaction(work As Action(Of SqlTransaction), commit As Boolean)
        Using connection As New SqlConnection(_facturak)
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            ' If work throws, neither commit nor rollback runs; disposing the connection closes
            ' it, and the open transaction is rolled back.
            work(transaction)
            If commit Then transaction.Commit() Else transaction.Rollback()
        End Using
    End Sub

#End Region

End Class
