Namespace Global.LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

    ''' <summary>
    ''' Where BulkInsertTable loads a table, and how its columns map.
    ''' </summary>
    Public Class CLS_FieldsImport_Info

        ''' <summary>The book's internal destination table.</summary>
        Public Property BookDestinoInterno As String

        ''' <summary>Source to destination column pairs; Nothing maps by position.</summary>
        Public Property Detalle As List(Of CLS_FieldsImportDetail_Info)

    End Class

End Namespace
