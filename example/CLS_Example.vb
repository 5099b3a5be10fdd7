''' <summary>
''' Runs each job once, in the order an import uses them, on rows it makes itself. Arguments: the
''' Facturak connection string and the archive ("Guardata") one.
''' </summary>
Public Class CLS_Example

    Public Shared Sub Main(args As String())
        ' Fewer than two arguments ends the run with an IndexOutOfRangeException, and any argument
        ' after the second still gets the schema script below.
        Dim facturak = args(0), guardata = args(1)
        ' The same script, read from sql/Schema.sql under the current directory, builds the tables
        ' in every database named on the command line, so the Facturak and archive databases share
        ' one layout.
        For Each connectionString In args
            SqlHelper.ExecuteNonQuery(IO.File.ReadAllText("sql/Schema.sql"), connectionString)
        Next
        [GLOBAL].gUsuario.Iniciales = "ADM"
        ' Seeds a dbconf_bloq row for gMaestra and two master UUIDs with their received CFDs, of
        ' which only AAA-1 is flagged cancelled by SAT. The archive below gets AAA-1 alone.
        SqlHelper.ExecuteNonQuery("INSERT INTO dbconf_bloq VALUES ('gMaestra', 100, 'A'); INSERT INTO FK_Maestra (UUID) VALUES ('AAA-1'), ('BBB-1');
            INSERT INTO FK_ReceivedCFD (UUID, IsCancelledSAT) VALUES ('AAA-1', 1), ('BBB-1', 0)", facturak)
        SqlHelper.ExecuteNonQuery("INSERT INTO FK_Maestra (UUID) VALUES ('AAA-1')", guardata)
        Dim dal As New CLS_ImportationDAL(facturak)

        ' Everything up to the Commit runs on this one transaction. An exception before it leaves
        ' the Using block, and disposing the connection rolls the uncommitted work back.
        Using connection As New SqlConnection(facturak)
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            Console.WriteLine($"Folio: {dal.GetFolioOnly("gMaestra", transaction)}")
            Console.WriteLine($"Reserved 3 folios from: {dal.UpdateFolioNumber("gMaestra", 3, transaction)}")
            Console.WriteLine($"Next id of FK_Maestra: {dal.GetNextBookId("FK_Maestra", transaction)}")

            Dim details As New DataTable
            details.Columns.Add("NUM_DOC", GetType(Integer)) : details.Columns.Add("CLAVEGUIDDET")
            ' Two detail rows of document 1. The tax row inserted later carries CLAVEGUIDDET G-2,
            ' so it matches the second one.
            details.Rows.Add(1, "G-1") : details.Rows.Add(1, "G-2")
            dal.BulkInsertTable(details, New CLS_FieldsImport_Info With {.BookDestinoInterno = "FK_ComprobanteDET", .Detalle = New List(Of CLS_FieldsImportDetail_Info) From {
                New CLS_FieldsImportDetail_Info With {.CampoOrigen = "NUM_DOC", .CampoDestino = "NUM_DOC"},
                New CLS_FieldsImportDetail_Info With {.CampoOrigen = "CLAVEGUIDDET", .CampoDestino = "CLAVEGUIDDET"}}}, transaction)
            Console.WriteLine($"Rows in FK_ComprobanteDET: {SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM FK_ComprobanteDET", connection, transaction)}")

            ' IDDETALLE starts at 0, so the value printed after UpdateIdDetail shows what that
            ' call wrote. The empty table this insert batch returns is discarded.
            SqlHelper.ExecuteDatatable("INSERT INTO FK_ComprobanteENC (IDGMAESTRA) VALUES (1); INSERT INTO FK_ImpuestoProducto (IDDETALLE, CLAVEGUIDDET) VALUES (0, 'G-2')", transaction)
            dal.UpdateIdDetail("FK_ComprobanteDET", "FK_ImpuestoProducto", transaction)
            Console.WriteLine($"Tax row linked to detail: {SqlHelper.ExecuteScalar("SELECT IDDETALLE FROM FK_ImpuestoProducto", connection, transaction)}")

            Dim incoming As New DataTable
            incoming.Columns.Add("NUM_DOC", GetType(Integer)) : incoming.Columns.Add("UUID")
            incoming.Rows.Add(0, "AAA")
            ' These four calls keep the order create, fill, delete, drop and share the
            ' transaction, so each one sees what the one before it left.
            dal.CreateTemporalTableExistingUUIDs(transaction)
            dal.InsertExistingUUIDsToTemporalTable(incoming, transaction)
            dal.DeleteExistingUUIDsOnOriginalTables(transaction)
            dal.DropTemporalTableExistingUUIDs(transaction)
            Console.WriteLine($"Replaced 'AAA': UUIDs left {String.Join(", ", SqlHelper.ExecuteDatatable("SELECT UUID FROM FK_Maestra", transaction).Rows.Cast(Of DataRow).Select(Function(r) r(0)))}, details left {SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM FK_ComprobanteDET", connection, transaction)}")
            transaction.Commit()

            dal.CreateTemporalTable(New List(Of String) From {"UUID NVARCHAR(50)"}, "TMP_Import", connection)
            Console.WriteLine("Staging table TMP_Import created")
            Dim configuration As New DataTable
            configuration.Columns.AddRange({New DataColumn("Book"), New DataColumn("Fields"), New DataColumn("FieldsKey"), New DataColumn("Overwrite")})
            Try
                ' Rows.Add returns the new DataRow, so the gMaestra configuration row goes
                ' straight in. An exception is only printed, and the run goes on to the
                ' cancellation steps.
                Console.WriteLine($"Folios: {dal.ExecuteStoreProcedureBulkInsertToTables("TMP_Import", configuration.Rows.Add("gMaestra", "UUID", "UUID", "1"), connection).Rows.Count}")
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Using

        ' These calls take no connection or transaction, so they run apart from the committed work
        ' above. Only the archive update is handed the guardata string.
        Dim cancelled = dal.GetCancelatedUUIDsReceivedCFDByIds(New List(Of Integer) From {1, 2})
        Console.WriteLine($"Cancelled by SAT: {String.Join(", ", cancelled)}")
        Console.WriteLine($"Archive rows marked: {dal.UpdateGuardataCancellationStatus(cancelled, guardata)}")
        dal.UpdateFieldGDCancellationInReceivedCFD(cancelled)
        Console.WriteLine($"Received CFDs flagged: {SqlHelper.ExecuteDatatable("SELECT UUID FROM FK_ReceivedCFD WHERE IsCancelledInGuardata = 1", facturak).Rows.Count}")
    End Sub

End Class
