Namespace Global.LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

    ''' <summary>
    ''' One Detalle pair; the example maps NUM_DOC and CLAVEGUIDDET to themselves.
    ''' </summary>
    Public Class CLS_FieldsImportDetail_Info

        Public Property CampoOrigen As String

        Public Property CampoDestino As String

    End Class

End Namespace
