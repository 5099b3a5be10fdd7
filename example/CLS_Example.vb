''' <summary>
''' Runs each job of the data layer once, in the order an import uses them, on rows it makes
''' itself. Arguments: the Facturak connection string and the archive ("Guardata") one.
''' </summary>
Public Class CLS_Example

    Public Shared Sub Main(args As String())
        Dim facturak = args(0), guardata = args(1)
        For Each connectionString In {facturak, guardata}
            SqlHelper.ExecuteNonQuery(IO.File.ReadAllText("sql/Schema.sql"), connectionString)
        Next
        [GLOBAL].gUsuario.Iniciales = "ADM"
        SqlHelper.ExecuteNonQuery("INSERT INTO dbconf_bloq VALUES ('gMaestra', 100, 'A');
            INSERT INTO FK_Maestra (UUID) VALUES ('AAA-1'), ('BBB-1');
            INSERT INTO FK_ComprobanteENC (IDGMAESTRA) VALUES (1);
            INSERT INTO FK_ReceivedCFD (UUID, IsCancelledSAT, IsCancelledInGuardata) VALUES ('AAA-1', 1, 0), ('BBB-1', 0, 0)", facturak)
        SqlHelper.ExecuteNonQuery("INSERT INTO FK_Maestra (UUID, Cancelado) VALUES ('AAA-1', 0)", guardata)
        Dim dal As New CLS_ImportationDAL(facturak)

        Using connection As New SqlConnection(facturak)
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            Console.WriteLine($"J3 folio: {dal.GetFolioOnly("gMaestra", transaction)}")
            Console.WriteLine($"J4 folios reserved from: {dal.UpdateFolioNumber("gMaestra", 3, transaction)}, now {dal.GetFolioOnly("gMaestra", transaction)}")
            Console.WriteLine($"J5 next id of FK_Maestra: {dal.GetNextBookId("FK_Maestra", transaction)}")

            Dim details As New DataTable
            details.Columns.Add("NUM_DOC", GetType(Integer)) : details.Columns.Add("GUID")
            details.Rows.Add(1, "G-1") : details.Rows.Add(1, "G-2")
            dal.BulkInsertTable(details, New CLS_FieldsImport_Info With {.BookDestinoInterno = "FK_ComprobanteDET", .Detalle = New List(Of CLS_FieldsImportDetail_Info) From {
                New CLS_FieldsImportDetail_Info With {.CampoOrigen = "NUM_DOC", .CampoDestino = "NUM_DOC"},
                New CLS_FieldsImportDetail_Info With {.CampoOrigen = "GUID", .CampoDestino = "CLAVEGUIDDET"}}}, transaction)
            Console.WriteLine($"J2 detail rows bulk-loaded: {Count("FK_ComprobanteDET", transaction)}")

            SqlHelper.ExecuteDatatable("INSERT INTO FK_ImpuestoProducto (IDDETALLE, CLAVEGUIDDET) VALUES (0, 'G-2')", transaction)
            dal.UpdateIdDetail("FK_ComprobanteDET", "FK_ImpuestoProducto", transaction)
            Console.WriteLine($"J6 tax row linked to detail: {SqlHelper.ExecuteScalar("SELECT IDDETALLE FROM FK_ImpuestoProducto", connection, transaction)}")

            Dim incoming As New DataTable
            incoming.Columns.Add("NUM_DOC", GetType(Integer)) : incoming.Columns.Add("UUID")
            incoming.Rows.Add(0, "AAA")
            dal.CreateTemporalTableExistingUUIDs(transaction)
            dal.InsertExistingUUIDsToTemporalTable(incoming, transaction)
            dal.DeleteExistingUUIDsOnOriginalTables(transaction)
            dal.DropTemporalTableExistingUUIDs(transaction)
            Console.WriteLine($"J1 replaced 'AAA': rows left in FK_Maestra {Count("FK_Maestra", transaction)}, FK_ComprobanteENC {Count("FK_ComprobanteENC", transaction)}, FK_ComprobanteDET {Count("FK_ComprobanteDET", transaction)}, FK_ImpuestoProducto {Count("FK_ImpuestoProducto", transaction)}")
            transaction.Commit()

            dal.CreateTemporalTable(New List(Of String) From {"UUID NVARCHAR(50)"}, "TMP_Import", connection)
            Console.WriteLine($"J7 staging table created, rows: {SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM TMP_Import", connection, Nothing)}")
            Dim configuration As New DataTable
            configuration.Columns.Add("Book") : configuration.Columns.Add("Fields") : configuration.Columns.Add("FieldsKey") : configuration.Columns.Add("Overwrite")
            Try
                Dim folios = dal.ExecuteStoreProcedureBulkInsertToTables("TMP_Import", configuration.Rows.Add("gMaestra", "UUID", "UUID", "1"), connection)
                Console.WriteLine($"J8 folios: {folios.Rows.Count}")
            Catch ex As Exception
                Console.WriteLine($"J8 {ex.Message}")
            End Try
        End Using

        Dim cancelled = dal.GetCancelatedUUIDsReceivedCFDByIds(New List(Of Integer) From {1, 2})
        Console.WriteLine($"J9 cancelled by SAT: {String.Join(", ", cancelled)}")
        Console.WriteLine($"J10 archive rows marked: {dal.UpdateGuardataCancellationStatus(cancelled, guardata)}")
        dal.UpdateFieldGDCancellationInReceivedCFD(cancelled)
        Console.WriteLine($"J11 received CFDs flagged: {SqlHelper.ExecuteDatatable("SELECT UUID FROM FK_ReceivedCFD WHERE IsCancelledInGuardata = 1", facturak).Rows.Count}")
    End Sub

    Private Shared Function Count(table As String, transaction As SqlTransaction) As Object
        Return SqlHelper.ExecuteScalar($"SELECT COUNT(*) FROM {table}", transaction.Connection, transaction)
    End Function

End Class
